' Runs one device command against every eligible device in a scope chosen from a context menu.
' Each handler gets the scope item from the menu sender and stops if it is missing or pending
' approval. It then filters the scope's devices by status, reports when none qualify, and for
' disruptive commands asks for confirmation. Finally it hands the device list to a shared executor
' that calls the matching admin connection method. Logout, reboot and shutdown use the executor
' variant that also passes an action key string and a reason.
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views
Imports NLog
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Refresh Inventory changes no device state, so it skips confirmation and goes straight from
    ''' filtering to execution.
    ''' </summary>
    Private Async Sub ScopeRefreshInventoryMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        ' The status argument decides which devices count. An empty list ends the handler with a
        ' message naming the criteria, so the executor never receives zero devices.
        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Refresh Inventory", scopeItem, "approved online devices")
            Return
        End If

        ' AddressOf passes the admin method as a delegate, and the executor supplies its
        ' arguments.
        Await ExecuteSelectedDeviceActionAsync("Refresh Inventory", AddressOf _adminConnection.RefreshInventoryDevicesAsync, devices)
    End Sub

    ''' <summary>
    ''' Follows the same path as Refresh Inventory: online devices only, with no confirmation.
    ''' </summary>
    Private Async Sub ScopeFlushDnsCacheMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Flush DNS Cache", scopeItem, "approved online devices")
            Return
        End If

        Await ExecuteSelectedDeviceActionAsync("Flush DNS Cache", AddressOf _adminConnection.FlushDnsCacheDevicesAsync, devices)
    End Sub

    Private Async Sub ScopeRenewDhcpLeaseMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Renew DHCP Lease", scopeItem, "approved online devices")
            Return
        End If

        ' The count in the prompt is the filtered list, not the whole scope. For example, a scope
        ' of 10 devices with 4 online reads "4 eligible device(s)".
        If Not AlverixDialogService.Confirm(Me,
            "Renew DHCP Lease",
            $"Renew the DHCP lease on {devices.Count} eligible device(s) in ""{scopeItem.Name}""? Network connectivity may briefly drop.") Then
            Return
        End If

        Await ExecuteSelectedDeviceActionAsync("Renew DHCP Lease", AddressOf _adminConnection.RenewDhcpLeaseDevicesAsync, devices)
    End Sub

    Private Async Sub ScopeClearPrintQueueMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Clear Print Queue", scopeItem, "approved online devices")
            Return
        End If

        ' Clearing the queue deletes jobs, so this uses the danger-style confirmation instead of
        ' the plain one used for DHCP renewal.
        If Not AlverixDialogService.ConfirmDanger(Me,
            "Clear Print Queue",
            $"Clear the print queue on {devices.Count} eligible device(s) in ""{scopeItem.Name}""? This will delete queued print jobs.") Then
            Return
        End If

        Await ExecuteSelectedDeviceActionAsync("Clear Print Queue", AddressOf _adminConnection.ClearPrintQueueDevicesAsync, devices)
    End Sub

    Private Async Sub ScopeLogoutMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Logout", scopeItem, "approved online devices")
            Return
        End If

        ' The fourth argument is True for every online-device command here and False only for Wake
        ' Up. Logout never passes force, so its fifth argument stays False.
        If Not ConfirmScopeAction("Logout", scopeItem, devices, True, False) Then Return

        ' A lambda is needed because the reason-taking executor calls the delegate with device
        ' ids, a cancellation token and the reason, matching LogoutDevicesAsync's parameter order.
        Await ExecuteSelectedDeviceActionWithReasonAsync("Logout", "device.logoff", Function(ids, ct, r) _adminConnection.LogoutDevicesAsync(ids, ct, r), devices)
    End Sub

    Private Async Sub ScopeRebootMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Reboot", scopeItem, "approved online devices")
            Return
        End If

        ' The force decision is made once, before confirmation. The same value is shown in the
        ' prompt and captured by the lambda, so the request sent matches what the user approved.
        Dim force = ShouldPromptForForce(devices)

        If Not ConfirmScopeAction("Reboot", scopeItem, devices, True, force) Then Return

        ' The lambda adds the captured force flag as a fourth argument that the executor itself
        ' does not supply.
        Await ExecuteSelectedDeviceActionWithReasonAsync("Reboot", "device.reboot", Function(ids, ct, r) _adminConnection.RebootDevicesAsync(ids, ct, r, force), devices)
    End Sub

    Private Async Sub ScopeShutdownMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        Dim devices = GetEligibleScopeDevices(scopeItem, "Online")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Shutdown", scopeItem, "approved online devices")
            Return
        End If

        ' Shutdown reuses the reboot pattern, evaluating force once and sharing it between the
        ' prompt and the request.
        Dim force = ShouldPromptForForce(devices)

        If Not ConfirmScopeAction("Shutdown", scopeItem, devices, True, force) Then Return

        Await ExecuteSelectedDeviceActionWithReasonAsync("Shutdown", "device.shutdown", Function(ids, ct, r) _adminConnection.ShutdownDevicesAsync(ids, ct, r, force), devices)
    End Sub

    Private Async Sub ScopeWakeMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse IsPendingApprovalScope(scopeItem) Then Return

        ' Wake is the only command that targets offline devices. The message says such devices
        ' also need wake data.
        Dim devices = GetEligibleScopeDevices(scopeItem, "Offline")
        If devices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Wake Up", scopeItem, "approved offline devices with wake data")
            Return
        End If

        ' The fourth argument is False here, unlike the online commands, and force is never
        ' offered.
        If Not ConfirmScopeAction("Wake Up", scopeItem, devices, False, False) Then Return

        ' Wake goes through the plain executor, so no reason or action key is sent with it.
        Await ExecuteSelectedDeviceActionAsync("Wake Up", AddressOf _adminConnection.WakeDevicesAsync, devices)
    End Sub

End Class
End Namespace
