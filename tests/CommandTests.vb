Imports System.Text.RegularExpressions

''' <summary>
''' The command queue: a ZFP_CommanManchine row, written as the web front-end writes it, is run on DEV01
''' by the Ehome_loadcommand poller (C_LoadComman.SendToMachine, C_Threading) and closed.
''' </summary>
<Collection("program")>
Public Class CommandTests
    Private ReadOnly F As ProgramFixture
    Private ReadOnly Today As String = Now.ToString("yyyy-MM-dd")

    Public Sub New(f As ProgramFixture)
        Me.F = f
    End Sub

    Private Shared ReadOnly Property Dev As C_MachineEHome
        Get
            Return C_MachineEHome.Mem2("DEV01")
        End Get
    End Property

    ''' <summary>Queues a command for DEV01 (sent: a CmdTransTime already stamped) and returns its Cmd_ID.</summary>
    Private Shared Function Queue(name As String, content As String, Optional sent As Object = Nothing) As Integer
        ' A NULL CmdTransTime leaves the row unsent, and passing a time makes it look already
        ' sent. Val turns the MachID text into the number stored in the row.
        ProgramFixture.Exec("insert into ZFP_CommanManchine(MachID,CmdName,CmdContent,CmdTransTime) values(@p0,@p1,@p2,@p3)", Val(Dev.MachID), name, content, If(sent, DBNull.Value))
        ' The new id is read back as the largest Cmd_ID. This matches the inserted row only while
        ' nothing else inserts into the table between the two statements.
        Return CInt(ProgramFixture.Query("select max(Cmd_ID) from ZFP_CommanManchine").Rows(0)(0))
    End Function

    ''' <summary>
    ''' Re-queries on every call, so the WaitFor condition in Closed sees the poller's latest
    ''' writes.
    ''' </summary>
    Private Shared Function Cmd(id As Integer) As DataRow
        Return ProgramFixture.Query("select * from ZFP_CommanManchine where Cmd_ID=@p0", id).Rows(0)
    End Function

    ''' <summary>Waits until the row has CmdReturn (want, or any) and returns it.</summary>
    Private Shared Function Closed(id As Integer, Optional want As String = Nothing) As Integer
        ' A non-NULL CmdOverTime marks the row closed. With want given, CmdReturn must also match
        ' as text, so a row closed with 1 while "0" is wanted keeps the wait going until WaitFor
        ' gives up. Concatenating "" turns a NULL CmdReturn into "" instead of throwing.
        ProgramFixture.WaitFor(Function() Not IsDBNull(Cmd(id)("CmdOverTime")) AndAlso (want Is Nothing OrElse Cmd(id)("CmdReturn") & "" = want), "command " & id & " closed")
        ' The late-bound conversion to Integer means a closed row whose CmdReturn is NULL throws
        ' here rather than returning.
        Return Cmd(id)("CmdReturn")
    End Function

    Private Shared Function Run(name As String, content As String) As Integer
        ' Waits for any return value, so callers assert it themselves: 0 on success, 1 on failure
        ' (as in HolidayWithNoRowFailsAndSendsNothing).
        Return Closed(Queue(name, content))
    End Function

    ''' <summary>
    ''' The device is told "enrol &lt;emp&gt; N&lt;emp&gt; &lt;card&gt; &lt;picture&gt;". Each
    ''' enrolled user is therefore listed as "&lt;emp&gt; 'N&lt;emp&gt;'", and "-" is passed where
    ''' the test wants no card or no picture.
    ''' </summary>
    Private Function Enrol(emp As String, card As String, Optional face As Boolean = True) As String
        Dim pic As String = Path.Combine(F.Work, "cmdface.jpg")
        ' Writes a small fixed byte sequence to cmdface.jpg. Each call overwrites the same file.
        File.WriteAllBytes(pic, {&HFF, &HD8, &HFF, &HE0, 1, 2, 3, &HFF, &HD9})
        Return F.Device.Send("enrol " & emp & " N" & emp & " " & card & " " & If(face, pic, "-"))
    End Function

    ''' <summary>A ZFP_Person row linked to DEV01. PersonID stays above the fixed ids other tests insert.</summary>
    Private Shared Sub AddPerson(emp As String, name As String, card As String)
        ' The new id is the next free PersonID, but never below 1000000. For example, with a
        ' largest id of 2002 it gives 1000000, and the following call gives 1000001.
        Dim id As Integer = Math.Max(1000000, CInt(ProgramFixture.Query("select isnull(max(PersonID),0)+1 from ZFP_Person").Rows(0)(0)))
        ProgramFixture.Exec("insert into ZFP_Person(PersonID,PersonCardID,FnameE,CardProx,privilege_) values(@p0,@p1,@p2,@p3,0)", id, emp, name, card)
        ProgramFixture.Exec("insert into ZFP_Person_Machine(PersonCardID,MachID) values(@p0,@p1)", emp, Val(Dev.MachID))
    End Sub

    Private Shared Function Person(emp As String) As DataTable
        ' The left join keeps a person with no machine link as one row with MachID NULL. A person
        ' linked to two machines gives two rows, and no person gives an empty table.
        Return ProgramFixture.Query("select p.*,m.MachID from ZFP_Person p left join ZFP_Person_Machine m on m.PersonCardID=p.PersonCardID where p.PersonCardID=@p0", emp)
    End Function

    Private Shared Function Count(list As String, what As String) As Integer
        ' Reads the count from "<what> (<n>)" in the device listing, so "users (3)" gives 3. If
        ' the label is missing, the group is empty and CInt throws.
        Return CInt(Regex.Match(list, what & " \((\d+)\)").Groups(1).Value)
    End Function

    <Fact>
    Public Sub SenduserPutsThePersonAndCardOnTheDevice()
        AddPerson("7101", "Anna", "917101")
        ' chkCard is set only for this command and reset in Finally, because the DEV01 object is
        ' shared by every test in the collection.
        Dev.chkCard = True
        Try
            Assert.Equal(0, Run("senduser", "senduser=7101"))
        Finally
            Dev.chkCard = False
        End Try
        Dim list As String = F.Device.Send("list")
        Assert.Contains("7101 'Anna'", list)
        ' The listing maps card to employee as "<card> -> <emp>".
        Assert.Contains("917101 -> 7101", list)
    End Sub

    ''' <summary>allsenduser as the web request reads it (getDataUserAll), on a machine id no device serves,
    ''' so no poller takes the row: once the command is taken, a second call returns no one.</summary>
    <Fact>
    Public Sub AllsenduserReturnsThePersonsOnlyWhileItsCommandIsPending()
        AddPerson("7151", "All", "")
        ' AddPerson already linked 7151 to DEV01; this second link puts it on machine 9999, which
        ' only the direct read below serves.
        ProgramFixture.Exec("insert into ZFP_Person_Machine(PersonCardID,MachID) values('7151',9999)")
        ProgramFixture.Exec("insert into ZFP_CommanManchine(MachID,CmdName,CmdContent) values(9999,'allsenduser','allsenduser')")
        Assert.Equal(1, F.Main.Ehome.GetPerson.getDataUserAll(9999).Rows.Count)
        Dim again As DataTable = F.Main.Ehome.GetPerson.getDataUserAll(9999)
        ' Either Nothing or an empty table counts as "no one".
        Assert.True(again Is Nothing OrElse again.Rows.Count = 0)
    End Sub

    <Fact>
    Public Sub DeluserRemovesThePerson()
        Enrol("7201", "-")
        Assert.Equal(0, Run("deluser", "deluser=7201"))
        Assert.DoesNotContain("7201 'N7201'", F.Device.Send("list"))
    End Sub

    <Fact>
    Public Sub AlldeluserRemovesEveryone()
        ' Enrolled with a card so that both the user and card counts are non-zero before the
        ' command.
        Enrol("7301", "917301")
        Assert.Equal(0, Run("alldeluser", "alldeluser"))
        Dim list As String = F.Device.Send("list")
        Assert.Equal(0, Count(list, "users"))
        Assert.Equal(0, Count(list, "cards"))
    End Sub

    <Fact>
    Public Sub GetallfaceSavesTheFacesAndTheirPaths()
        Enrol("7401", "-")
        ' The person row is added after the device enrolment and must exist for BioPhotoPath to be
        ' stored. The picture goes under Work/photo, and the stored path is relative to that
        ' folder.
        AddPerson("7401", "Face", "")
        Assert.Equal(0, Run("getallface", "getallface"))
        Assert.True(File.Exists(Path.Combine(F.Work, "photo/pers/biophoto/7401.jpg")))
        Assert.Equal("/pers/biophoto/7401.jpg", Person("7401").Rows(0)("BioPhotoPath"))
    End Sub

    <Fact>
    Public Sub GetuserallSavesEveryDeviceUserWithFaceAndCard()
        AddPerson("7501", "Known", "")
        Enrol("7501", "917501")
        ' 7502 exists only on the device, with a card and no face. The command is expected to
        ' create its person row and its link to DEV01.
        Enrol("7502", "917502", False)
        Dev.chkCard = True
        Try
            Assert.Equal(0, Run("getuserall", "getuserall"))
        Finally
            Dev.chkCard = False
        End Try
        Dim known As DataRow = Person("7501").Rows(0), added As DataRow = Person("7502").Rows(0)
        Assert.Equal("917501", known("CardProx"))
        Assert.Equal("/pers/biophoto/7501.jpg", known("BioPhotoPath"))
        Assert.Equal("917502", added("CardProx"))
        Assert.Equal(CInt(Dev.MachID), added("MachID"))
    End Sub

    <Fact>
    Public Sub GetuserSavesThatUserOnly()
        Enrol("7601", "917601")
        Enrol("7602", "-")
        Dev.chkCard = True
        Try
            Assert.Equal(0, Run("getuser", "getuser=7601"))
        Finally
            Dev.chkCard = False
        End Try
        Dim p As DataRow = Person("7601").Rows(0)
        Assert.Equal("917601", p("CardProx"))
        Assert.Equal("/pers/biophoto/7601.jpg", p("BioPhotoPath"))
        Assert.Equal(CInt(Dev.MachID), p("MachID"))
        ' 7602 was on the device but not named in the command, so it gets no row.
        Assert.Equal(0, Person("7602").Rows.Count)
    End Sub

    ''' <summary>Swipes emp and removes what a live event may have stored, so only relog can bring the rows.</summary>
    Private Sub Swipe(emp As String, Optional extra As String = "")
        Assert.Contains("pass for " & emp, F.Device.Send("swipe " & emp & extra))
        ' Both deletes run in one batch and share @p0.
        ProgramFixture.Exec("delete from ZFP_TimeInOut where PersonCardID=@p0; delete from ZFP_Evenlog where PersonCardID=@p0", emp)
    End Sub

    Private Shared Sub AssertLogged(emp As String)
        ' Rows(0) throws when no row was stored, which also fails the test.
        Assert.Equal("FACE_VERIFY_PASS", ProgramFixture.Query("select WorkCode from ZFP_TimeInOut where PersonCardID=@p0", emp).Rows(0)(0))
        Assert.Equal("FACE_VERIFY_PASS", ProgramFixture.Query("select LogName from ZFP_Evenlog where PersonCardID=@p0", emp).Rows(0)(0))
    End Sub

    Private Shared Function Punch(emp As String) As String
        Dim r As DataRow = ProgramFixture.Query("select InOutMode,Temperature from ZFP_TimeInOut where PersonCardID=@p0", emp).Rows(0)
        ' A NULL temperature concatenates as nothing, which gives "6|" for a punch without one.
        Return r("InOutMode") & "|" & r("Temperature")
    End Function

    ''' <summary>The punch keeps its label's mode and a four-character temperature.</summary>
    <Fact>
    Public Sub RelogThroughTheServerStoresTheEvents()
        Enrol("7701", "-")
        ' The "check out" label is expected to give InOutMode 1, with the temperature kept as
        ' "36.5".
        Swipe("7701", " t=36.5 check out")
        Assert.Equal(0, Run("relog", "relog=" & Today & "," & Today))
        AssertLogged("7701")
        Assert.Equal("1|36.5", Punch("7701"))
    End Sub

    ''' <summary>Each event picture is fetched too: the HTTP responses must be closed or the third request waits.
    ''' Each punch has its own label's mode and its own temperature, not those of the event before it.</summary>
    <Fact>
    Public Sub RelogOverHttpStoresTheEventsAndEveryPicture()
        Enrol("7801", "-")
        Enrol("7802", "-")
        Enrol("7803", "917803", False)
        Swipe("7801", " t=36.5 check out")
        Swipe("7802")
        Swipe("7803")
        Dim d As C_MachineEHome = Dev
        ' Switches DEV01 to fetching the log over HTTP from the device's own address and port.
        ' Finally puts back TypeRelog 1 and blank connection fields, since DEV01 is shared.
        d.TypeRelog = 2 : d.ip = "127.0.0.1:18191" : d.username = "admin" : d.pass = "12345"
        Try
            Assert.Equal(0, Run("relog", "relog=" & Today & "," & Today))
        Finally
            d.TypeRelog = 1 : d.ip = "" : d.username = "" : d.pass = ""
        End Try
        For Each emp In {"7801", "7802"}
            AssertLogged(emp)
            ' PathFile holds only the file name, which is joined to the VisibleLightPic folder
            ' under Work/photo.
            Dim pic As String = ProgramFixture.Query("select PathFile from ZFP_ShowPhoto where PersonCardID=@p0", emp).Rows(0)(0)
            Assert.True(File.Exists(Path.Combine(F.Work, "photo/pers/biophoto/Temperature/VisibleLightPic", pic)))
        Next
        Assert.Equal("1|36.5", Punch("7801"))
        ' 7803 was swiped with no label or temperature after 7801's labelled punch. Mode 6 and an
        ' empty temperature show nothing carried over.
        Assert.Equal("6|", Punch("7803"))
    End Sub

    <Fact>
    Public Sub RelogThatFailsIsQueuedAgainThroughTmpRelog()
        Dim d As C_MachineEHome = Dev, user As Integer = d.m_iUserID, id As Integer
        ' With the user id changed, relog is expected to fail and leave a ZFP_TmpRelog row keyed
        ' by this Cmd_ID. The id is restored in Finally so the retry can succeed and close the row
        ' with 0.
        d.m_iUserID = 999
        Try
            id = Queue("relog", "relog=" & Today & "," & Today)
            ProgramFixture.WaitFor(Function() ProgramFixture.Query("select * from ZFP_TmpRelog where Cmd_ID=@p0", id).Rows.Count > 0, "retry counter")
        Finally
            d.m_iUserID = user
        End Try
        Closed(id, "0")
    End Sub

    <Fact>
    Public Sub RelogSentButNeverAnsweredIsSentAgain()
        ' The command is stamped as sent an hour ago and still has no CmdOverTime. It is expected
        ' to be sent again and closed with 0.
        Closed(Queue("relog", "relog=" & Today & "," & Today, Now.AddHours(-1)), "0")
    End Sub

    <Fact>
    Public Sub InfoStoresTheDeviceCounts()
        Enrol("7901", "-")
        ' Clears the columns first, so the asserts below can only pass if info wrote them.
        ProgramFixture.Exec("update ZFM_Machine set UserCount=null,FWVersion=null,TransactionCount=null,IPAddress2=null,FaceCount=null where MachID=@p0", Val(Dev.MachID))
        Assert.Equal(0, Run("info", "info"))
        Dim list As String = F.Device.Send("list")
        Dim m As DataRow = ProgramFixture.Query("select * from ZFM_Machine where MachID=@p0", Val(Dev.MachID)).Rows(0)
        Assert.Equal(Count(list, "users"), m("UserCount"))
        Assert.Equal(Count(list, "faces"), m("FaceCount"))
        Assert.Equal(Count(list, "events"), m("TransactionCount"))
        Assert.Equal("127.0.0.1:18191", m("IPAddress2"))
        ' A NULL FWVersion becomes "" and fails this check.
        Assert.NotEqual("", m("FWVersion") & "")
    End Sub

    <Fact>
    Public Sub ClrDataAllEmptiesTheDevice()
        Enrol("7911", "917911")
        F.Device.Send("swipe 7911")
        Assert.Equal(0, Run("clrDataAll", "clrDataAll"))
        Dim list As String = F.Device.Send("list")
        For Each what In {"users", "cards", "faces", "events"}
            Assert.Equal(0, Count(list, what))
        Next
        ' After clearing, the device still holds exactly one face library, blackFD.
        Assert.Contains("face libraries: 1 blackFD", list)
    End Sub

    <Fact>
    Public Sub TimezoneSendsTheWeekPlanAndItsTemplate()
        ProgramFixture.Exec("insert into ZFM_TimeZone(TimeZoneID,monday_start1,monday_end1) values(5,'08:00','17:30')")
        Assert.Equal(0, Run("timezone", "timezone=5"))
        Dim list As String = F.Device.Send("list")
        ' The expected JSON adds seconds to the stored times (08:00 becomes 08:00:00) and numbers
        ' the Monday segment 1. The template below points at week plan 5.
        Assert.Contains("UserRightWeekPlanCfg/5: {""enable"":true,""WeekPlanCfg"":[{""week"":""Monday"",""id"":1,""enable"":true,""TimeSegment"":{""beginTime"":""08:00:00"",""endTime"":""17:30:00""}}", list)
        Assert.Contains("UserRightPlanTemplate/5: {""enable"":true,""templateName"":"""",""weekPlanNo"":5", list)
    End Sub

    <Fact>
    Public Sub HolidaySendsTheHolidayPlan()
        ProgramFixture.Exec("insert into ZFM_Holiday(HolidayID,HolidayType,StartDate,EndDate,time_start1,time_end1) values(6,2,'2027-01-01','2027-01-02','09:00','12:00')")
        Assert.Equal(0, Run("holiday", "holiday=6"))
        Assert.Contains("UserRightHolidayPlanCfg/6: {""enable"":true,""beginDate"":""2027-01-01"",""endDate"":""2027-01-02"",""HolidayPlanCfg"":[{""id"":1,""enable"":true,""TimeSegment"":{""beginTime"":""09:00:00"",""endTime"":""12:00:00""}}", F.Device.Send("list"))
    End Sub

    <Fact>
    Public Sub HolidayWithNoRowFailsAndSendsNothing()
        ' There is no ZFM_Holiday row 66, so the command is expected to close with 1 and nothing
        ' reaches the device.
        Assert.Equal(1, Run("holiday", "holiday=66"))
        Assert.DoesNotContain("UserRightHolidayPlanCfg/66", F.Device.Send("list"))
    End Sub

    <Fact>
    Public Sub HolidaygroupSendsTheHolidaysOfItsType()
        ProgramFixture.Exec("insert into ZFM_Holiday(HolidayID,HolidayType) values(8,3),(9,3)")
        Assert.Equal(0, Run("holidaygroup", "holidaygroup=3"))
        ' Both holidays of type 3 are sent together as holidayPlanNo "8,9" under group 3, named
        ' GroupName3.
        Assert.Contains("UserRightHolidayGroupCfg/3: {""enable"":true,""groupName"":""GroupName3"",""holidayPlanNo"":""8,9""}", F.Device.Send("list"))
    End Sub

    <Fact>
    Public Sub RebootRestartsTheDeviceWhichRegistersAgain()
        Dim before As C_MachineEHome = Dev
        Assert.Equal(0, Run("reboot", "reboot"))
        Dim back As C_MachineEHome = Nothing
        ' The wait succeeds only once Mem2 holds a different object for DEV01 (a reference
        ' comparison) whose m_iUserID is non-negative.
        ProgramFixture.WaitFor(Function() C_MachineEHome.Mem2.TryGetValue("DEV01", back) AndAlso back IsNot before AndAlso back.m_iUserID >= 0, "DEV01 back")
    End Sub

    <Fact>
    Public Sub ClrAttendanceDropsTheEventsUpToNow()
        Enrol("7921", "-")
        F.Device.Send("swipe 7921")
        Threading.Thread.Sleep(1000) ' the device clears whole seconds before the time
        Assert.Equal(0, Run("clrAttendance", "clrAttendance"))
        Assert.Equal(0, Count(F.Device.Send("list"), "events"))
    End Sub

    <Fact>
    Public Sub ClrLogDropsTheEventsBeforeTheDate()
        Enrol("7931", "-")
        F.Device.Send("swipe 7931")
        ' Tomorrow's date puts today's swipe before the cut-off.
        Assert.Equal(0, Run("clrLog", "clrLog=" & Now.AddDays(1).ToString("yyyy-MM-dd")))
        Assert.Equal(0, Count(F.Device.Send("list"), "events"))
    End Sub

    <Fact>
    Public Sub DelallfaceClearsAndRecreatesTheFaceLibrary()
        Enrol("7941", "-")
        Assert.Equal(0, Run("delallface", "delallface"))
        Dim list As String = F.Device.Send("list")
        Assert.Equal(0, Count(list, "faces"))
        Assert.Contains("face libraries: 1 blackFD", list)
    End Sub

    ''' <summary>A pass that cannot reach the database must not stop the poller.</summary>
    <Fact>
    Public Sub PollerGoesOnAfterTheDatabaseWasUnreachable()
        Dim good As String = sqlcon
        ' Points the shared connection string at a port where connections fail, so each poller
        ' pass in the next seconds cannot reach the database.
        sqlcon = "server=127.0.0.1,1;database=SellaVex;uid=sa;pwd=secret"
        Try
            Threading.Thread.Sleep(7000) ' longer than the poller's 5 s interval
        Finally
            sqlcon = good
        End Try
        Assert.Equal(0, Run("info", "info"))
    End Sub

    <Fact>
    Public Sub MalformedCommandIsLoggedAndThePollerGoesOn()
        ' The content has no "=" after the command name. The row is expected to stay open while
        ' the later info command still runs, and the error to be listed in lstError.
        Dim bad As Integer = Queue("senduser", "senduser7101")
        Run("info", "info")
        Assert.IsType(Of DBNull)(Cmd(bad)("CmdOverTime"))
        ' The ListBox belongs to the form, so it is read through Invoke on the form's thread. Find
        ' searches child controls and takes the first match.
        Dim errors As List(Of String) = F.Main.Invoke(Function() CType(F.Main.Controls.Find("lstError", True)(0), ListBox).Items.Cast(Of String).ToList)
        Assert.Contains(errors, Function(s) s.Contains("Index was outside the bounds of the array"))
    End Sub
End Class
