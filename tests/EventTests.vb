Imports System.Drawing
Imports System.Threading

''' <summary>
''' Live access events: a swipe on DEV01 reaches C_EventLog.ProcessEhomeAlarmACS through the alarm
''' and storage callbacks, and LINE messages go to the LINE Notify stand-in.
''' </summary>
<Collection("program")>
Public Class EventTests
    Private ReadOnly F As ProgramFixture

    Public Sub New(f As ProgramFixture)
        Me.F = f
    End Sub

    ''' <summary>
    ''' Enrols the person on the device with a small JPEG face, so a swipe carries a picture.
    ''' </summary>
    Private Sub Enrol(emp As String)
        Dim pic As String = Path.Combine(F.Work, "face" & emp & ".jpg")
        ' Draws a 64×48 single-colour bitmap and saves it as a JPEG file per employee. Its card
        ' argument below is "-".
        Using bmp As New Bitmap(64, 48), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.SteelBlue)
            bmp.Save(pic, Imaging.ImageFormat.Jpeg)
        End Using
        Assert.Contains("enrolled " & emp, F.Device.Send("enrol " & emp & " P" & emp & " - " & pic))
    End Sub

    Private Function Rows(table As String, emp As String) As DataTable
        ' The table name is spliced into the SQL text while the employee is a parameter, so
        ' callers pass only table names.
        Return ProgramFixture.Query("select * from " & table & " where PersonCardID=@p0", emp)
    End Function

    <Fact>
    Public Sub SwipeStoresTheEventAndItsPicture()
        Enrol("2001")
        ' Only a validated DEV01 is expected to have its events stored, as the next test shows.
        ' The flag is reset in Finally because DEV01 is shared.
        C_MachineEHome.Mem2("DEV01").IsValidate = True
        Try
            F.Device.Send("swipe 2001 t=36.5 mask=yes")
            ' The other tables are read only after this row appears.
            ProgramFixture.WaitFor(Function() Rows("ZFM_Temperature", "2001").Rows.Count > 0, "temperature row")
        Finally
            C_MachineEHome.Mem2("DEV01").IsValidate = False
        End Try
        Assert.Equal("FACE_VERIFY_PASS", Rows("ZFP_TimeInOut", "2001").Rows(0)("WorkCode"))
        Assert.Equal("FACE_VERIFY_PASS", Rows("ZFP_Evenlog", "2001").Rows(0)("LogName"))
        Dim t As DataRow = Rows("ZFM_Temperature", "2001").Rows(0)
        Assert.Equal("36.5", t("Temperature"))
        ' mask=yes is expected to be stored as "With Mask".
        Assert.Equal("With Mask", t("Mask"))
        Dim name As String = Rows("ZFP_ShowPhoto", "2001").Rows(0)("PathFile")
        ' The expected name is a group of 8 digits, a group of 6 digits, the employee and the
        ' device serial, joined by underscores. The same name must appear in TemperaturePic.
        Assert.Matches("^\d{8}_\d{6}_2001_DS0000000001\.jpg$", name)
        Assert.Equal(name, t("TemperaturePic"))
        Assert.True(File.Exists(Path.Combine(F.Work, "photo/pers/biophoto/Temperature/VisibleLightPic", name)))
    End Sub

    <Fact>
    Public Sub UnregisteredDeviceHasItsSwipeRefused()
        Enrol("2003")
        Assert.False(C_MachineEHome.Mem2("DEV01").IsValidate)
        Assert.Contains("alarm: event", F.Device.Send("swipe 2003"))
        ' Gives the program time to store anything before the test asserts that nothing was
        ' stored.
        Thread.Sleep(2000)
        Assert.Equal(0, Rows("ZFP_Evenlog", "2003").Rows.Count)
        Assert.Equal(0, Rows("ZFP_TimeInOut", "2003").Rows.Count)
    End Sub

    <Fact>
    Public Sub SwipeSendsPersonDepartmentAndMachineMessagesWithPictures()
        Dim port As Integer = 18095
        ' Starts the LINE Notify process on its own port, and WaitPort blocks until it listens.
        Dim line As New StandInProcess("stubs/line/bin/LineNotify.exe", port.ToString)
        ProgramFixture.WaitPort(port)
        Enrol("2002")
        ' Tokens added after the start: the LINE caches must load them when the event comes.
        ProgramFixture.Exec("insert into ZFM_Cmb1(Cmb1ID,UID) values(72,'TOKEN_DEP')")
        ' Person 2002 belongs to department 72 and has a personal token. Together with the machine
        ' token below, this gives three recipients.
        ProgramFixture.Exec("insert into ZFP_Person(PersonID,PersonCardID,FnameT,LnameT,FnameE,LnameE,Cmb1ID,UID) values(2002,'2002','Somchai','Jaidee','Somchai','Jaidee',72,'TOKEN_PERSON')")
        ProgramFixture.Exec("update ZFM_Machine set UID='TOKEN_MACH' where SN='DS0000000001'")
        ProgramFixture.Exec("update ZFM_ConfigServer set chkLinePerson=1, chkLineCmb=1, chkLineMach=1, Ck_LineNotifyImage=1 where id=1")
        ' After each ZFM_ConfigServer change, getIPfromDB is called so the program picks up the
        ' flags and the URL.
        LineNotifyURL = "http://127.0.0.1:" & port & "/api/notify"
        F.Main.getIPfromDB()
        C_MachineEHome.Mem2("DEV01").IsValidate = True
        Try
            F.Device.Send("swipe 2002 t=38.2 mask=no")
            ' Waits for three image uploads in the process output, one per token.
            ProgramFixture.WaitFor(Function() System.Text.RegularExpressions.Regex.Matches(line.Printed, "imageFile: .*\.jpg").Count >= 3, "three LINE pictures")
        Finally
            C_MachineEHome.Mem2("DEV01").IsValidate = False
            ' Turns the LINE flags off and reloads them before stopping the process. The ZFM_Cmb1
            ' and person rows stay.
            ProgramFixture.Exec("update ZFM_ConfigServer set chkLinePerson=0, chkLineCmb=0, chkLineMach=0, Ck_LineNotifyImage=0 where id=1")
            F.Main.getIPfromDB()
            line.Dispose()
        End Try
        Dim got As String = line.Printed
        For Each token As String In {"TOKEN_PERSON", "TOKEN_DEP"}
            ' Both the personal and the department message must carry card, name, date and device
            ' name. The machine message below is checked only for card and name.
            Assert.Matches("token: " & token & "\s+message: รหัสบัตรรูด : 2002\s+ชื่อ : Somchai Jaidee\s+วันที่ : \d\d/[^/]+/25\d\d \d\d:\d\d\s+ชื่อเครื่อง : DEV01", got)
        Next
        Assert.Matches("token: TOKEN_MACH\s+message: รหัสบัตรรูด : 2002\s+ชื่อ : Somchai Jaidee", got)
    End Sub

    <Fact>
    Public Sub SwipeAlertsTheMachineWhoseSerialIsStoredInOtherCase()
        Dim port As Integer = 18096
        Dim line As New StandInProcess("stubs/line/bin/LineNotify.exe", port.ToString)
        ProgramFixture.WaitPort(port)
        Enrol("2004")
        ' The serial is stored in lower case while the device reports it in upper case. The
        ' machine message is still expected.
        ProgramFixture.Exec("update ZFM_Machine set SN='ds0000000001', UID='TOKEN_LOWER' where SN='DS0000000001'")
        ProgramFixture.Exec("update ZFM_ConfigServer set chkLineMach=1 where id=1")
        LineNotifyURL = "http://127.0.0.1:" & port & "/api/notify"
        F.Main.getIPfromDB()
        ' Drops any cached machine entry for the serial, so the lookup is made against the changed
        ' row. Finally repeats it after the serial is restored.
        ModulClass.Service_LineNotifyPlus.MEM_deleteMachine(TDBName, "DS0000000001")
        C_MachineEHome.Mem2("DEV01").IsValidate = True
        Try
            F.Device.Send("swipe 2004 mask=no")
            ProgramFixture.WaitFor(Function() line.Printed.Contains("token: TOKEN_LOWER"), "machine message")
        Finally
            C_MachineEHome.Mem2("DEV01").IsValidate = False
            ProgramFixture.Exec("update ZFM_Machine set SN='DS0000000001', UID=NULL where SN='DS0000000001'")
            ProgramFixture.Exec("update ZFM_ConfigServer set chkLineMach=0 where id=1")
            F.Main.getIPfromDB()
            ModulClass.Service_LineNotifyPlus.MEM_deleteMachine(TDBName, "DS0000000001")
            line.Dispose()
        End Try
    End Sub
End Class
