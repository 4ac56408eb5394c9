''' <summary>
''' Terminal jobs from C_LoadComman.SendToMachine and Client_Tcp.getrequestProcess, run one at a time under JobLock
''' on the shared Main.Ehome services. Ehome is read at call time: it is assigned after this object is created.
''' </summary>
Public Class C_Threading
    Private Shared JobLock As New Object()
    Private Const RET_OK As Integer = 0         ' CmdReturn: done
    Private Const RET_FAIL As Integer = 1       ' the request failed or there was nothing to send
    Private Const RET_EXCEPTION As Integer = 10 ' an exception (the code C_Relog.getEventLogHTTP writes)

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
    ''' <summary>senduser from the queue: the person with this card ID, linked to this machine, and the card.</summary>
    Public Sub sendPersonToMachineCommand(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "sendPersonToMachineCommand", UserID & " : ", Function() SendPersonByCard(xi, UserID))
    End Sub
    ''' <summary>senduser from the web request: same work as sendPersonToMachineCommand.</summary>
    Public Sub sendPersonToMachine2(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "sendPersonToMachine2", UserID & " : ", Function() SendPersonByCard(xi, UserID))
    End Sub
    ''' <summary>allsenduser: every ZFP_Person row in dt (GetPerson.getDataUserAll); a failed person does not stop the others.</summary>
    Public Sub sendPersonToMachine(ByVal xi As C_MachineEHome, ByVal dt As DataTable, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "sendPersonToMachine", "",
            Function()
                Dim Result_ As Integer = RET_OK, xCount As Integer = 0
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มส่งพนักงานทั้งหมด : " & dt.Rows.Count & " คน " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                For Each row_1 As DataRow In dt.Rows
                    Try
                        Dim xRe As Integer = SendPersonRow(xi, row_1)
                        If xRe = RET_OK Then xCount += 1 Else Result_ = xRe
                    Catch ex As Exception
                        Result_ = RET_EXCEPTION
                        Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|sendPersonToMachine Error : " & row_1!PersonCardID & "" & " : " & ex.Message & "|" & ex.StackTrace)
                    End Try
                Next
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ส่งพนักงานทั้งหมด สำเร็จ " & xCount & "/" & dt.Rows.Count & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Return Result_
            End Function)
    End Sub
    ''' <summary>deluser: removes this employee number from the terminal.</summary>
    Public Sub DelPersonToMachine2(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "DelPersonToMachine2", UserID & " : ", Function() AllOk(Ehome.GetPerson.Del_Person(xi, Trim(UserID & ""))))
    End Sub
    ''' <summary>alldeluser: removes every user from the terminal.</summary>
    Public Sub DelPersonAll(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "DelPersonAll", "", Function() AllOk(Ehome.GetPerson.Del_PersonAll(xi, Main)))
    End Sub
#End Region

#Region "Read from machine"
    ''' <summary>getallface: every face picture of face library FDID "1" (blackFD).</summary>
    Public Sub getFaceOnly(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "getFaceOnly", "",
            Function()
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงรูปภาพทั้งหมด " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Face_.getFace(xi, "", "1", "blackFD", Main)
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงรูปภาพทั้งหมด เสร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Return RET_OK
            End Function)
    End Sub
    ''' <summary>getuserall: every user into ZFP_Person / ZFP_Person_Machine, then the faces, then the cards (chkCard).</summary>
    Public Sub getUserandFaceAllfromMachin(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "getUserandFaceAllfromMachin", "",
            Function()
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงข้อมูลพนักงานทั้งหมด " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Dim dt As DataTable = Ehome.GetPerson.Get_Person(xi, "")
                Ehome.GetPerson.SaveToDatabase(dt, Val(xi.MachID & ""))
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงข้อมูลพนักงาน : " & dt.Rows.Count & " คน " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Face_.getFace(xi, "", "1", "blackFD", Main)
                If xi.chkCard Then Ehome.CardManagement_.getCard(xi, "", Main)
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงข้อมูลพนักงานทั้งหมด เสร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Return RET_OK
            End Function)
    End Sub
    ''' <summary>getuser: as getUserandFaceAllfromMachin for one employee number. ipReal is not read.</summary>
    Public Sub getUserandFaceByUser(ByVal xi As C_MachineEHome, ByVal UserID As String, ByVal Cmd_ID As String, ByVal ipReal As String)
        UserID = Trim(UserID & "")
        RunJob(xi, Cmd_ID, "getUserandFaceByUser", UserID & " : ",
            Function()
                Dim dt As DataTable = If(UserID <> "", Ehome.GetPerson.Get_Person(xi, UserID), Nothing)
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ไม่พบรหัสพนักงาน : " & UserID & " ในเครื่อง !! " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Return RET_FAIL
                End If
                Ehome.GetPerson.SaveToDatabase(dt, Val(xi.MachID & ""))
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ดึงข้อมูลพนักงาน : " & UserID & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Face_.getFace(xi, UserID, "1", "blackFD", Main)
                If xi.chkCard Then Ehome.CardManagement_.getCard(xi, UserID, Main)
                Return RET_OK
            End Function)
    End Sub
    ''' <summary>relog through the SDK; C_Relog closes the command. Raw web dates (no "T") get the device format.</summary>
    Public Sub getEventLog(ByVal xi As C_MachineEHome, ByVal startdate As String, ByVal Enddate As String, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "getEventLog", "",
            Function()
                If Trim(startdate & "") = "" Or Trim(Enddate & "") = "" Then
                    Main.WriteText_To_Listbox(xi.DeviceID_ & "--> relog : ไม่พบช่วงวันที่ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Else
                    startdate = ToDeviceTime(startdate, "00:00:00")
                    Enddate = ToDeviceTime(Enddate, "23:59:59")
                    Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงข้อมูลเวลา : " & startdate & " - " & Enddate & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Ehome.Relog_.getEventLog(xi, Main, startdate, Enddate, Cmd_ID)
                End If
                Return Nothing
            End Function)
    End Sub
    ''' <summary>relog over HTTP straight to the terminal (TypeRelog other than 1); C_Relog closes the command.</summary>
    Public Sub getEventLogHTTP(ByVal xi As C_MachineEHome, ByVal startdate As String, ByVal Enddate As String, ByVal Cmd_ID As String, ByVal ip As String, ByVal username As String, ByVal pass As String)
        RunJob(xi, Cmd_ID, "getEventLogHTTP", "",
            Function()
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มดึงข้อมูลเวลา (HTTP) : " & startdate & " - " & Enddate & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Ehome.Relog_.getEventLogHTTP(xi, Main, startdate, Enddate, Cmd_ID, ip, username, pass)
                Return Nothing
            End Function)
    End Sub
    ''' <summary>info: user count, firmware, transaction count, IP address and face count into ZFM_Machine.</summary>
    Public Sub Info(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "Info", "",
            Function()
                Dim Result_ As Integer = AllOk(Ehome.info_.Count_Person(xi, Main), Ehome.info_.deviceInfo(xi, Main), Ehome.info_.GetTransaction(xi, Main),
                                               Ehome.info_.Networkinterface2(xi, Main), Ehome.info_.Count_Face(xi, Main))
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> Info " & If(Result_ = RET_OK, "สำเร็จ ", "Error !!! ") & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Return Result_
            End Function)
    End Sub
#End Region

#Region "Machine settings"
    ''' <summary>clrDataAll: users, event log (then cycle mode), capture and user pictures, and the face library (created again).</summary>
    Public Sub ClearDataAll(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "ClearDataAll", "",
            Function()
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> เริ่มลบข้อมูลทั้งหมด " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Dim Result_ As Integer = AllOk(Ehome.GetPerson.Del_PersonAll(xi, Main), Ehome.info_.ClearTransaction(xi, Main, Now.ToString("yyyy-MM-dd HH:mm:ss")),
                                               Ehome.info_.SetCycleMode(xi, Main), Ehome.info_.ClearAttPhoto(xi, Main), Ehome.info_.ClearUserpic(xi, Main),
                                               Ehome.info_.ClearBioPhoto(xi, Main), Ehome.info_.CreateLibBioPhoto(xi, Main))
                Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ลบข้อมูลทั้งหมด " & If(Result_ = RET_OK, "สำเร็จ ", "Error !!! ") & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Return Result_
            End Function)
    End Sub
    ''' <summary>timezone: week plan id from ZFM_TimeZone, then the plan template of the same id.</summary>
    Public Sub TimezoneToMachine(ByVal xi As C_MachineEHome, ByVal id As String, ByVal Cmd_ID As String)
        id = Trim(id & "")
        RunJob(xi, Cmd_ID, "TimezoneToMachine", id & " : ",
            Function()
                Dim AccessControl As New C_AccessControl(Main)
                Return AllOk(AccessControl.SetTimeZone(xi, id), AccessControl.SetEnableUserRightPlanTemplate(xi, id))
            End Function)
    End Sub
    ''' <summary>holiday: holiday plan id from ZFM_Holiday.</summary>
    Public Sub HolidayToMachine(ByVal xi As C_MachineEHome, ByVal id As String, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "HolidayToMachine", id & " : ", Function() AllOk(New C_AccessControl(Main).SetHoliday(xi, Trim(id & ""))))
    End Sub
    ''' <summary>holidaygroup: the holidays of this holiday type as one group.</summary>
    Public Sub HolidayGroupToMachine(ByVal xi As C_MachineEHome, ByVal HolidayType As String, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "HolidayGroupToMachine", HolidayType & " : ", Function() AllOk(New C_AccessControl(Main).SetHolidayGroup(xi, Trim(HolidayType & ""))))
    End Sub
    ''' <summary>reboot (C_CkConnec.Reboot); the row is closed before the terminal restarts and registers again.</summary>
    Public Sub reboot(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "reboot", "", Function() AllOk(Ehome.CkConnec.Reboot(xi, Main)))
    End Sub
    ''' <summary>clrAttendance / clrLog: events up to TimeNow ("yyyy-MM-dd HH:mm:ss"), then cycle mode (its result is ignored).</summary>
    Public Sub ClearTransaction(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String, ByVal TimeNow As String)
        RunJob(xi, Cmd_ID, "ClearTransaction", TimeNow & " : ",
            Function()
                Dim Result_ As Integer = AllOk(Ehome.info_.ClearTransaction(xi, Main, TimeNow))
                Ehome.info_.SetCycleMode(xi, Main)
                Return Result_
            End Function)
    End Sub
    ''' <summary>delallface: deletes the face library and creates FDID "1" again (read by getFace and Count_Face).</summary>
    Public Sub ClearBiophoto(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String)
        RunJob(xi, Cmd_ID, "ClearBiophoto", "", Function() AllOk(Ehome.info_.ClearBioPhoto(xi, Main), Ehome.info_.CreateLibBioPhoto(xi, Main)))
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>Runs Work under JobLock; an exception is logged as JobName and gives 10. Closes Cmd_ID with the code,
    ''' unless Work returns Nothing (the relog jobs, closed by C_Relog).</summary>
    Private Sub RunJob(ByVal xi As C_MachineEHome, ByVal Cmd_ID As String, ByVal JobName As String, ByVal Detail As String, ByVal Work As Func(Of Integer?))
        SyncLock JobLock
            Dim Result_ As Integer? = Nothing
            Try
                Result_ = Work()
            Catch ex As Exception
                Result_ = RET_EXCEPTION
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|" & JobName & " Error : " & Detail & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            If Result_.HasValue Then CloseCommand(Cmd_ID, Result_.Value)
        End SyncLock
    End Sub
    ''' <summary>0 when every call succeeded, else 1. Every argument is evaluated, in order.</summary>
    Private Function AllOk(ByVal ParamArray Done() As Boolean) As Integer
        Return If(Array.IndexOf(Done, False) < 0, RET_OK, RET_FAIL)
    End Function
    ''' <summary>The person with this card ID, if linked to this machine: 0, the Set_Person code, or 1 when not found.</summary>
    Private Function SendPersonByCard(ByVal xi As C_MachineEHome, ByVal UserID As String) As Integer
        UserID = Trim(UserID & "")
        Dim dt As DataTable = getPersonOfMachine(xi.MachID, UserID)
        If UserID = "" Or dt.Rows.Count = 0 Then
            Main.WriteText_To_Listbox(xi.DeviceID_ & "--> ไม่พบรหัสพนักงาน : " & UserID & " ของเครื่องนี้ในฐานข้อมูล " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Return RET_FAIL
        End If
        Return SendPersonRow(xi, dt.Rows(0))
    End Function
    ''' <summary>One ZFP_Person row (validity 2019-01-01 to 2030-01-01 when missing); the card only after Set_Person
    ''' returned 0, and a card error is logged without changing the result.</summary>
    Private Function SendPersonRow(ByVal xi As C_MachineEHome, ByVal row_1 As DataRow) As Integer
        Dim PersonCardID As String = row_1!PersonCardID & ""
        Dim beginTime As Date = If(IsDBNull(row_1!StartDate), New Date(2019, 1, 1), row_1!StartDate)
        Dim endTime As Date = If(IsDBNull(row_1!EndDate), New Date(2030, 1, 1), row_1!EndDate)
        Dim xRe As Integer = Ehome.GetPerson.Set_Person(xi, PersonCardID, row_1!FnameE & "", beginTime, endTime, "1", Val(row_1!privilege_ & ""), row_1!pass_Word & "")
        If xRe = RET_OK AndAlso xi.chkCard AndAlso (row_1!CardProx & "") <> "" Then
            Try
                Ehome.CardManagement_.SetCard(xi, PersonCardID, row_1!CardProx & "", Main)
            Catch ex As Exception
                Main.WriteError_To_Listbox(xi.DeviceID_ & "-->C_Threading|SetCard Error : " & PersonCardID & " : " & ex.Message & "|" & ex.StackTrace)
            End Try
        End If
        Return xRe
    End Function
    ''' <summary>ZFP_Person row(s) of one card ID linked to one machine. Not getDataBYUser: it reads pending commands
    ''' only, and the poller has already stamped the senduser row.</summary>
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
    ''' <summary>"2024-01-31 08:00:00" becomes "2024-01-31T08:00:00+07:00"; a date alone takes DefaultTime; a "T" value is kept.</summary>
    Private Function ToDeviceTime(ByVal s As String, ByVal DefaultTime As String) As String
        s = Trim(s & "")
        If s.Contains("T") Then Return s
        Dim p() As String = s.Split(" "c)
        Return p(0) & "T" & If(p.Length > 1 AndAlso p(1) <> "", p(1), DefaultTime) & "+07:00"
    End Function
    ''' <summary>Stamps CmdOverTime and CmdReturn; an empty Cmd_ID closes nothing (UpdateCommand would make it 0).</summary>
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
