' Drains the command queue in ZFP_CommanManchine for one machine: each unsent row gets
' CmdTransTime stamped and is then handed to a terminal handler on Main.Ehome.cThreading.
' LoadCommand streams rows through a reader and updates them on a second connection. LoadcommandDT
' loads rows into a DataTable joined to ZFM_Machine so it can pass IPAddress2. ChkcommandError
' clears the stamp on unanswered relog commands so that a later pass sends them again. Each of
' these three stops Main.Ehome_loadcommand on entry and starts it again after its Try block, on
' success and on error alike. SendToMachine picks the handler from CmdName.
Imports System.Threading
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

Public Class C_LoadComman

    ''' <summary>
    ''' Machine key for every query here; it goes through Val, so only its numeric value reaches the
    ''' SQL text, and an empty value becomes 0.
    ''' </summary>
    Public MachID As String

    ''' <summary>
    ''' Device ID given to SendToMachine as the terminal lookup key, and also the prefix of logged
    ''' errors.
    ''' </summary>
    Public ehomename As String
    Public CkClear_Stamp As Boolean = False 'เช็ครับค่าปกติ
    Public ckReStamp As String 'เช็ครับค่าตอนทำ Re Stamp

    Public MaxRetSize As Double = 512000
    Private WithEvents bgWorker As BackgroundWorker
    ''' <summary>
    ''' Owning server form; it supplies Ehome_loadcommand, progress and error output, and the Ehome
    ''' terminal registry.
    ''' </summary>
    Private Main As Mainserver
    Public Sub New(ByVal xMain As Mainserver) 'ส่ง form ของ Class ที่เรียกใช้
        Main = xMain
    End Sub

    ''' <summary>
    ''' Takes at most 1000 rows per call, in Cmd_ID order, and returns an empty string.
    ''' </summary>
    Public Function LoadCommand() As String
        Dim re As String = ""
        Dim con As New connExecute(0)
        Main.Ehome_loadcommand.Stop()
        Dim sr As IDataReader
        Dim idx As Integer
        idx = 1
        Dim updateConn As New SqlClient.SqlConnection(sqlcon)
        Try
            updateConn.Open()
            con.Open()
            ' The reader keeps this connection busy until it is closed, so the update inside the
            ' loop runs on the separate updateConn connection. Val turns a missing or non-numeric
            ' MachID into 0.
            sr = con.ExecuteReader("select top 1000 * from ZFP_CommanManchine with(nolock) Where CmdTransTime is null and MachID= " & Val(MachID & "") & " Order by Cmd_ID", Nothing, CommandBehavior.Default)
            While sr.Read
                ' The row is marked as sent before it is dispatched. If the update fails, the
                ' command is not sent now; the row stays queued for the next pass.
                sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate()  Where Cmd_ID=" & Val(sr("Cmd_ID") & "")
                Try
                    Dim cmd As New SqlClient.SqlCommand(sqlStr, updateConn)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Continue While
                End Try
                ' A row whose CmdContent is empty is still stamped, so it leaves the queue without
                ' being sent.
                If sr("CmdContent") & "" <> "" Then
                    SendToMachine(ehomename, sr("CmdName") & "", Val(sr("Cmd_ID") & ""), sr("CmdContent") & "", "")
                End If
                ' With a 500 ms pause per row, a full batch of 1000 rows takes at least 500
                ' seconds.
                Thread.Sleep(500) 'ดีเลย์
            End While
            sr.Close()
            con.Close()
            updateConn.Close()
        Catch ex As Exception
            ' An error ends the batch: rows already stamped stay stamped, and rows not yet read
            ' stay queued.
            Main.WriteError_To_Listbox(ehomename & "Error LoadCommand :" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            ' sr is still Nothing if ExecuteReader itself failed.
            If sr IsNot Nothing Then sr.Close()
            con.Close()
            updateConn.Close()
        End Try
        Main.Ehome_loadcommand.Start()
        Return re
    End Function

    ''' <summary>
    ''' Unlike LoadCommand, rows are sent even when CmdContent is empty, and the terminal's
    ''' IPAddress2 is passed as ipReal. Only the getuser handler uses ipReal.
    ''' </summary>
    Public Function LoadcommandDT() As String
        Main.Ehome_loadcommand.Stop()
        Dim re As String
        Dim con As New connExecute(0)
        Dim Dt As DataTable
        Dim idx As Integer
        Dim iCount As Integer
        Dim sumrec As Integer
        Dim rowsrec As Integer
        Dim drNew As DataRow
        Try
            con.Open()
            sqlStr = "select top 500 ZFP_CommanManchine.*,IPAddress2 from ZFP_CommanManchine With(nolock) "
            ' Because of the inner join, a command whose MachID has no ZFM_Machine row is never
            ' loaded here.
            sqlStr += " inner join ZFM_Machine With(nolock) on ZFM_Machine.MachID = ZFP_CommanManchine.MachID "
            sqlStr &= " Where CmdTransTime Is null and ZFP_CommanManchine.MachID=" & Val(MachID & "") & " Order by Cmd_ID "
            Dt = con.GetDataTable(sqlStr, Nothing, CommandBehavior.Default)
            If Dt.Rows.Count > 0 Then
                idx = 1
                iCount = 0
                rowsrec = 0
                sumrec = Dt.Rows.Count
                Main.WriteProgress(0)
                For Each drNew In Dt.Rows
                    ' The update can reuse con because the rows are already copied into Dt, so no
                    ' reader holds the connection.
                    con.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate()  Where Cmd_ID=" & Val(drNew("Cmd_ID") & "")
                    con.cmdTxt()
                    con.cmdConnection()
                    ' A row whose update fails is not sent now; it stays queued for the next pass.
                    Try
                        con.ExecuteNonQuery()
                    Catch ex As Exception
                        Continue For
                    End Try
                    SendToMachine(ehomename, drNew("CmdName") & "", Val(drNew("Cmd_ID") & ""), drNew("CmdContent") & "", drNew("IPAddress2") & "")
                    Threading.Thread.Sleep(100) 'ดีเลย์
                    ' DoEvents lets the form repaint and handle input between rows, since this
                    ' loop runs on the caller's thread.
                    Application.DoEvents()
                    rowsrec += 1
                    ' Percent is truncated; with 3 rows the bar shows 33, 66, then 100.
                    Main.WriteProgress(Int(rowsrec / sumrec * 100))
                Next
            End If
            ' The bar is reset to 0 after the batch, and also when no rows were found.
            Main.WriteProgress(0)

        Catch ex As Exception
            Main.WriteError_To_Listbox(ehomename & "Error LoadCommand :" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        con.Close()
        Main.Ehome_loadcommand.Start()
        Return re
    End Function

    ''' <summary>
    ''' Handles at most 10 rows per call, so a larger backlog is cleared over several calls.
    ''' </summary>
    Public Function ChkcommandError() As String
        Main.Ehome_loadcommand.Stop()

        Dim re As String
        Dim con As New connExecute(0)
        Dim Dt As DataTable
        Dim idx As Integer
        Dim iCount As Integer
        Dim sumrec As Integer
        Dim rowsrec As Integer
        Dim drNew As DataRow
        Try
            con.Open()
            sqlStr = "select top 10 Cmd_ID from ZFP_CommanManchine With(nolock) "
            'ค้นหาคำสั่ง relog ที่ยังไม่ได้รับผล แล้วจะทำการ update CmdTransTime = NULL เพื่อให้ LoadcommandDT นำคำสั่งไปส่งให้ Machine ใหม่อีกครั้ง
            sqlStr &= " Where CmdTransTime is not null and CmdName='relog' and CmdOverTime is null and CmdReturn is null and ZFP_CommanManchine.MachID=" & Val(MachID & "") & " Order by Cmd_ID "
            Dt = con.GetDataTable(sqlStr, Nothing, CommandBehavior.Default)
            If Dt.Rows.Count > 0 Then
                idx = 1
                iCount = 0
                rowsrec = 0
                sumrec = Dt.Rows.Count
                Main.WriteProgress(0)
                For Each drNew In Dt.Rows
                    con.sqlStr = "update ZFP_CommanManchine set CmdTransTime = NULL Where Cmd_ID=" & Val(drNew("Cmd_ID") & "")
                    con.cmdTxt()
                    con.cmdConnection()
                    ' A failed reset is ignored; the row still matches the select and is picked up
                    ' by the next call.
                    Try
                        con.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                    Application.DoEvents()
                    rowsrec += 1
                    Main.WriteProgress(Int(rowsrec / sumrec * 100))
                Next
            End If
            Main.WriteProgress(0)

        Catch ex As Exception
            Main.WriteError_To_Listbox(ehomename & "Error ChkcommandError :" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        con.Close()
        Main.Ehome_loadcommand.Start()
        Return re
    End Function

    ''' <summary>
    ''' Any exception, such as CmdContent with no '=' for a command that splits on it, is caught and
    ''' logged. The row stays stamped as sent.
    ''' </summary>
    Public Sub SendToMachine(DeviceID As String, CmdName As String, Cmd_ID As String, CmdContent As String, Optional ipReal As String = "")
        Dim commandName As String = ""
        Try
            ' The terminal is looked up by DeviceID. If it is not found, or its
            ' m_iUserID is negative, the command is dropped, although it is already marked as
            ' sent.
            Dim xi = Main.Ehome.ck_manchineEhome.ckEhome(DeviceID)
            If xi Is Nothing Then Exit Sub
            If xi.m_iUserID < 0 Then Exit Sub
            Try
                commandName = CmdName
            Catch ex As Exception

            End Try

            ' Set again on every call, before any handler runs.
            Main.Ehome.FilePath_Facehttp = FilePath_Facehttp

            ' "allsenduser" and any name not listed here do nothing.
            Select Case commandName
                Case "allsenduser"
                Case "senduser"
                    ' Split("=")(1) takes the text between the first and second '=', so a value
                    ' that itself contains '=' is cut short.
                    Main.Ehome.cThreading.sendPersonToMachineCommand(xi, CmdContent.Split("=")(1), Cmd_ID)
                Case "deluser"
                    Main.Ehome.cThreading.DelPersonToMachine2(xi, CmdContent.Split("=")(1), Cmd_ID)
                Case "alldeluser"

                    Main.Ehome.cThreading.DelPersonAll(xi, Cmd_ID)

                Case "getallface"
                    Main.Ehome.cThreading.getFaceOnly(xi, Cmd_ID)
                Case "getuserall"
                    Main.Ehome.cThreading.getUserandFaceAllfromMachin(xi, Cmd_ID)
                Case "relog"
                    Dim startTime As String = ""
                    Dim endTime As String = ""

                    Dim cmdParts As String()
                    ' For content "x=D1 T1,D2 T2", startTime becomes "D1TT1+07:00" and endTime
                    ' becomes "D2TT2+07:00". If there is no ',' then index 1 throws and the outer
                    ' handler logs the error.
                    cmdParts = CmdContent.Split("=")
                    startTime = cmdParts(1).Split(",")(0)
                    endTime = cmdParts(1).Split(",")(1)
                    Try
                        ' A start part with no space makes Split(" ")(1) throw. The catch then
                        ' appends T00:00:00+07:00 to the whole part, so a date-only start begins
                        ' at midnight.
                        startTime = cmdParts(1).Split(",")(0).Split(" ")(0) & "T" & cmdParts(1).Split(",")(0).Split(" ")(1) & "+07:00"
                    Catch ex As Exception
                        startTime = startTime & "T" & "00:00:00+07:00"
                    End Try
                    Try
                        endTime = cmdParts(1).Split(",")(1).Split(" ")(0) & "T" & cmdParts(1).Split(",")(1).Split(" ")(1) & "+07:00"
                    Catch ex As Exception
                        ' In the same way, a date-only end is closed at 23:59:59 of that day.
                        endTime = endTime & "T" & "23:59:59+07:00"
                    End Try
                    ' Only TypeRelog 1 uses getEventLog; any other value uses the HTTP path with
                    ' the terminal's ip and credentials.
                    If xi.TypeRelog = 1 Then
                        Main.Ehome.cThreading.getEventLog(xi, startTime, endTime, Cmd_ID)
                    Else
                        Main.Ehome.cThreading.getEventLogHTTP(xi, startTime, endTime, Cmd_ID, xi.ip, xi.username, xi.pass)
                    End If

                Case "getuser"
                    Main.Ehome.cThreading.getUserandFaceByUser(xi, CmdContent.Split("=")(1), Cmd_ID, ipReal)
                Case "info"
                    Main.Ehome.cThreading.Info(xi, Cmd_ID)
                Case "clrDataAll"
                    Main.Ehome.cThreading.ClearDataAll(xi, Cmd_ID)
                Case "timezone"
                    Main.Ehome.cThreading.TimezoneToMachine(xi, CmdContent.Split("=")(1), Cmd_ID)
                Case "holiday"
                    Main.Ehome.cThreading.HolidayToMachine(xi, CmdContent.Split("=")(1), Cmd_ID)
                Case "holidaygroup"
                    Main.Ehome.cThreading.HolidayGroupToMachine(xi, CmdContent.Split("=")(1), Cmd_ID)
                Case "reboot"
                    Main.Ehome.cThreading.reboot(xi, Cmd_ID)
                Case "clrAttendance"
                    ' Passes the current local time as text. clrLog below passes the given date
                    ' with 00:00:01 instead.
                    Dim strNow = Now.ToString("yyyy-MM-dd HH:mm:ss")
                    Main.Ehome.cThreading.ClearTransaction(xi, Cmd_ID, strNow)
                Case "delallface"
                    Main.Ehome.cThreading.ClearBiophoto(xi, Cmd_ID)

                Case "clrLog"
                    Dim TempDate = CmdContent.Split("=")(1)

                    ' A value D becomes "D 00:00:01"; content with no '=' throws before this line.
                    TempDate = TempDate & " 00:00:01"

                    Main.Ehome.cThreading.ClearTransaction(xi, Cmd_ID, TempDate)
            End Select
        Catch ex As Exception
            Main.WriteError_To_Listbox("Error : " & ex.Message)
        End Try
    End Sub


End Class
