' Handles pending-device approval actions for the main window. Scope context-menu handlers either
' forward to the shared Windows Update group command helper or approve or reject a
' pending-approval scope. The selection-based routines approve one or more pending devices, or
' approve a single device as a rebuild of a suggested existing device. Both selection routines
' follow the same order: check that the pending scope is selected, require an authenticated admin
' connection, ask the user to confirm, call the server, refresh admin data with the server's
' status message, and then check the response for partial failures.
Option Strict On
Option Explicit On
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views.Scope

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Both Windows Update menu items pass the clicked item through to the same group command
    ''' helper and differ only in the dialog title and the command name.
    ''' </summary>
    Private Async Sub ScopeWindowsUpdateScanMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ExecuteWindowsUpdateConsoleCommandForScopeGroupAsync(sender, "Check for Windows Updates", "group.windowsupdate.scan")
    End Sub

    Private Async Sub ScopeWindowsUpdateInstallMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ExecuteWindowsUpdateConsoleCommandForScopeGroupAsync(sender, "Install Windows Updates", "group.windowsupdate.install")
    End Sub

    Private Async Sub ScopeApproveMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        ' A click is ignored if the menu sender yields no scope item or the item is not the
        ' pending-approval scope, so approve and reject only ever act on that scope.
        If scopeItem Is Nothing OrElse Not IsPendingApprovalScope(scopeItem) Then Return
        Await ApproveScopePendingDevicesAsync(scopeItem)
    End Sub

    Private Async Sub ScopeRejectMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim scopeItem = GetScopeItemFromMenuSender(sender)
        If scopeItem Is Nothing OrElse Not IsPendingApprovalScope(scopeItem) Then Return
        Await RejectScopePendingDevicesAsync(scopeItem)
    End Sub

    Private Async Function ApproveSelectedPendingDevicesAsync() As Task
        If Not IsPendingApprovalScopeSelected() Then Return

        ' The local connection state and the connection's own flag must both report
        ' authentication, and a mismatch in either one shows the sign-in hint instead.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, "Approve Devices", "Connect and sign in to Alverix Server before approving devices.")
            Return
        End If

        Dim selectedDevices = GetSelectedDevicesForSend()
        ' With nothing selected, the method returns quietly without showing a dialog.
        If selectedDevices.Count = 0 Then Return

        Dim prompt As String = If(selectedDevices.Count = 1,
            $"Approve {selectedDevices(0).DeviceName}?",
            $"Approve {selectedDevices.Count} pending devices?")
        If Not AlverixDialogService.Confirm(Me, "Approve Devices", prompt) Then Return

        ' Distinct drops repeated IDs, so three selected rows that share two device IDs send two
        ' IDs, and the status text reports 2.
        Dim deviceIds = selectedDevices.Select(Function(device) device.DeviceId).Distinct().ToList()
        Try
            StatusText.Text = $"Approving {deviceIds.Count} pending device(s)..."
            Dim response = Await _adminConnection.ApproveDevicesAsync(deviceIds, _connectionCancellation.Token)
            ' A null response or a blank status message falls back to the default text, and the
            ' refresh runs on the same connection token as the request.
            Await RefreshAdminDataAsync(Nothing, If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Approval completed.", response.StatusMessage), _connectionCancellation.Token, False)
            ShowApprovePartialFailureIfNeeded("Approve Devices", response)
        Catch ex As OperationCanceledException
            ' Cancellation is rethrown so it reaches the caller and is never shown as an approval
            ' error.
            Throw
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Approve Devices", ex.Message)
            StatusText.Text = $"Approval failed: {ex.Message}"
        End Try
    End Function

    Private Async Sub ApproveSelectedDeviceAsRebuildMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ApproveSelectedPendingDeviceAsRebuildAsync()
    End Sub

    Private Async Function ApproveSelectedPendingDeviceAsRebuildAsync() As Task
        If Not IsPendingApprovalScopeSelected() Then Return

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, "Approve Rebuild", "Connect and sign in to Alverix Server before approving rebuilds.")
            Return
        End If

        Dim selectedDevices = GetSelectedDevicesForSend()
        ' Unlike bulk approval, a rebuild needs exactly one selected device, because it maps one
        ' pending device onto one existing record.
        If selectedDevices.Count <> 1 Then
            AlverixDialogService.ShowInfo(Me, "Approve Rebuild", "Select one pending device with a rebuild suggestion.")
            Return
        End If

        Dim pendingDevice = selectedDevices(0)
        ' The rebuild target comes only from the device's suggested candidate, so a device without
        ' one cannot be approved this way.
        If Not pendingDevice.ReassociationCandidateDeviceId.HasValue Then
            AlverixDialogService.ShowInfo(Me, "Approve Rebuild", "The selected pending device does not have a suggested existing device.")
            Return
        End If

        Dim prompt As String = $"Approve {pendingDevice.DeviceName} as a rebuild/replacement for {pendingDevice.ReassociationCandidateName}?" & Environment.NewLine & Environment.NewLine &
            $"Evidence: {pendingDevice.ReassociationEvidence}" & Environment.NewLine &
            $"Reason: {pendingDevice.ReassociationExplanation}" & Environment.NewLine & Environment.NewLine &
            "The pending DeviceId will be rejected and this Client will continue under the existing logical device record."
        ' The stronger confirmation with explicit button labels is used here because the prompt
        ' tells the user that the pending DeviceId will be rejected.
        If Not AlverixDialogService.ConfirmDanger(Me, "Approve Rebuild", prompt, "Approve Rebuild", "Cancel") Then Return

        Try
            StatusText.Text = $"Approving rebuild for {pendingDevice.DeviceName}..."
            ' Calling Value is sound at this point because the earlier HasValue check returned
            ' when no candidate was present.
            Dim rebuildResponse = Await _adminConnection.ApproveDeviceAsRebuildAsync(pendingDevice.DeviceId, pendingDevice.ReassociationCandidateDeviceId.Value, _connectionCancellation.Token)
            Await RefreshAdminDataAsync(Nothing, If(String.IsNullOrWhiteSpace(rebuildResponse?.StatusMessage), "Rebuild approval completed.", rebuildResponse.StatusMessage), _connectionCancellation.Token, False)
            ShowApprovePartialFailureIfNeeded("Approve Rebuild", rebuildResponse)
        Catch ex As OperationCanceledException
            ' As in bulk approval, cancellation propagates while every other error is reported in
            ' a dialog and in the status bar.
            Throw
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Approve Rebuild", ex.Message)
            StatusText.Text = $"Rebuild approval failed: {ex.Message}"
        End Try
    End Function

End Class
End Namespace
