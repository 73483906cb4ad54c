Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' The dashboard summary and the forgetting of trusted devices, through StudioAdminConnection
''' against the stand-in server.
''' </summary>
<Collection("LocalAppData")>
Public Class DashboardAndTwoFactorDeviceTests
    Inherits StandInServerTestBase

    ''' <summary>
    ''' The seed holds three approved devices (LAB-PC-01 and localhost online, FIN-PC-02 offline)
    ''' and two monitors, one up and one down; a lock on the two PCs adds one completed and one
    ''' failed task.
    ''' </summary>
    <Fact>
    Public Async Function DashboardCountsTheServerState() As Task
        Await SignInAsync()
        Await _connection.LockDevicesAsync({LabPc, FinancePc}, _none)

        Dim summary = Await _connection.GetDashboardSummaryAsync(_none)

        Assert.Equal((3, 2, 1), (summary.DeviceSummary.Total, summary.DeviceSummary.Online, summary.DeviceSummary.Offline + summary.DeviceSummary.Stale))
        Assert.Equal((2, 1, 1), (summary.MonitorSummary.Total, summary.MonitorSummary.Up, summary.MonitorSummary.Down))
        Assert.Equal((1, 1, CType(50.0, Double?)), (summary.TaskSummary.Successful24h, summary.TaskSummary.Failed24h, summary.TaskSummary.SuccessRate24h))
    End Function

    <Fact>
    Public Async Function ForgottenTrustedDevicesLeaveTheAccountsList() As Task
        Dim first = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Dim trusted = Await _connection.VerifyTwoFactorTotpAsync(first.ChallengeId.Value, F.CurrentCode(F.TotpSecret), _none,
                                                                 trustThisDevice:=True, trustedDeviceName:="TEST-PC", trustedDeviceClientLabel:="Alverix Studio")
        Assert.True(trusted.IsAuthenticated, trusted.Message)
        Assert.True((Await _connection.GetCurrentTwoFactorStatusAsync(_none)).CanRevokeTrustedDevices)

        Dim status = Await _connection.RevokeCurrentTwoFactorTrustedDevicesAsync(_none)
        Assert.Empty(status.TrustedDevices)
        Assert.False(status.CanRevokeTrustedDevices)
    End Function

End Class
