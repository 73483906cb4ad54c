Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' The dashboard summary and the forgetting of trusted devices, through StudioAdminConnection
''' against the stand-in server.
''' </summary>
<Collection("LocalAppData")>
Public Class DashboardAndTwoFactorDeviceTests
    Inherits StandInServerTestBase

    ''' <summary>
    ''' The seed holds three approved devices (LAB-PC-01 and localhost online, FIN-PC-02 offline),
    ''' two monitors (one up, one down with a critical and an acknowledged warning alert) and the
    ''' watched user alice on LAB-PC-01; a lock on the two PCs adds one completed and one failed task.
    ''' </summary>
    <Fact>
    Public Async Function DashboardCountsTheServerState() As Task
        Await SignInAsync()
        Await _connection.LockDevicesAsync({LabPc, FinancePc}, _none)

        Dim summary = Await _connection.GetDashboardSummaryAsync(_none)

        Assert.Equal((3, 2, 1), (summary.DeviceSummary.Total, summary.DeviceSummary.Online, summary.DeviceSummary.Offline + summary.DeviceSummary.Stale))
        Assert.Equal((2, 1, 1), (summary.MonitorSummary.Total, summary.MonitorSummary.Up, summary.MonitorSummary.Down))
        Assert.Equal((2, 1, 1), (summary.AlertSummary.Active, summary.AlertSummary.Unacknowledged, summary.AlertSummary.DownOrCritical))
        Assert.Equal((1, 1, CType(50.0, Double?)), (summary.TaskSummary.Successful24h, summary.TaskSummary.Failed24h, summary.TaskSummary.SuccessRate24h))
        Assert.Equal((1, CType(66.67, Double?)), (summary.InventorySummary.DevicesMissingHardwareInventory, summary.InventorySummary.HardwareCoveragePercent))
        Assert.Equal((1, 1), (summary.WatchedObjectsSummary.WatchedUsersTotal, summary.WatchedObjectsSummary.WatchedUsersOnline))
        Assert.Equal((3, 2), (summary.ClientIdentitySummary.ApprovedDevices, summary.ClientIdentitySummary.BoundDevices))
        Dim windows11 = summary.EstateInsights.OperatingSystems.First()
        Assert.Equal(("Windows 11 Pro", 2, "OperatingSystem"), (windows11.Label, windows11.Count, windows11.Category))
    End Function

    <Fact>
    Public Async Function ForgottenTrustedDeviceAsksForACodeAgain() As Task
        Dim first = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Dim trusted = Await _connection.VerifyTwoFactorTotpAsync(first.ChallengeId.Value, F.CurrentCode(F.TotpSecret), _none,
                                                                 trustThisDevice:=True, trustedDeviceName:="TEST-PC", trustedDeviceClientLabel:="Alverix Studio")
        Assert.True(trusted.IsAuthenticated, trusted.Message)
        Assert.True((Await _connection.GetCurrentTwoFactorStatusAsync(_none)).CanRevokeTrustedDevices)

        Dim status = Await _connection.RevokeCurrentTwoFactorTrustedDevicesAsync(_none)
        Assert.Empty(status.TrustedDevices)
        Assert.False(status.CanRevokeTrustedDevices)

        Dim again = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Dim refused = Await _connection.VerifyTwoFactorTrustedDeviceAsync(again.ChallengeId.Value, trusted.TrustedDeviceId, trusted.TrustedDeviceToken, _none)
        Assert.False(refused.IsAuthenticated)
        Assert.Equal("TrustedDeviceInvalid", refused.AuthState)
    End Function

End Class
