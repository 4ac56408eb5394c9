''' <summary>
''' Checks how devices register. A second device, DEV02, is started and stopped twice, and each time
''' the test waits for it to appear in and leave C_MachineEHome.Mem2. One ZFM_Machine row is then
''' expected for its serial. A serial with a leading space is expected to be stored and found
''' without it.
''' </summary>
<Collection("program")>
Public Class DeviceTests
    Private ReadOnly F As ProgramFixture

    Public Sub New(f As ProgramFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub DeviceRegistersIsFoundBySerialAgainAndLeaves()
        For i As Integer = 1 To 2
            Using dev As StandInProcess = StandInProcess.Device("DEV02", "DS0000000002", 18192)
                ProgramFixture.WaitFor(Function() C_MachineEHome.Mem2.ContainsKey("DEV02"), "DEV02 registers")
            End Using
            ProgramFixture.WaitFor(Function() Not C_MachineEHome.Mem2.ContainsKey("DEV02"), "DEV02 leaves")
        Next
        Dim rows As DataTable = ProgramFixture.Query("select IPAddress,SN_Code from ZFM_Machine where SN=@p0", "DS0000000002")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("DEV02", rows.Rows(0)("IPAddress"))
        Assert.False(C_MachineEHome.Mem2("DEV01").IsValidate)
    End Sub

    <Fact>
    Public Sub APaddedSerialIsStoredAsItIsLookedUp()
        Dim m As New C_MachineEHome(F.Main)
        ' Runs on a task bounded at 20 s, so a registration that never returns fails the test
        ' instead of hanging it.
        Assert.True(Threading.Tasks.Task.Run(Sub() m.getDataDeviceID("DEV03", " DS0000000003")).Wait(20000), "registration returns")
        Assert.Equal(1, ProgramFixture.Query("select MachID from ZFM_Machine where SN='DS0000000003'").Rows.Count)
    End Sub
End Class
