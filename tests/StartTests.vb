''' <summary>
''' Checks that the program running in the shared fixture took its start-up settings from the
''' ZFM_ConfigServer row and created the photo folders. It also checks that ConnectDatabase refuses
''' a config file naming an unreachable server and accepts one naming the fixture's database.
''' ConnectDatabase runs through Main.Invoke, on the form's own UI thread.
''' </summary>
<Collection("program")>
Public Class StartTests
    Private ReadOnly F As ProgramFixture

    Public Sub New(f As ProgramFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub StartReadsTheDatabaseSettings()
        Assert.Equal("127.0.0.1", F.Main.IP_server)
        Assert.Equal(ProgramFixture.CmsPort.ToString, F.Main.Port_server)
        Assert.Equal(ProgramFixture.HttpPort, F.Main.HttpPort)
        Assert.Equal("37.5", TempOver)
        Assert.Equal(F.Work & "/photo", pathPhoto)
        Assert.True(Directory.Exists(F.Work & "/photo/pers/biophoto/Temperature/VisibleLightPic"))
        Assert.NotNull(F.Main.Ehome)
    End Sub

    <Fact>
    Public Sub ConfigFileIsReadBackAndAWrongServerIsRefused()
        ' Finally writes back a working config even if an assertion fails, so later tests sharing
        ' the fixture still reach the database. The space and "#" in the user and password check
        ' that both survive the encrypted round trip.
        Try
            ProgramFixture.WriteConfig("127.0.0.1,1", "sa", "secret")
            Assert.False(F.Main.Invoke(Function() F.Main.ConnectDatabase()))
            ' Settings read from a server that can't be reached keep their defaults.
            Assert.Equal("00000", New C_DataBase(F.Main).CheckDataBase("", "server=127.0.0.1,1;database=SellaVex;uid=sa;pwd=secret").formatpersonCode)
        Finally
            ProgramFixture.WriteConfig("127.0.0.1," & ProgramFixture.SqlPort, "user one", "pass#word")
            Assert.True(F.Main.Invoke(Function() F.Main.ConnectDatabase()))
        End Try
        Assert.Equal("user one", TUID)
        Assert.Equal("pass#word", TPW)
        Assert.StartsWith("#", File.ReadAllLines(Path.Combine(Application.StartupPath, "ConfigBosch.cfg"))(3))
    End Sub
End Class
