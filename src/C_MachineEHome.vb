' Keeps per-device state for connected EHome devices and keeps it in step with each device's
' ZFM_Machine database row. RegisterEhome is the entry point: it reuses a live cached instance, or
' loads the row by serial number through getDataDeviceID, stamps Last_Time, schedules reload and
' relog times and stores the instance in the shared Mem2 dictionary keyed by device ID. ckEhome
' looks a device up and UpdateTimetoDatabase removes the entry held by a user ID. loadMachine
' refreshes a cached instance's flags, credentials and registration state from the database.
' GenSN_Code checks a stored SN_Code against the serial number, and its result sets IsValidate.
Imports EhomeClassSDK.EhomeClass
Imports SellaVex.ModulClass
Public Class C_MachineEHome
    ''' <summary>
    ''' Stays -1 until RegisterEhome assigns the login user ID; RegisterEhome and ckEhome treat a
    ''' cached instance with a negative value as not live, and UpdateTimetoDatabase finds instances
    ''' by this value.
    ''' </summary>
    Public m_iUserID As Integer = -1
    Public DeviceID_ As String = ""
    Public ckActive_Time As DateTime
    Public LastTime As Date = Now
    Public LastTimeEvenlog As Date = Now
    Public LastTime_Reload As Date
    Public LastTime_Relog As Date
    Public ConnecTime As Date = Now
    ''' <summary>
    ''' Holds the database key as a string; getDataDeviceID first sets it to "0", and RegisterEhome
    ''' treats Val(MachID) &lt;= 0 as a failed load.
    ''' </summary>
    Public MachID As String = ""
    Public chkCard As Boolean = False
    Public chkFinger As Boolean = False
    Public Remark As String = ""
    Public SN As String = ""
    ''' <summary>
    ''' Set from GenSN_Code; loadMachine recomputes it only while it is still False.
    ''' </summary>
    Public IsValidate As Boolean = False
    Public DeviceType As String = "att"
    Public MachName As String = ""
    Public ip As String = ""
    Public username As String = ""
    Public pass As String = ""
    Public TypeRelog As Integer = 1
    ''' <summary>
    ''' Shared registry of registered instances keyed by device ID; only RegisterEhome adds entries,
    ''' and RegisterEhome and UpdateTimetoDatabase remove them.
    ''' </summary>
    Public Shared Mem2 As Dictionary(Of String, C_MachineEHome)
    Dim Main As Mainserver
    Public Sub New(xMain As Mainserver)
        Main = xMain
        ' Created by the first constructor call only, so every later instance shares the same
        ' dictionary.
        If Mem2 Is Nothing Then
            Mem2 = New Dictionary(Of String, C_MachineEHome)
        End If
    End Sub
    ''' <summary>
    ''' Finds the ZFM_Machine row for this serial number and loads its settings into this object. A
    ''' missing row is inserted and a changed device ID is written back; both then loop to re-read,
    ''' so the method exits after reading a row whose IPAddress equals DeviceID, or with MachID 0
    ''' when that insert or update fails.
    ''' </summary>
    Public Sub getDataDeviceID(DeviceID As String, sn_ As String)
        MachID = 0
        While True
            Dim mydata As New Mydata(adoConn, "", "")
            Dim dtset As New DataSet()
            Try
                dtset.Tables("ZFM_Machine").Clear()
            Catch ex As Exception

            End Try
            ' The serial number is trimmed and its single quotes doubled before being placed in
            ' the SQL text; DeviceID gets the same quote doubling below.
            sqlStr = "select * " & _
                                "FROM ZFM_Machine Where SN='" & sn_.Trim.Replace("'", "''") & "'  "
            mydata.GetDataset(dtset, sqlStr, "ZFM_Machine", False)
            If dtset.Tables("ZFM_Machine").Rows.Count > 0 Then
                MachID = dtset.Tables("ZFM_Machine").Rows(0)("MachID") & ""
                ' A stored IPAddress that differs from DeviceID is overwritten and the loop
                ' re-reads, so the fields below come from a row whose IPAddress already equals
                ' DeviceID.
                If DeviceID & "" <> dtset.Tables("ZFM_Machine").Rows(0)("IPAddress") & "" Then
                    Dim execute As New connExecute(0)
                    execute.Open()
                    Try
                        execute.sqlStr = "update ZFM_Machine Set IPAddress='" & (DeviceID & "").Replace("'", "''") & "' where MachID= " & MachID & " "
                        execute.cmdConnection()
                        execute.ExecuteNonQuery()
                    Catch ex As Exception
                        execute.Close()
                        MachID = 0
                        Exit While
                    End Try
                    execute.Close()
                    Continue While
                End If

                DeviceID_ = dtset.Tables("ZFM_Machine").Rows(0)("IPAddress") & ""
                SN = dtset.Tables("ZFM_Machine").Rows(0)("SN") & ""
                MachName = dtset.Tables("ZFM_Machine").Rows(0)("MachName") & ""
                ' A value that cannot convert to Boolean leaves chkCard unchanged; chkFinger below
                ' behaves the same way.
                Try
                    chkCard = dtset.Tables("ZFM_Machine").Rows(0)("chkCard")
                Catch ex As Exception

                End Try
                Try
                    chkFinger = dtset.Tables("ZFM_Machine").Rows(0)("chkFinger")
                Catch ex As Exception

                End Try
                Remark = dtset.Tables("ZFM_Machine").Rows(0)("Remark") & ""
                IsValidate = GenSN_Code(SN, dtset.Tables("ZFM_Machine").Rows(0)("SN_Code") & "")
                DeviceType = dtset.Tables("ZFM_Machine").Rows(0)("DeviceType") & ""
                If Not IsValidate Then
                    Main.WriteText_To_Listbox(DeviceID & "--> กรุณาลงทะเบียนเครื่องสแกน !!!")
                End If
                ip = dtset.Tables("ZFM_Machine").Rows(0)("IPAddress2") & ""
                username = dtset.Tables("ZFM_Machine").Rows(0)("UserName") & ""
                pass = dtset.Tables("ZFM_Machine").Rows(0)("PWD") & ""
                ' A missing or non-convertible TypeRelog falls back to 1.
                Try
                    TypeRelog = dtset.Tables("ZFM_Machine").Rows(0)("TypeRelog")
                Catch ex As Exception
                    TypeRelog = 1
                End Try
                Exit While
            Else
                ' The new row uses DeviceID as both MachName and IPAddress, with an empty SN_Code.
                ' The loop then re-reads it, and the empty SN_Code makes GenSN_Code return False,
                ' so the unregistered message is logged.
                Dim execute As New connExecute(0)
                execute.Open()
                Try
                    execute.sqlStr = "Insert into ZFM_Machine(MachName,SN,SN_Code,IPAddress,chkCard,chkFinger,DeviceType,TypeRelog) values('" & (DeviceID & "").Replace("'", "''") & "','" & (sn_ & "").Trim.Replace("'", "''") & "','','" & (DeviceID & "").Replace("'", "''") & "',0,0,'att',1)"
                    execute.cmdConnection()
                    execute.ExecuteNonQuery()
                Catch ex As Exception
                    execute.Close()
                    MachID = 0
                    Exit While
                End Try
                execute.Close()
            End If

        End While

    End Sub
    ''' <summary>
    ''' Returns the cached instance when its user ID is non-negative, this instance when the cached
    ''' one is not live, and Nothing when the device ID is not cached.
    ''' </summary>
    Public Function ckEhome(DeviceID As String) As C_MachineEHome
        If Mem2.ContainsKey(DeviceID) Then
            Dim m = Mem2(DeviceID)
            If m.m_iUserID >= 0 Then
                Return m
            Else
                Return Me
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The lUserID argument is ignored when a live instance already exists. In that case only that
    ''' instance's Last_Time is touched and it is returned. Database errors on that update are
    ''' swallowed.
    ''' </summary>
    Public Function RegisterEhome(DeviceID As String, lUserID As Integer, sn_ As String) As C_MachineEHome
        If Mem2.ContainsKey(DeviceID) Then
            Dim m = Mem2(DeviceID)
            If m.m_iUserID >= 0 Then
                Dim execute As New connExecute(0)
                execute.Open()
                Try
                    execute.sqlStr = "update ZFM_Machine set Last_Time = getdate() Where MachID=" & Val(m.MachID & "") & ""
                    execute.cmdConnection()
                    execute.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                execute.Close()
                Return m
            Else
                ' A cached entry with a negative user ID is dropped, so this instance can take its
                ' place.
                Mem2.Remove(DeviceID)
            End If
        End If
        m_iUserID = lUserID
        DeviceID_ = DeviceID
        getDataDeviceID(DeviceID, sn_)
        ' When the load fails, the instance is returned with its user ID set but is never added to
        ' Mem2, so ckEhome will return Nothing for this device.
        If Val(MachID & "") <= 0 Then
            Main.WriteText_To_Listbox(DeviceID & "--> Connect Fail ")
            Return Me
        End If

        LastTime = Now
        Dim executes As New connExecute(0)
        executes.Open()
        Try
            executes.sqlStr = "update ZFM_Machine set Last_Time = getdate() Where MachID=" & Val(Me.MachID & "")
            executes.cmdConnection()
            executes.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        executes.Close()
        ' Staggers reloads by device count. For example, with 2 devices cached, the reload is due
        ' in 360 + 3 * 5 = 375 minutes.
        LastTime_Reload = Now.AddMinutes(360 + ((Mem2.Count + 1) * 5))
        LastTime_Relog = Now.AddHours(1)
        ' The key cannot already exist here, because a present key either returned above or was
        ' removed.
        Mem2.Add(DeviceID, Me)
        Main.WriteText_To_Listbox(DeviceID & " --> Connect : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        Return Me
    End Function
    Public Function UpdateTimetoDatabase(m_iUserID As Integer) As String
        ' Only an exact single match is removed and its device ID returned. Zero or several
        ' matches leave Mem2 unchanged and return "".
        Dim Machine = From m In C_MachineEHome.Mem2.Values Where m.m_iUserID = m_iUserID Select m
        Dim DeviceID = ""
        If Machine.Count = 1 Then
            DeviceID = Machine(0).DeviceID_
            Mem2.Remove(Machine(0).DeviceID_)
        End If
        Return DeviceID
    End Function
    ''' <summary>
    ''' DeviceID is matched against DeviceID_ and against the IPAddress column.
    ''' </summary>
    Public Sub loadMachine(DeviceID As String)
        Dim Machine = From m In C_MachineEHome.Mem2.Values Where m.DeviceID_ = DeviceID Select m
        ' Only the first cached instance with this device ID is refreshed.
        If Machine.Count >= 1 Then

            Dim mydata1 As New Mydata(adoConn, "", "")
            Dim dtset1 As New DataSet()
            Try
                dtset1.Tables("ZFM_Machine").Clear()
            Catch ex As Exception

            End Try
            sqlStr = "select * from ZFM_Machine with(nolock) Where IPAddress='" & (DeviceID & "").Replace("'", "''") & "' "
            mydata1.GetDataset(dtset1, sqlStr, "ZFM_Machine", False)
            If dtset1.Tables("ZFM_Machine").Rows.Count > 0 Then
                Try
                    Machine(0).chkCard = dtset1.Tables("ZFM_Machine").Rows(0)("chkCard")
                Catch ex As Exception

                End Try
                Try
                    Machine(0).chkFinger = dtset1.Tables("ZFM_Machine").Rows(0)("chkFinger")
                Catch ex As Exception

                End Try
                ' Once validated, an instance is not rechecked, so a later change to SN_Code has
                ' no effect until the instance is reloaded.
                If Machine(0).IsValidate Then

                Else
                    Machine(0).IsValidate = GenSN_Code(dtset1.Tables("ZFM_Machine").Rows(0)("SN") & "", dtset1.Tables("ZFM_Machine").Rows(0)("SN_Code") & "")
                    If Not Machine(0).IsValidate Then
                        Main.WriteText_To_Listbox(Machine(0).DeviceID_ & "--> กรุณาลงทะเบียนเครื่องสแกน !!!")
                    Else

                        Main.WriteText_To_Listbox(Machine(0).DeviceID_ & "--> ลงทะเบียนเครื่องสแกน สำเร็จ")

                    End If
                End If
                Try
                    Machine(0).TypeRelog = dtset1.Tables("ZFM_Machine").Rows(0)("TypeRelog")
                Catch ex As Exception

                End Try
                Machine(0).username = dtset1.Tables("ZFM_Machine").Rows(0)("UserName") & ""
                Machine(0).pass = dtset1.Tables("ZFM_Machine").Rows(0)("PWD") & ""
                Machine(0).ip = dtset1.Tables("ZFM_Machine").Rows(0)("IPAddress2") & ""
            End If
        End If

    End Sub
    ''' <summary>
    ''' Derives a string from the serial number and compares it with hexEncrypt.Decrypt(SN_Code).
    ''' Any exception, including one from Decrypt, returns False.
    ''' </summary>
    Function GenSN_Code(sn As String, SN_Code As String) As Boolean
        Dim hexEncrypt As New HexEncrypt
        ' Padding makes sn at least 13 characters, so the empty test below only fires for an empty
        ' SN_Code.
        sn = sn.PadLeft(13, "0"c)
        Try
            If sn = "" Or SN_Code = "" Then
                Return False
            End If
            Try
                ' For a 19-character serial, the first 3 characters are dropped and each '0'
                ' becomes '1'. For example, "ABC1234567890123456" gives "1234567891123456".
                If sn.Length = 19 Then
                    If sn.Substring(3).Replace("0", "1") = hexEncrypt.Decrypt(SN_Code) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' Otherwise, digits are kept and every other character becomes '0', then each
                    ' '0' becomes '1'. For example, "AB12" pads to "000000000AB12", maps to
                    ' "0000000000012" and is compared as "1111111111112".
                    Dim s As String = ""
                    For Each c As Char In sn.ToCharArray()
                        If IsNumeric(c) Then
                            If s = "" Then
                                s = c
                            Else
                                s += c
                            End If
                        Else
                            If s = "" Then
                                s = c.ToString.Replace(c, "0")
                            Else
                                s += c.ToString.Replace(c, "0")
                            End If

                        End If


                    Next
                    If s.Replace("0", "1") = hexEncrypt.Decrypt(SN_Code) Then
                        Return True
                    Else
                        Return False
                    End If
                End If

            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
