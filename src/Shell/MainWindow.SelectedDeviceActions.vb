' These click handlers run device actions on the devices selected in the main window. Most fetch
' the online selection through GetSelectedOnlineDevicesForNormalAction, stop on an empty list,
' confirm disruptive actions, then pass the devices and an admin-connection method to a shared
' executor. Reboot and shutdown also carry a force flag into the connection call through a lambda.
' Speed test differs: it needs exactly one device, calls the connection directly and then reloads
' the active task list.
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow

    Private Async Sub SpeedTestSelectedDeviceMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim devices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Speed Test")
        ' An empty list ends the handler with no message of its own here.
        If devices.Count = 0 Then Exit Sub
        ' Two or more devices are refused with an info dialog, because the speed test call takes a
        ' single device id.
        If devices.Count <> 1 Then
            AlverixDialogService.ShowInfo(Me, "Speed Test", "Select one online device before starting a speed test.")
            Exit Sub
        End If

        Try
            StatusText.Text = $"Starting speed test for {devices(0).DeviceName}..."
            ' The shared connection token is used, so cancelling the connection surfaces here as
            ' OperationCanceledException.
            Dim response As DeviceActionResponseDto = Await _adminConnection.StartDeviceSpeedTestAsync(devices(0).DeviceId, _connectionCancellation.Token)
            ' The null-conditional guards a null response; a null or blank message falls back to
            ' the generic text.
            StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Speed test task started.", response.StatusMessage)
            Await LoadActiveTasksAsync(_connectionCancellation.Token, False)
        Catch ex As OperationCanceledException
            ' Cancellation ends quietly, with no status update or error dialog.
            Return
        Catch ex As Exception
            StatusText.Text = $"Speed test failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, "Speed Test", ex.Message)
        End Try
    End Sub

    Private Async Sub RenewDhcpLeaseSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim devices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Renew DHCP Lease")
        If devices.Count = 0 Then Exit Sub

        ' One device is named in quotes; for example, three devices give "Renew the DHCP lease on
        ' 3 selected devices?".
        Dim text As String = If(devices.Count = 1,
            $"Renew the DHCP lease on ""{devices(0).DeviceName}""? Network connectivity may briefly drop.",
            $"Renew the DHCP lease on {devices.Count} selected devices? Network connectivity may briefly drop.")

        If Not AlverixDialogService.Confirm(Me, "Renew DHCP Lease", text) Then Exit Sub
        ' The connection method is passed as a delegate, so the shared executor makes the call for
        ' the selected devices.
        Await ExecuteSelectedDeviceActionAsync("Renew DHCP Lease", AddressOf _adminConnection.RenewDhcpLeaseDevicesAsync, devices)
    End Sub

    Private Async Sub ClearPrintQueueSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim devices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Clear Print Queue")
        If devices.Count = 0 Then Exit Sub

        Dim text As String = If(devices.Count = 1,
            $"Clear the print queue on ""{devices(0).DeviceName}""? This will delete queued print jobs.",
            $"Clear the print queue on {devices.Count} selected devices? This will delete queued print jobs.")

        ' The danger-style confirmation is used because this action deletes queued print jobs.
        If Not AlverixDialogService.ConfirmDanger(Me, "Clear Print Queue", text) Then Exit Sub

        Await ExecuteSelectedDeviceActionAsync("Clear Print Queue", AddressOf _adminConnection.ClearPrintQueueDevicesAsync, devices)
    End Sub

    ''' <summary>
    ''' The approve, reject and delete handlers only await their matching methods and do no
    ''' selection checks of their own.
    ''' </summary>
    Private Async Sub ApproveSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Await ApproveSelectedPendingDevicesAsync()
    End Sub

    Private Async Sub RejectSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Await RejectSelectedPendingDevicesAsync()
    End Sub

    Private Async Sub DeleteSelectedDeviceMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await DeleteSelectedDeviceAsync()
    End Sub

    Private Async Sub LogoutSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim devices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Logout")
        ' OrElse short-circuits, so the confirmation runs only when at least one device was
        ' returned.
        If devices.Count = 0 OrElse Not ConfirmSelectedBroadAction("Logout", devices, "selected devices", "") Then Exit Sub
        ' The "device.logoff" key goes to the reason-taking executor along with the display label.
        Await ExecuteSelectedDeviceActionWithReasonAsync("Logout", "device.logoff", AddressOf _adminConnection.LogOutDevicesAsync, devices)
    End Sub

    Private Async Sub RebootSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim devices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Reboot")
        If devices.Count = 0 Then Exit Sub

        ' The flag starts False and is passed to ConfirmPowerAction; the lambda below reads
        ' whatever value it holds after that call.
        Dim forceReboot As Boolean = False
        If Not ConfirmPowerAction("Reboot", devices, forceReboot) Then Exit Sub

        ' The lambda fits the executor's (ids, cancel, reason) delegate shape and adds the
        ' captured force flag as a fourth argument.
        Await ExecuteSelectedDeviceActionWithReasonAsync("Reboot", "device.reboot", Function(ids, cancel, reason) _adminConnection.RebootDevicesAsync(ids, cancel, reason, forceReboot), devices)
    End Sub

    Private Async Sub ShutdownSelectedDevicesMenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim devices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Shutdown")
        If devices.Count = 0 Then Exit Sub

        Dim forceShutdown As Boolean = False
        If Not ConfirmPowerAction("Shutdown", devices, forceShutdown) Then Exit Sub

        ' Like reboot, but with the "device.shutdown" key and the shutdown call.
        Await ExecuteSelectedDeviceActionWithReasonAsync("Shutdown", "device.shutdown", Function(ids, cancel, reason) _adminConnection.ShutdownDevicesAsync(ids, cancel, reason, forceShutdown), devices)
    End Sub

End Class
End Namespace
