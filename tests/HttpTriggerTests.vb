Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' The HTTP trigger of the web front-end: getrequest commands on a connected device, and the LINE-cache
''' and config routes, sent to the program's listener as the front-end sends them.
''' </summary>
<Collection("program")>
Public Class HttpTriggerTests
    Private ReadOnly F As ProgramFixture

    Public Sub New(f As ProgramFixture)
        Me.F = f
    End Sub

    ''' <summary>Sends one request line and returns the whole reply (the program closes the socket).</summary>
    Private Shared Function [Get](path As String) As String
        ' Writes a bare HTTP/1.1 request as ASCII. ReadToEnd returns only when the program closes
        ' the connection, so the reply holds the status line, headers and body.
        Using c As New TcpClient("127.0.0.1", ProgramFixture.HttpPort), s = c.GetStream()
            Dim b = Text.Encoding.ASCII.GetBytes("GET " & path & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            s.Write(b, 0, b.Length)
            Return New StreamReader(s).ReadToEnd()
        End Using
    End Function

    Private Shared Function LineCache(name As String) As FieldInfo
        ' Reads a private shared field of C_LineAPINotifyPlus. A wrong name gives Nothing, and the
        ' following SetValue or GetValue then throws.
        Return GetType(C_LineAPINotifyPlus).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

    <Fact>
    Public Sub GetrequestRunsTheCommandOnTheDevice()
        Dim machId = ProgramFixture.Query("select MachID from ZFM_Machine where IPAddress='DEV01'").Rows(0)(0)
        ProgramFixture.Exec("insert into ZFP_Person(PersonID,PersonCardID,FnameE,CardProx) values(9051,'H9051','Http','')")
        ProgramFixture.Exec("insert into ZFP_Person_Machine values('H9051',@p0)", machId)
        ' Inserts the command and reads its id in one batch.
        Dim cmdId = ProgramFixture.Query("insert into ZFP_CommanManchine(MachID,CmdName,CmdContent) values(@p0,'senduser','senduser=H9051'); select max(Cmd_ID) from ZFP_CommanManchine", machId).Rows(0)(0)

        ' The route is /getrequest/<device>/<command>/<Cmd_ID>/. The command is expected to run at
        ' once, close with CmdReturn 0 and put H9051 on the device.
        Dim reply = [Get]("/getrequest/DEV01/senduser/" & cmdId & "/")
        Assert.StartsWith("HTTP/1.1 200 OK", reply)
        Assert.EndsWith(vbCrLf & vbCrLf & "OK", reply)
        Assert.Equal(0, ProgramFixture.Query("select CmdReturn from ZFP_CommanManchine where Cmd_ID=@p0", cmdId).Rows(0)(0))
        Assert.Contains("H9051 'Http'", F.Device.Send("list"))

        ' An unknown device ID is only logged, and still answered.
        Assert.StartsWith("HTTP/1.1 200 OK", [Get]("/getrequest/DEV99/info/"))
    End Sub

    <Fact>
    Public Sub LineRoutesClearTheCachesAndReloadTheSettings()
        ' Department 9061 has a token and 9062 has none. H9061 and H9062 rely on 9061's token,
        ' while H9063 has its own token.
        ProgramFixture.Exec("insert into ZFM_Cmb1 values(9061,'group-token'); insert into ZFM_Cmb1 values(9062,'')")
        ProgramFixture.Exec("insert into ZFP_Person(PersonID,PersonCardID,FnameT,Cmb1ID,UID) values(9061,'H9061','A',9061,''),(9062,'H9062','B',9061,''),(9063,'H9063','C',9062,'own-token')")
        ProgramFixture.Exec("update ZFM_Machine set UID='machine-token', chkFinger=1 where IPAddress='DEV01'")
        ProgramFixture.Exec("update ZFM_ConfigServer set TempOver='38.0' where id=1")
        ' Empties both caches so the Load calls rebuild them from the rows above.
        LineCache("Mem_LineUID").SetValue(Nothing, Nothing)
        LineCache("Mem_LineMachineUID").SetValue(Nothing, Nothing)
        Dim line As New C_LineAPINotifyPlus()
        line.LoadMemLine()
        line.LoadMemLineMachine()
        ' Keys are the database name, "_" and the card or serial. The asserts below expect the
        ' routes to remove entries from these same objects, not replace them.
        Dim people As IDictionary = LineCache("Mem_LineUID").GetValue(Nothing), machines As IDictionary = LineCache("Mem_LineMachineUID").GetValue(Nothing)
        Assert.Equal(3, people.Keys.Cast(Of String).Count(Function(k) k.StartsWith("SellaVex_H90")))

        ' USER removes one card, and DEP removes that department's members (H9062) but not H9063.
        ' ALL empties the people cache, and MACHINE removes one serial.
        Assert.StartsWith("HTTP/1.1 200 OK", [Get]("/getrequest/SellaVex/Line/clr_Line/USER/H9061/"))
        Assert.False(people.Contains("SellaVex_H9061"))
        Assert.True(people.Contains("SellaVex_H9062"))
        [Get]("/getrequest/SellaVex/Line/clr_Line/DEP/9061/")
        Assert.False(people.Contains("SellaVex_H9062"))
        Assert.True(people.Contains("SellaVex_H9063"))
        [Get]("/getrequest/SellaVex/Line/clr_Line/ALL/")
        Assert.Equal(0, people.Count)
        Assert.True(machines.Contains("SellaVex_DS0000000001"))
        [Get]("/getrequest/SellaVex/Line/clr_Line/MACHINE/DS0000000001/")
        Assert.False(machines.Contains("SellaVex_DS0000000001"))

        ' ConfigDatabase is expected to reload TempOver from ZFM_ConfigServer, and loadmachine to
        ' reload DEV01's settings, including chkFinger.
        [Get]("/getrequest/SellaVex/Line/clr_Line/ConfigDatabase/")
        Assert.Equal("38.0", TempOver)
        [Get]("/getrequest/SellaVex/Line/clr_Line/loadmachine/DEV01/")
        Assert.True(C_MachineEHome.Mem2("DEV01").chkFinger)

        ' Puts back the machine and server settings and reloads them for the tests that follow.
        ProgramFixture.Exec("update ZFM_Machine set UID='', chkFinger=0 where IPAddress='DEV01'")
        ProgramFixture.Exec("update ZFM_ConfigServer set TempOver='37.5' where id=1")
        F.Main.getIPfromDB()
    End Sub
End Class
