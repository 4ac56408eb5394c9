''' <summary>
''' Caches per-database settings in the shared MemDB dictionary, keyed by database name.
''' CheckDataBase returns a cached instance when there is one. Otherwise it reads ZFP_ExportFormat,
''' ZFM_Case and ZFM_ConfigServer into the instance it was called on, creates the photo folders, and
''' caches that instance. Each query sits in its own Try, so a failing query leaves its settings at
''' their defaults and the later queries still run. ClearConfigDataBase drops an entry so the next
''' check reloads it.
''' </summary>
Public Class C_DataBase
    Public TDBName As String
    Public formatpersonCode As String
    Public Ck_Case As Integer = 1
    Public pathPhoto As String = ""
    Public Ck_TigerDB As Boolean = False

    ''' <summary>
    ''' Shared by all instances and created by the first constructor call, which must come before
    ''' any CheckDataBase or ClearConfigDataBase.
    ''' </summary>
    Public Shared MemDB As Dictionary(Of String, C_DataBase)
    Public Ck_LineNotifyPlus As Boolean = True
    Public Service_LineNotifyPlus As New C_LineAPINotifyPlus
    Public Ck_LineNotifyImage As Boolean = True
    Public SendLang As String = "E"

    Public C_ConStr As String = ""

    Public chkLinePerson As Boolean = False
    Public chkLineCmb As Boolean = False
    Public chkLineMach As Boolean = False

    Public chkUnRegisPerson As Boolean = False
    Public TempOver As String = ""
    Private Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        If MemDB Is Nothing Then MemDB = New Dictionary(Of String, C_DataBase)
    End Sub

    Public Sub CreatePathPhoto(ByVal path As String)
        If Not IO.Directory.Exists(path & "\pers") Then IO.Directory.CreateDirectory(path & "\pers")
        If Not IO.Directory.Exists(path & "\pers\biophoto") Then IO.Directory.CreateDirectory(path & "\pers\biophoto")
        If Not IO.Directory.Exists(path & "\pers\userpic") Then IO.Directory.CreateDirectory(path & "\pers\userpic")
    End Sub

    Public Sub ClearConfigDataBase(xDB As String, ConStr As String)
        ' After removal, the next CheckDataBase for xDB queries the database again.
        If MemDB.ContainsKey(xDB) Then MemDB.Remove(xDB)
    End Sub

    Public Function CheckDataBase(xDB As String, ConStr As String) As C_DataBase
        If MemDB.ContainsKey(xDB) Then
            Return MemDB.Item(xDB)
        End If

        ' Settings are written into this instance, and this same object is what gets cached and
        ' returned.
        TDBName = xDB
        Dim cn As connExecute
        Dim dr As IDataReader
        Dim photoPath As String

        ' An empty ConStr keeps the previous C_ConStr, but the queries below still use the
        ' argument as passed.
        If ConStr <> "" Then C_ConStr = ConStr

        Try
            cn = New connExecute(ConStr)
            cn.Open()
            dr = cn.ExecuteReader("select * from ZFP_ExportFormat where ExportID=4 ", Nothing, CommandBehavior.Default)
            formatpersonCode = "00000"
            Do While dr.Read()
                ' With several rows, the last one read wins.
                formatpersonCode = dr("FormatText") & ""
            Loop
            dr.Close()
            cn.Close()
        Catch
            If cn IsNot Nothing Then cn.Close()
        End Try
        ' A blank FormatText, or a failure before the default was set, also falls back to "00000".
        If (formatpersonCode & "").Trim = "" Then formatpersonCode = "00000"

        Try
            cn = New connExecute(ConStr)
            cn.Open()
            dr = cn.ExecuteReader("select top 1 * from ZFM_Case ", Nothing, CommandBehavior.Default)
            Do While dr.Read()
                ' Val gives 0 for non-numeric text; with no row or an error, Ck_Case keeps its
                ' default of 1.
                Ck_Case = CInt(Val(dr("Tcase") & ""))
            Loop
            dr.Close()
            cn.Close()
        Catch
            If cn IsNot Nothing Then cn.Close()
        End Try


        Try
            cn = New connExecute(ConStr)
            cn.Open()
            dr = cn.ExecuteReader("select * from ZFM_ConfigServer Where id=1", Nothing, CommandBehavior.Default)
            Do While dr.Read()
                photoPath = dr("Path_server") & ""
                ' Unlike the flags below, this read has no Try of its own, so a failure here skips
                ' the rest of the row through the outer Catch.
                If (dr("Ck_TigerDB") = True) Then
                    Ck_TigerDB = True
                Else
                    Ck_TigerDB = False
                End If
                Try
                    SendLang = dr("SendLang") & ""
                Catch
                    SendLang = "E"
                End Try
                Try
                    If photoPath Is Nothing = False Then
                        If photoPath <> "" Then
                            CreatePathPhoto(photoPath)
                        End If
                    End If
                Catch ex As Exception
                End Try
                pathPhoto = photoPath & ""
                Try
                    ' Ck_LineNotifyPlus is on when any of the three flags is on. If a column is
                    ' missing, it is forced off and the individual flags keep whatever was
                    ' assigned before the failure.
                    If dr("chkLinePerson") = True Or dr("chkLineCmb") = True Or dr("chkLineMach") = True Then
                        Ck_LineNotifyPlus = True
                    Else
                        Ck_LineNotifyPlus = False
                    End If
                    chkLinePerson = dr("chkLinePerson")
                    chkLineCmb = dr("chkLineCmb")
                    chkLineMach = dr("chkLineMach")
                Catch ex As Exception
                    Ck_LineNotifyPlus = False
                End Try
                Try
                    chkUnRegisPerson = dr("chkUnRegisPerson")
                    ' A missing column or a value that won't convert resets both settings
                    ' together.
                    TempOver = dr("TempOver")
                Catch ex As Exception
                    chkUnRegisPerson = False
                    TempOver = ""
                End Try
                Try
                    Ck_LineNotifyImage = dr("Ck_LineNotifyImage")
                Catch ex As Exception
                    Ck_LineNotifyImage = False
                End Try

            Loop
            dr.Close()
            cn.Close()
        Catch
            If cn IsNot Nothing Then cn.Close()
        End Try
        ' With an empty name nothing is cached, so every call reloads; otherwise the ContainsKey
        ' check at the top keeps Add from seeing a duplicate key.
        If TDBName <> "" Then
            MemDB.Add(xDB, Me)
        End If
        Return Me
    End Function

End Class
