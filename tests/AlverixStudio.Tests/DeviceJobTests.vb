Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' Device jobs through StudioAdminConnection against the stand-in server: the device list and
''' approval, device actions and active tasks, services, processes, event logs, the consoles and
''' Remote View.
''' </summary>
<Collection("LocalAppData")>
Public Class DeviceJobTests
    Inherits StandInServerTestBase

    Private Async Function FindListedAsync(deviceId As Guid) As Task(Of DeviceSummaryDto)
        Return (Await _connection.GetDeviceListAsync(_none)).Devices.FirstOrDefault(Function(d) d.DeviceId = deviceId)
    End Function

    ''' <summary>
    ''' Completes with the payload of the first event of that name the connection receives.
    ''' </summary>
    Private Function NextEventAsync(Of T)(eventName As String, Optional match As Func(Of T, Boolean) = Nothing) As Task(Of T)
        Dim received As New TaskCompletionSource(Of T)(TaskCreationOptions.RunContinuationsAsynchronously)
        AddHandler _connection.AdminEventReceived,
            Sub(sender, e)
                If e.EventName <> eventName Then Return
                Dim payload = JsonProtocolSerializer.DeserializeObject(Of T)(e.PayloadJson)
                If match Is Nothing OrElse match(payload) Then received.TrySetResult(payload)
            End Sub
        Return received.Task.WaitAsync(TimeSpan.FromSeconds(5))
    End Function

#Region "List and approval"

    <Fact>
    Public Async Function DeviceListNamesGroupsAndApproval() As Task
        Await SignInAsync()

        Dim list = Await _connection.GetDeviceListAsync(_none)

        Assert.Equal(5, list.ReturnedCount)
        Dim lab = list.Devices.Single(Function(d) d.DeviceId = LabPc)
        Assert.Equal({"Bench"}, lab.DirectGroups)
        Assert.Equal(2, lab.EffectiveGroupIds.Count)
        Assert.True(lab.IsApproved)
        Assert.True(lab.IsWatchedUserMatch)
        Assert.Equal("Pending", list.Devices.Single(Function(d) d.DeviceId = KioskPc).ApprovalStatus)
    End Function

    <Fact>
    Public Async Function ApprovedDeviceIsListedApprovedAndAnnounced() As Task
        Await SignInAsync()
        Dim updated = NextEventAsync(Of DeviceUpdatedAdminEventDto)("DeviceUpdated")

        Dim response = Await _connection.ApproveDevicesAsync({KioskPc}, _none)

        Assert.Equal(0, response.FailedCount)
        Assert.Equal("Approved", (Await FindListedAsync(KioskPc)).ApprovalStatus)
        Dim announced = Await updated
        Assert.Equal((KioskPc, "Approved"), (announced.DeviceId, announced.ApprovalStatus))
    End Function

    <Fact>
    Public Async Function RebuildApprovalMovesTheClientOntoTheExistingRecord() As Task
        Await SignInAsync()

        Dim response = Await _connection.ApproveDeviceAsRebuildAsync(RebuiltPc, FinancePc, _none)

        Assert.Equal(0, response.FailedCount)
        Assert.Null(Await FindListedAsync(RebuiltPc))
        Dim existing = Await FindListedAsync(FinancePc)
        Assert.Equal(("NEW-PC-07", "Online"), (existing.MachineName, existing.Status))
    End Function

    <Fact>
    Public Async Function DeletedDeviceIsGone() As Task
        Await SignInAsync()

        Dim response = Await _connection.DeleteDevicesAsync({LabPc}, _none, "Retired hardware")

        Assert.Equal(0, response.FailedCount)
        Assert.Null(Await FindListedAsync(LabPc))
        Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() _connection.GetDeviceAsync(LabPc, _none))
        Assert.Equal("The device was not found.", ex.Message)
    End Function

#End Region

