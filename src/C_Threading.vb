''' <summary>
''' Runs the queued terminal commands (C_LoadComman.SendToMachine, the poller on the UI thread) and
''' the web "poke" commands (Client_Tcp.getrequestProcess, the listener thread) through the shared
''' service instances on Main.Ehome (GetPerson, Face_, CardManagement_, Relog_, info_, CkConnec).
''' Those instances keep their request buffers in fields, so every job holds JobLock from start to
''' end and only one job runs at a time. Main.Ehome is read at call time, because this object is
''' created inside the C_ServiceHK constructor, before Mainserver assigns Ehome.
''' Each job closes its command row with Relog_.UpdateCommand(Cmd_ID, CmdReturn) when Cmd_ID is not
''' empty: 0 = done, 1 = the request failed or there was nothing to send, 10 = an exception (the
''' same code C_Relog.getEventLogHTTP writes), or the code Set_Person returned. The relog jobs are
''' closed by C_Relog itself.
''' </summary>
Public Class C_Threading
    Private Shared JobLock As New Object()
    Private Const RET_OK As Integer = 0
    Private Const RET_FAIL As Integer = 1
    Private Const RET_EXCEPTION As Integer = 10

    Dim Main As Mainserver
    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    Private ReadOnly Property Ehome As C_ServiceHK
        Get
            Return Main.Ehome
        End Get
    End Property

