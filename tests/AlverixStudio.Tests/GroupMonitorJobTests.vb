Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

''' <summary>
''' Groups, watched devices and users, notifications and monitors through StudioAdminConnection
''' against the stand-in server.
''' </summary>
<Collection("LocalAppData")>
Public Class GroupMonitorJobTests
    Inherits StandInServerTestBase

    ' Seeded in stubs/AlverixServer/seed.json.
    Private Shared ReadOnly GatewayMonitor As New Guid("5b2d7c40-1e99-4f3a-a000-0000000000b1")
    Private Shared ReadOnly FileServerMonitor As New Guid("5b2d7c40-1e99-4f3a-a000-0000000000b2")

    Private Async Function FindGroupAsync(groupId As Guid) As Task(Of GroupSummaryDto)
        Return (Await _connection.GetGroupListAsync(_none)).Groups.FirstOrDefault(Function(g) g.GroupId = groupId)
    End Function

    <Fact>
    Public Async Function GroupIsCreatedRenamedMovedAndDeletedWithItsMembership() As Task
        Await SignInAsync()

        Dim created = (Await _connection.CreateGroupAsync("Kiosks", _none, LabGroup)).Group
        Await _connection.AddDevicesToGroupAsync(created.GroupId, {LabPc}, _none)
        Assert.Equal(("Lab\Kiosks", 1), (created.FullPath, (Await FindGroupAsync(created.GroupId)).MemberCount))
        Assert.Equal(1, (Await _connection.GetGroupDetailsAsync(LabGroup, _none)).EffectiveDeviceCount)

        Await _connection.RenameGroupAsync(created.GroupId, "Lobby", _none)
        Await _connection.MoveGroupAsync(created.GroupId, Nothing, _none)
        Assert.Equal("Lobby", (Await FindGroupAsync(created.GroupId)).FullPath)

        Await _connection.RemoveDevicesFromGroupAsync(BenchGroup, {LabPc}, _none)
        Await _connection.DeleteGroupAsync(created.GroupId, _none)
        Assert.Null(Await FindGroupAsync(created.GroupId))
        Assert.Empty((Await _connection.GetDeviceAsync(LabPc, _none)).Device.DirectGroups)
    End Function

    <Fact>
    Public Async Function GroupSettingsReachTheirDevices() As Task
        Await SignInAsync()

        Await _connection.UpdateGroupRdpPortOverrideAsync(LabGroup, 3391, _none)
        Await _connection.UpdateGroupAgentPolicyOverrideAsync(BenchGroup, New Alverix.Common.AgentPolicyOverride With {.AllowRemoteView = False}, _none)

        Dim device = (Await _connection.GetDeviceAsync(LabPc, _none)).Device
        Assert.Equal((3391, "Lab"), (device.EffectiveRdpPort, device.EffectiveRdpPortSourceDisplayName))
        Assert.Equal((False, "Bench"), (device.EffectiveAgentPolicy.AllowRemoteView, device.EffectiveAgentPolicySourceDisplayName))
        Dim posture = Await _connection.GetGroupSecurityPostureSummaryAsync(LabGroup, _none)
        Assert.Equal((1, 1), (posture.Summary.AtRiskDevices, posture.DevicesNeedingAttention.Count))
        ' The group window's posture grids bind these.
        Dim attention = posture.DevicesNeedingAttention.Single()
        Assert.Equal(("CONTOSO\alice", "Online", 2), (attention.CurrentUser, attention.Status, attention.OccurrenceCount))
        Assert.Equal(1, posture.Summary.TopFindings(0).OccurrenceCount)
        Assert.NotNull(posture.Summary.TopFindings(0).FirstSeenUtc)
    End Function

    <Fact>
    Public Async Function WatchedDevicesAndUsersAreKeptAndAWatchedDeviceComingOnlineIsNotified() As Task
        Await SignInAsync()
        Dim notified As New TaskCompletionSource(Of NotificationCreatedAdminEventDto)(TaskCreationOptions.RunContinuationsAsynchronously)
        AddHandler _connection.AdminEventReceived,
            Sub(sender, e)
                If e.EventName = "NotificationCreated" Then notified.TrySetResult(JsonProtocolSerializer.DeserializeObject(Of NotificationCreatedAdminEventDto)(e.PayloadJson))
            End Sub

        Await _connection.AddDevicesToWatchedAsync({FinancePc}, _none)
        Assert.Equal(1, (Await _connection.GetGroupListAsync(_none)).Groups.Single(Function(g) g.SystemViewKey = "Watched").MemberCount)
        Await _connection.WakeDevicesAsync({FinancePc}, _none)
        Assert.Contains("FIN-PC-02", (Await notified.Task.WaitAsync(TimeSpan.FromSeconds(5))).Notification.Message)

        Await _connection.AddWatchedUserAsync("CONTOSO\bob", "Bob", _none)
        Await _connection.RemoveWatchedUserAsync("contoso\ALICE", _none)
        Dim users = (Await _connection.GetWatchedUsersAsync(_none)).Users
        Assert.Equal({"CONTOSO\bob"}, users.Select(Function(u) u.UserKey))
        Await _connection.RemoveDevicesFromWatchedAsync({FinancePc}, _none)
        Assert.False((Await _connection.GetDeviceListAsync(_none)).Devices.Single(Function(device) device.DeviceId = FinancePc).IsWatched)
    End Function

    <Fact>
    Public Async Function NotificationsAreListedMarkedReadDeletedAndConfigured() As Task
        Await SignInAsync()

        Dim unread = (Await _connection.GetRecentNotificationsAsync(_none, 50, False)).Notifications
        Assert.Equal(1, unread.Count)
        Await _connection.MarkNotificationReadAsync(unread(0).NotificationId, _none)
        Assert.Empty((Await _connection.GetRecentNotificationsAsync(_none, 50, False)).Notifications)

        Await _connection.DeleteNotificationAsync(unread(0).NotificationId, _none)
        Assert.Equal(1, (Await _connection.GetRecentNotificationsAsync(_none)).Notifications.Count)

        Await _connection.SetNotificationSettingsAsync(False, True, True, False, True, _none)
        Dim settings = Await _connection.GetNotificationSettingsAsync(_none)
        Assert.Equal((False, True, False), (settings.WatchedNotificationsEnabled, settings.WatchedPopupEnabled, settings.TransferNotificationsEnabled))
    End Function

    <Fact>
    Public Async Function MonitorIsCreatedUpdatedAndDeleted() As Task
        Await SignInAsync()

        Await _connection.CreateMonitorAsync(New MonitorTargetMutationDto With {.Name = "Printer", .TargetHost = "printer.lab.example", .CheckType = "ICMP", .IsEnabled = True}, _none)
        Dim created = (Await _connection.GetMonitorListAsync(_none)).Monitors.Single(Function(m) m.Name = "Printer")
        Assert.Equal(("Pending", 60), (created.CurrentStatus, created.IntervalSeconds))

        Await _connection.UpdateMonitorAsync(created.MonitorId, New MonitorTargetMutationDto With {.Name = "Printer", .TargetHost = "printer.lab.example", .IntervalSeconds = 30, .IsEnabled = False}, _none)
        Dim updated = (Await _connection.GetMonitorAsync(created.MonitorId, _none)).Monitor
        Assert.Equal(("Paused", 30), (updated.CurrentStatus, updated.IntervalSeconds))

        Await _connection.DeleteMonitorAsync(created.MonitorId, _none)
        Assert.False((Await _connection.GetMonitorAsync(created.MonitorId, _none)).Success)
        Assert.Equal(2, (Await _connection.GetMonitorSummaryAsync(_none)).Summary.Total)
    End Function

    <Fact>
    Public Async Function SeededMonitorHasRecentHistory() As Task
        Await SignInAsync()

        Dim history = (Await _connection.GetMonitorHistoryAsync(GatewayMonitor, 3, _none)).Points
        Dim events = (Await _connection.GetMonitorStatusEventsAsync(GatewayMonitor, 0, _none)).Events

        ' The detail window graphs the last 24 hours, and its editor knows ICMP and TCP.
        Assert.InRange(history(0).CheckedUtc, DateTimeOffset.UtcNow.AddHours(-24), DateTimeOffset.UtcNow)
        Assert.Equal("Up", events(0).NewStatus)
        Assert.Equal("ICMP", (Await _connection.GetMonitorAsync(GatewayMonitor, _none)).Monitor.CheckType)
    End Function

    <Fact>
    Public Async Function AcknowledgedAlertLeavesTheOpenList() As Task
        Await SignInAsync()
        Dim open = (Await _connection.GetMonitorAlertsAsync(False, 50, _none)).Alerts
        Assert.Equal(("File server SMB", FileServerMonitor), (open.Single().MonitorName, open.Single().MonitorId))

        Await _connection.AcknowledgeMonitorAlertAsync(open.Single().AlertId, _none)

        Assert.Empty((Await _connection.GetMonitorAlertsAsync(False, 50, _none)).Alerts)
        Assert.Equal(2, (Await _connection.GetMonitorAlertsAsync(True, 50, _none)).Alerts.Count)
    End Function

End Class