#Region "Actions and active tasks"

    <Fact>
    Public Async Function RebootAndWakeAreRecordedAsTasksWithPerDeviceResults() As Task
        Await SignInAsync()

        Dim reboot = Await _connection.RebootDevicesAsync({LabPc, FinancePc}, _none, "Patch day", True)
        Dim wake = Await _connection.WakeDevicesAsync({FinancePc}, _none)

        Assert.Equal(0, wake.FailedCount)
        Assert.Equal("Online", (Await FindListedAsync(FinancePc)).Status)
        Dim tasks = (Await _connection.GetActiveTasksAsync(_none)).Tasks
        Assert.Equal({"Reboot", "Reboot", "Wake Up"}, tasks.Select(Function(t) t.TaskType))
        Assert.Equal({"Completed", "Failed", "Completed"}, tasks.Select(Function(t) t.Status))
        Assert.Equal("Patch day", tasks(0).ItemName)
    End Function

    <Fact>
    Public Async Function TaskMenuRetriesRemovesAndClears() As Task
        Await SignInAsync()
        Await _connection.RebootDevicesAsync({FinancePc}, _none, String.Empty, False)
        Await _connection.LockDevicesAsync({LabPc}, _none)
        Await _connection.FlushDnsCacheDevicesAsync({LabPc}, _none)
        Dim tasks = (Await _connection.GetActiveTasksAsync(_none)).Tasks
        Dim failedReboot = $"{tasks(0).Source}|{tasks(0).TaskId}"
        ' The tasks pane's row, as its bindings read it when told of a change.
        Dim row = ActiveTaskRow.FromDto(tasks(0))
        Dim statusSeen As String = Nothing
        AddHandler row.PropertyChanged, Sub(sender, e) If e.PropertyName = NameOf(ActiveTaskRow.Status) Then statusSeen = row.Status

        Await _connection.WakeDevicesAsync({FinancePc}, _none)
        Assert.Equal(1, (Await _connection.RetryActiveTasksAsync({failedReboot}, _none)).AffectedCount)
        Dim retried = (Await _connection.GetActiveTasksAsync(_none)).Tasks(0)
        Assert.Equal("Completed", retried.Status)
        row.UpdateFromDto(retried)
        Assert.Equal("Completed", statusSeen)

        Assert.Equal(1, (Await _connection.RemoveActiveTasksAsync({$"{tasks(1).Source}|{tasks(1).TaskId}"}, _none)).AffectedCount)
        Await _connection.RebootDevicesAsync({KioskPc}, _none, String.Empty, False)
        Assert.Equal(3, (Await _connection.ClearCompletedActiveTasksAsync(_none)).AffectedCount)
        Assert.Equal("Failed", (Await _connection.GetActiveTasksAsync(_none)).Tasks.Single().Status)
        Assert.Equal(1, (Await _connection.ClearActiveTaskHistoryAsync(_none)).AffectedCount)
        Assert.Empty((Await _connection.GetActiveTasksAsync(_none)).Tasks)
    End Function

    <Fact>
    Public Async Function MessageIsSentAsATask() As Task
        Await SignInAsync()

        Dim response = Await _connection.SendMessageToDevicesAsync({LabPc}, "Please save your work.", "Info", "IT", False, _none)

        Assert.Equal(0, response.FailedCount)
        Dim task = (Await _connection.GetActiveTasksAsync(_none)).Tasks.First()
        Assert.Equal(("Message", "Please save your work.", "Completed"), (task.TaskType, task.ItemName, task.Status))
    End Function

    <Fact>
    Public Async Function HardwareInventoryRefreshRenewsItsTimes() As Task
        Dim testStart = DateTimeOffset.UtcNow
        Await SignInAsync()
        Dim before = (Await _connection.GetDeviceHardwareInventoryAsync(LabPc, _none)).CollectedAtUtc
        Dim updated = NextEventAsync(Of DeviceUpdatedAdminEventDto)("DeviceUpdated")

        Dim response = Await _connection.RefreshInventoryDevicesAsync({LabPc}, InventoryType.Hardware, _none)

        Assert.Equal(0, response.FailedCount)
        Assert.True((Await _connection.GetDeviceHardwareInventoryAsync(LabPc, _none)).CollectedAtUtc > before)
        Assert.Contains("HardwareInventory", (Await updated).ChangedFields)
        Dim software = Await _connection.GetDeviceSoftwareInventoryAsync(LabPc, "", _none)
        Assert.True(software.CollectedAtUtc < testStart)
    End Function

    <Fact>
    Public Async Function IdentitySecretResetUnbindsTheDevice() As Task
        Await SignInAsync()

        Await _connection.ResetDeviceIdentitySecretAsync({LabPc}, _none, "Reimaged")

        Dim device = (Await _connection.GetDeviceAsync(LabPc, _none)).Device
        Assert.Equal(("ResetPending", "Bound"), (device.IdentityState, device.LastIdentityState))
    End Function

#End Region