#Region "Person"
    ''' <summary>
    ''' senduser from the queue: the person with this card ID, linked to this machine through
    ''' ZFP_Person_Machine, is sent with Set_Person (and the card with SetCard when the machine uses
    ''' cards).
    ''' </summary>
    Public Sub sendPersonToMachineCommand(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_FAIL
            Try
                Result_ = SendPersonByCard(xi, UserID)
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|sendPersonToMachineCommand Error : " & UserID & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' senduser from the web request: same work as sendPersonToMachineCommand.
    ''' </summary>
    Public Sub sendPersonToMachine2(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_FAIL
            Try
                Result_ = SendPersonByCard(xi, UserID)
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|sendPersonToMachine2 Error : " & UserID & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' allsenduser from the web request: dt holds the ZFP_Person rows of this machine
    ''' (GetPerson.getDataUserAll). Every row is sent; one failed person does not stop the others.
    ''' </summary>
    Public Sub sendPersonToMachine(ByVal xi As C_MachineEHome, ByVal dt As DataTable, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                Dim xCount As Integer = 0
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มส่งพนักงานทั้งหมด : " & dt.Rows.Count & " คน " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                For Each row_1 As DataRow In dt.Rows
                    Try
                        Dim xRe As Integer = SendPersonRow(xi, row_1)
                        If xRe = 0 Then
                            xCount += 1
                        Else
                            Result_ = xRe
                        End If
                    Catch ex As Exception
                        Result_ = RET_EXCEPTION
                        Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|sendPersonToMachine Error : " & row_1!PersonCardID & "" & " : " & ex.Message & "|" & ex.StackTrace)
                    End Try
                Next
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ส่งพนักงานทั้งหมด สำเร็จ " & xCount & "/" & dt.Rows.Count & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|sendPersonToMachine Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' deluser: removes this employee number from the terminal.
    ''' </summary>
    Public Sub DelPersonToMachine2(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_FAIL
            Try
                If Ehome.GetPerson.Del_Person(xi, Trim(UserID & "")) Then
                    Result_ = RET_OK
                End If
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|DelPersonToMachine2 Error : " & UserID & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' alldeluser: removes every user from the terminal.
    ''' </summary>
    Public Sub DelPersonAll(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_FAIL
            Try
                If Ehome.GetPerson.Del_PersonAll(xi, Main) Then
                    Result_ = RET_OK
                End If
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|DelPersonAll Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
#End Region

#Region "Read from machine"
    ''' <summary>
    ''' getallface: downloads every face picture of face library FDID "1" (blackFD, the library
    ''' C_Info.CreateLibBioPhoto creates).
    ''' </summary>
    Public Sub getFaceOnly(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงรูปภาพทั้งหมด " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Face_.getFace(xi, "", "1", "blackFD", Main)
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงรูปภาพทั้งหมด เสร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|getFaceOnly Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' getuserall: reads every user from the terminal into ZFP_Person / ZFP_Person_Machine, then the
    ''' face pictures, then the card numbers when the machine uses cards.
    ''' </summary>
    Public Sub getUserandFaceAllfromMachin(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงข้อมูลพนักงานทั้งหมด " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Dim dt As DataTable = Ehome.GetPerson.Get_Person(xi, "")
                Ehome.GetPerson.SaveToDatabase(dt, Val(xi.MachID & ""))
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงข้อมูลพนักงาน : " & dt.Rows.Count & " คน " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Face_.getFace(xi, "", "1", "blackFD", Main)
                If xi.chkCard Then
                    Ehome.CardManagement_.getCard(xi, "", Main)
                End If
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงข้อมูลพนักงานทั้งหมด เสร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|getUserandFaceAllfromMachin Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' getuser: as getUserandFaceAllfromMachin for one employee number. ipReal (ZFM_Machine
    ''' IPAddress2) is accepted as the callers pass it; nothing in the code reads it.
    ''' </summary>
    Public Sub getUserandFaceByUser(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String, ByVal ipReal As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                UserID = Trim(UserID & "")
                Dim dt As DataTable = Nothing
                If UserID <> "" Then
                    dt = Ehome.GetPerson.Get_Person(xi, UserID)
                End If
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ไม่พบรหัสพนักงาน : " & UserID & " ในเครื่อง !! " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Result_ = RET_FAIL
                Else
                    Ehome.GetPerson.SaveToDatabase(dt, Val(xi.MachID & ""))
                    Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงข้อมูลพนักงาน : " & UserID & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Ehome.Face_.getFace(xi, UserID, "1", "blackFD", Main)
                    If xi.chkCard Then
                        Ehome.CardManagement_.getCard(xi, UserID, Main)
                    End If
                End If
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|getUserandFaceByUser Error : " & UserID & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' relog through the SDK pass-through. C_Relog closes (or re-queues) the command itself; only an
    ''' exception that escapes it (for example an event time it cannot parse) is closed here with 10.
    ''' The web request passes the raw "relog=" dates, so a value without "T" is turned into the
    ''' device format the way C_LoadComman.SendToMachine does it.
    ''' </summary>
    Public Sub getEventLog(ByVal xi As C_MachineEHome, ByVal startdate As String, ByVal Enddate As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Try
                If Trim(startdate & "") = "" Or Trim(Enddate & "") = "" Then
                    Main.WriteText_To_Listbox(xi.DeviceID_ & "--> relog : ไม่พบช่วงวันที่ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Exit Try
                End If
                startdate = ToDeviceTime(startdate, "00:00:00")
                Enddate = ToDeviceTime(Enddate, "23:59:59")
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงข้อมูลเวลา : " & startdate & " - " & Enddate & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Relog_.getEventLog(xi, Main, startdate, Enddate, Cmd_ID)
            Catch ex As Exception
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|getEventLog Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
                CloseCommand(Cmd_ID, RET_EXCEPTION)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' relog over HTTP straight to the terminal (TypeRelog other than 1). C_Relog closes the command.
    ''' </summary>
    Public Sub getEventLogHTTP(ByVal xi As C_MachineEHome, ByVal startdate As String, ByVal Enddate As String, ByVal Cmd_ID As String, ByVal ip As String, ByVal username As String, ByVal pass As String)
        SyncLock JobLock
            Try
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงข้อมูลเวลา (HTTP) : " & startdate & " - " & Enddate & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Relog_.getEventLogHTTP(xi, Main, startdate, Enddate, Cmd_ID, ip, username, pass)
            Catch ex As Exception
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|getEventLogHTTP Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
                CloseCommand(Cmd_ID, RET_EXCEPTION)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' info: user count, firmware, transaction count, IP address and face count into ZFM_Machine.
    ''' </summary>
    Public Sub Info(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                If Not Ehome.info_.Count_Person(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.deviceInfo(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.GetTransaction(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.Networkinterface2(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.Count_Face(xi, Main) Then Result_ = RET_FAIL
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> Info " & If(Result_ = RET_OK, "สำเร็จ ", "Error !!! ") & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|Info Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
#End Region

#Region "Machine settings"
    ''' <summary>
    ''' clrDataAll: deletes every user, the event log (then storage back to cycle mode), capture and
    ''' user pictures, and the face library, which is created again empty (FDID "1").
    ''' </summary>
    Public Sub ClearDataAll(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มลบข้อมูลทั้งหมด " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                If Not Ehome.GetPerson.Del_PersonAll(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.ClearTransaction(xi, Main, Now.ToString("yyyy-MM-dd HH:mm:ss")) Then Result_ = RET_FAIL
                If Not Ehome.info_.SetCycleMode(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.ClearAttPhoto(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.ClearUserpic(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.ClearBioPhoto(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.CreateLibBioPhoto(xi, Main) Then Result_ = RET_FAIL
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ลบข้อมูลทั้งหมด " & If(Result_ = RET_OK, "สำเร็จ ", "Error !!! ") & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|ClearDataAll Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' timezone: week plan id from ZFM_TimeZone, then the plan template of the same id.
    ''' </summary>
    Public Sub TimezoneToMachine(ByVal xi As C_MachineEHome, ByVal id As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                id = Trim(id & "")
                Dim AccessControl As New C_AccessControl(Main)
                If Not AccessControl.SetTimeZone(xi, id) Then Result_ = RET_FAIL
                If Not AccessControl.SetEnableUserRightPlanTemplate(xi, id) Then Result_ = RET_FAIL
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|TimezoneToMachine Error : " & id & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' holiday: holiday plan id from ZFM_Holiday.
    ''' </summary>
    Public Sub HolidayToMachine(ByVal xi As C_MachineEHome, ByVal id As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                If Not New C_AccessControl(Main).SetHoliday(xi, Trim(id & "")) Then Result_ = RET_FAIL
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|HolidayToMachine Error : " & id & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' holidaygroup: the holidays of this holiday type as one group.
    ''' </summary>
    Public Sub HolidayGroupToMachine(ByVal xi As C_MachineEHome, ByVal HolidayType As String, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                If Not New C_AccessControl(Main).SetHolidayGroup(xi, Trim(HolidayType & "")) Then Result_ = RET_FAIL
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|HolidayGroupToMachine Error : " & HolidayType & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' reboot: the same request Client_Tcp sends (C_CkConnec.Reboot). The row is closed before the
    ''' terminal goes offline only in the database; the terminal registers again after the restart.
    ''' </summary>
    Public Sub reboot(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_FAIL
            Try
                If Ehome.CkConnec.Reboot(xi, Main) Then Result_ = RET_OK
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|reboot Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' clrAttendance / clrLog: clears the events up to TimeNow ("yyyy-MM-dd HH:mm:ss"), then puts the
    ''' event storage back to cycle mode.
    ''' </summary>
    Public Sub ClearTransaction(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String, ByVal TimeNow As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                If Not Ehome.info_.ClearTransaction(xi, Main, TimeNow) Then Result_ = RET_FAIL
                Ehome.info_.SetCycleMode(xi, Main)
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|ClearTransaction Error : " & TimeNow & " : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
    ''' <summary>
    ''' delallface: deletes the face library and creates FDID "1" again, which getFace and Count_Face
    ''' read.
    ''' </summary>
    Public Sub ClearBiophoto(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        SyncLock JobLock
            Dim Result_ As Integer = RET_OK
            Try
                If Not Ehome.info_.ClearBioPhoto(xi, Main) Then Result_ = RET_FAIL
                If Not Ehome.info_.CreateLibBioPhoto(xi, Main) Then Result_ = RET_FAIL
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|ClearBiophoto Error : " & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            CloseCommand(Cmd_ID, Result_)
        End SyncLock
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Sends the person with this card ID, if ZFP_Person_Machine links them to this machine.
    ''' Returns 0, the Set_Person code, or 1 when no such person is found.
    ''' </summary>
    Private Function SendPersonByCard(ByVal xi As C_MachineEHome, ByVal UserID As String) As Integer
        UserID = Trim(UserID & "")
        Dim dt As DataTable = getPersonOfMachine(xi.MachID, UserID)
        If UserID = "" Or dt.Rows.Count = 0 Then
            Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ไม่พบรหัสพนักงาน : " & UserID & " ของเครื่องนี้ในฐานข้อมูล " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Return RET_FAIL
        End If
        Return SendPersonRow(xi, dt.Rows(0))
    End Function
    ''' <summary>
    ''' One ZFP_Person row to the terminal. A missing StartDate or EndDate takes the validity
    ''' C_User uses for its card template (2019-01-01 to 2030-01-01). The card is sent only after the
    ''' person was accepted, and a card error is logged without changing the result.
    ''' </summary>
    Private Function SendPersonRow(ByVal xi As C_MachineEHome, ByVal row_1 As DataRow) As Integer
        Dim PersonCardID As String = row_1!PersonCardID & ""
        Dim beginTime As Date = New Date(2019, 1, 1)
        Dim endTime As Date = New Date(2030, 1, 1)
        If Not IsDBNull(row_1!StartDate) Then beginTime = row_1!StartDate
        If Not IsDBNull(row_1!EndDate) Then endTime = row_1!EndDate

        Dim xRe As Integer = Ehome.GetPerson.Set_Person(xi, PersonCardID, row_1!FnameE & "", beginTime, endTime, "1", Val(row_1!privilege_ & ""), row_1!pass_Word & "")
        If xRe = 0 AndAlso xi.chkCard AndAlso (row_1!CardProx & "") <> "" Then
            Try
                Ehome.CardManagement_.SetCard(xi, PersonCardID, row_1!CardProx & "", Main)
            Catch ex As Exception
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|SetCard Error : " & PersonCardID & " : " & ex.Message & "|" & ex.StackTrace)
            End Try
        End If
        Return xRe
    End Function
    ''' <summary>
    ''' ZFP_Person row(s) of one card ID linked to one machine. The poller has already stamped the
    ''' senduser row, so the getDataBYUser lookups (pending commands only) cannot be used here.
    ''' </summary>
    Private Function getPersonOfMachine(ByVal MachID As String, ByVal PersonCardID As String) As DataTable
        Dim dt As New DataTable("ZFP_Person")
        Dim Con As New SqlClient.SqlConnection(sqlcon)
        Con.Open()
        Try
            Dim cmd As New SqlClient.SqlCommand(" SELECT ZFP_Person.* FROM ZFP_Person " _
                & " INNER JOIN ZFP_Person_Machine ON ZFP_Person.PersonCardID = ZFP_Person_Machine.PersonCardID " _
                & " Where ZFP_Person.PersonCardID = @PersonCardID and ZFP_Person_Machine.MachID = @MachID ", Con)
            cmd.Parameters.AddWithValue("@PersonCardID", PersonCardID)
            cmd.Parameters.AddWithValue("@MachID", CInt(Val(MachID & "")))
            Dim da As New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Finally
            Con.Close()
            Con.Dispose()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' "2024-01-31 08:00:00" becomes "2024-01-31T08:00:00+07:00"; a date alone takes DefaultTime.
    ''' A value that already has a "T" is left as it is.
    ''' </summary>
    Private Function ToDeviceTime(ByVal s As String, ByVal DefaultTime As String) As String
        s = Trim(s & "")
        If s.Contains("T") Then Return s
        Dim p() As String = s.Split(" "c)
        If p.Length > 1 AndAlso p(1) <> "" Then
            Return p(0) & "T" & p(1) & "+07:00"
        End If
        Return p(0) & "T" & DefaultTime & "+07:00"
    End Function
    ''' <summary>
    ''' Stamps CmdOverTime and CmdReturn. An empty Cmd_ID (most web requests) closes nothing, because
    ''' UpdateCommand would turn it into Cmd_ID 0.
    ''' </summary>
    Private Sub CloseCommand(ByVal Cmd_ID As String, ByVal CmdReturn As Integer)
        If Trim(Cmd_ID & "") = "" Then Exit Sub
        Try
            Ehome.Relog_.UpdateCommand(Trim(Cmd_ID & ""), CmdReturn)
        Catch ex As Exception
            Main.WriteError_To_Listbox("C_Threading|UpdateCommand Error : " & Cmd_ID & " : " & ex.Message)
        End Try
    End Sub
#End Region
End Class
