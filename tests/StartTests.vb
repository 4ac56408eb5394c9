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
End Class