#Region "Services, processes and event logs"

    <Fact>
    Public Async Function StartingAServiceChangesItsStatus() As Task
        Await SignInAsync()

        Dim started = Await _connection.StartDeviceServiceAsync(LabPc, "wuauserv", False, _none, "Update check")

        Assert.True(started.Success)
        Assert.Equal(("Stopped", "Running"), (started.PreviousStatus, started.CurrentStatus))
        Dim services = (Await _connection.GetDeviceServicesAsync(LabPc, _none)).Services
        Assert.Equal("Running", services.Single(Function(s) s.ServiceName = "wuauserv").Status)
    End Function

    <Fact>
    Public Async Function StartupTypeChangeIsKept() As Task
        Await SignInAsync()

        Dim changed = Await _connection.SetDeviceServiceStartupTypeAsync(LabPc, "RemoteRegistry", "Manual", True, _none)

        Assert.Equal(("Disabled", "Manual"), (changed.PreviousStartupType, changed.CurrentStartupType))
        Assert.Equal("Manual", (Await _connection.GetDeviceServicesAsync(LabPc, _none)).Services.Single(Function(s) s.ServiceName = "RemoteRegistry").StartupType)
    End Function

    <Fact>
    Public Async Function KilledProcessLeavesTheList() As Task
        Await SignInAsync()
        Assert.Contains((Await _connection.GetDeviceProcessesAsync(LabPc, _none)).Processes, Function(p) p.ProcessId = 5220)

        Dim response = Await _connection.KillDeviceProcessesAsync(LabPc, {5220}, _none)

        Assert.Equal(1, response.SucceededCount)
        Assert.DoesNotContain((Await _connection.GetDeviceProcessesAsync(LabPc, _none)).Processes, Function(p) p.ProcessId = 5220)
    End Function

    <Fact>
    Public Async Function StartedProcessIsListed() As Task
        Await SignInAsync()

        Dim started = Await _connection.StartDeviceProcessAsync(LabPc, "C:\Windows\System32\notepad.exe", "readme.txt", "", "LoggedInUser", _none)

        Assert.True(started.Success)
        Assert.Contains((Await _connection.GetDeviceProcessesAsync(LabPc, _none)).Processes, Function(p) p.ProcessId = started.ProcessId)
    End Function

    <Fact>
    Public Async Function EventQueryReturnsTheDevicesEvents() As Task
        Await SignInAsync()

        Dim errors = Await _connection.QueryDeviceEventsAsync(LabPc, "Application", "Error", 200, "", _none)

        Assert.True(errors.Success)
        Assert.Equal({1000UI}, errors.Events.Select(Function(e) e.EventId))
    End Function

#End Region

#Region "Consoles"

    <Fact>
    Public Async Function RemoteConsoleRunsACommandAndReportsCancelOfAFinishedOne() As Task
        Await SignInAsync()
        Dim commandId = Guid.NewGuid()

        Dim hostname = Await _connection.ExecuteRemoteConsoleCommandAsync(LabPc, commandId, "Cmd", "hostname", "", _none)

        Assert.Equal(("LAB-PC-01", 0), (hostname.StdOut, hostname.ExitCode.Value))
        Assert.Equal("AlreadyCompleted", (Await _connection.CancelRemoteConsoleCommandAsync(LabPc, commandId, _none)).State)
    End Function

    <Fact>
    Public Async Function ServerConsoleRenamesADevice() As Task
        Await SignInAsync()

        Dim renamed = Await _connection.ExecuteConsoleCommandAsync($"device.rename {LabPc:D} LAB-PC-99 /reboot /reason ""New naming scheme""", _none)

        Assert.Equal(0, renamed.ExitCode)
        Assert.Equal("LAB-PC-99", (Await FindListedAsync(LabPc)).MachineName)
    End Function

    <Fact>
    Public Async Function ConsoleCompletionFinishesTheCommandName() As Task
        Await SignInAsync()

        Dim one = Await _connection.GetConsoleIntellisenseAsync("device.ren", 10, _none)

        Assert.Equal(("ame", "device.rename"), (one.SuggestedCompletion, one.MatchedCommand))
    End Function

#End Region

#Region "Remote View"

    <Fact>
    Public Async Function RemoteViewSessionTakesControlAndEndsWhenStopped() As Task
        Await SignInAsync()

        Dim session = Await _connection.RequestRemoteViewSessionAsync(LabPc, "LAB-PC-01", "LAB-PC-01", 0, 5, 60, 75,
                                                                      RemoteViewFrameMode.TileDelta, RemoteViewMode.ViewOnly, False, RemoteViewMonitorMode.P1, Nothing, _none, "Support call")
        Assert.True(session.Success, session.Message)
        Dim status = session.Status
        Assert.Equal(RemoteViewSessionState.ControlActive, (Await _connection.RequestRemoteViewControlAsync(status.SessionId, "Fix settings", _none)).Status.State)
        Await _connection.StopRemoteViewSessionAsync(status.SessionId, "Done", _none)
        Assert.Equal(RemoteViewSessionState.Ended, (Await _connection.GetRemoteViewSessionAsync(status.SessionId, _none)).Status.State)
    End Function

#End Region

#Region "Rules"

    <Fact>
    Public Async Function EmptyDeviceListsAreRefusedBeforeSending() As Task
        Await SignInAsync()

        Await Assert.ThrowsAsync(Of ArgumentException)(Function() _connection.ApproveDevicesAsync({Guid.Empty}, _none))
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() _connection.RebootDevicesAsync(Array.Empty(Of Guid)(), _none, "r", False))
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() _connection.KillDeviceProcessesAsync(LabPc, {0, -4}, _none))
        Assert.Empty((Await _connection.GetActiveTasksAsync(_none)).Tasks)
    End Function

    <Fact>
    Public Async Function RefusalThrowsWithTheServersMessage() As Task
        Await SignInAsync(F.HelpdeskUser, F.HelpdeskPassword)

        Dim reboot = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() _connection.RebootDevicesAsync({LabPc}, _none, "r", False))

        Assert.Equal("Device.Reboot needs the permission devices.reboot.", reboot.Message)
    End Function

#End Region

End Class
