' Handles three admin actions on devices: rejecting pending devices, deleting devices and
' approving a scope's pending devices. Each action runs the same way: it requires an authenticated
' admin connection, collects device ids, asks the user to confirm, and sends one batched request
' through _adminConnection. It then refreshes admin data, shows the server's status message, and
' reports any partial failures. All requests use the token from _connectionCancellation, and
' deletion must also obtain a reason before its request is sent.
Imports System.Net.Sockets
Imports System.Text.Json.Serialization
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Does nothing unless the pending-approval scope is selected, so this path only sees devices
    ''' that are awaiting approval.
    ''' </summary>
    Private Async Function RejectSelectedPendingDevicesAsync() As Task
        If Not IsPendingApprovalScopeSelected() Then
            Return
        End If

        ' Both the window's tracked state and the connection's own flag must report
        ' authentication; if either does not, the method stops before any prompt.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, "Reject Devices", "Connect and sign in to Alverix Server before rejecting devices.")
            Return
        End If

        Dim devices = GetSelectedDevicesForSend()
        If devices.Count = 0 Then
            Return
        End If

        ' The singular wording uses the first selected device's name, and the plural wording
        ' counts the raw selection before duplicates are removed.
        Dim message = If(devices.Count = 1,
        $"Reject device ""{devices(0).DeviceName}"" from Alverix approval?",
        $"Reject {devices.Count} selected devices from Alverix approval?")
        If Not AlverixDialogService.ConfirmDanger(Me, "Reject Devices", message) Then
            Return
        End If

        ' Duplicate ids are removed so each device is sent once; for example, three selected rows
        ' sharing two ids send two ids.
        Dim ids = devices.Select(Function(device) device.DeviceId).Distinct().ToList()
        Try
            StatusText.Text = $"Rejecting {ids.Count} pending device(s)..."
            Dim response = Await _adminConnection.RejectDevicesAsync(ids, _connectionCancellation.Token).ConfigureAwait(True)
            ' If the response is Nothing or its message is blank, a default status is used; the
            ' short-circuiting If means response.StatusMessage is never read on a null response.
            Await RefreshAdminDataAsync(
            Nothing,
            If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Rejection completed.", response.StatusMessage),
            _connectionCancellation.Token,
            False).ConfigureAwait(True)
            ' This runs after the refresh, so any partial-failure notice is shown against the
            ' updated data.
            ShowRejectPartialFailureIfNeeded(response)
        Catch ex As OperationCanceledException
            ' Cancellation is rethrown to the caller instead of being shown as an error, which
            ' keeps a cancelled connection from producing a dialog.
            Throw
        Catch ex As Exception
            ' Other failures show a dialog and a status line, and no refresh happens.
            AlverixDialogService.ShowError(Me, "Reject Devices", ex.Message)
            StatusText.Text = $"Rejection failed: {ex.Message}"
        End Try
    End Function

    Private Async Function DeleteSelectedDeviceAsync() As Task
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, "Delete Device", "Connect and sign in to Alverix Server before deleting devices.")
            Return
        End If

        Dim devices = GetSelectedDevicesForSend()
        If devices.Count = 0 Then
            AlverixDialogService.ShowInfo(Me, "Delete Devices", "Select one or more devices to delete.")
            Return
        End If

        ' Unlike the reject path, this drops Nothing entries and Guid.Empty ids; if none remain,
        ' the user sees the same hint as for an empty selection.
        Dim deviceIds = devices.
            Where(Function(device) device IsNot Nothing AndAlso device.DeviceId <> Guid.Empty).
            Select(Function(device) device.DeviceId).
            Distinct().
            ToList()
        If deviceIds.Count = 0 Then
            AlverixDialogService.ShowInfo(Me, "Delete Devices", "Select one or more devices to delete.")
            Return
        End If

        Dim actionLabel = If(deviceIds.Count = 1, "Delete Device", "Delete Devices")
        ' The resource label names the target in the reason prompt below: a device name for one
        ' id, otherwise a count.
        Dim resourceLabel = If(deviceIds.Count = 1, devices(0).DeviceName, $"{deviceIds.Count} selected devices")
        Dim message =
            $"{If(deviceIds.Count = 1, "Delete this device from Alverix?", $"Delete {deviceIds.Count} selected devices from Alverix?")}{Environment.NewLine}{Environment.NewLine}" &
            $"The selected device(s) will be removed from normal Alverix views and their Alverix identities will be permanently deleted from active use.{Environment.NewLine}{Environment.NewLine}" &
            $"Historical audit, inventory and action records will be retained for reporting.{Environment.NewLine}{Environment.NewLine}" &
            $"If the same Client reconnects later using an old DeviceId, it will not be re-added automatically.{Environment.NewLine}{Environment.NewLine}" &
            $"Continue?"
        ' Passes custom button captions so the confirm button repeats the action label.
        If Not AlverixDialogService.ConfirmDanger(Me, actionLabel, message, actionLabel, "Cancel") Then
            Return
        End If

        ' Asks for a reason under the "device.delete" action key; the returned reason is forwarded
        ' to DeleteDevicesAsync.
        Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(
            Me,
            _adminConnection,
            "device.delete",
            actionLabel,
            resourceLabel,
            _connectionCancellation.Token
        ).ConfigureAwait(True)
        ' A cancelled reason prompt ends the action before any delete request is sent and leaves a
        ' status note.
        If reasonResult.Cancelled Then
            StatusText.Text = $"{actionLabel} cancelled."
            Return
        End If

        Try
            StatusText.Text = $"Deleting {deviceIds.Count} device(s)..."
            Dim deleteResponse = Await _adminConnection.DeleteDevicesAsync(
            deviceIds,
            _connectionCancellation.Token,
            reasonResult.Reason).ConfigureAwait(True)
            Await RefreshAdminDataAsync(
            Nothing,
            If(String.IsNullOrWhiteSpace(deleteResponse?.StatusMessage), "Device(s) deleted. Historical records retained.", deleteResponse.StatusMessage),
            _connectionCancellation.Token,
            False).ConfigureAwait(True)
            ShowDeletePartialFailureIfNeeded(deleteResponse)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, actionLabel, ex.Message)
            StatusText.Text = $"Delete failed: {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Approval works on the pending devices found under the given scope item, not the list
    ''' selection, and uses a normal confirmation rather than a danger one.
    ''' </summary>
    Private Async Function ApproveScopePendingDevicesAsync(item As ScopeItem) As Task
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, "Approve Devices", "Connect and sign in to Alverix Server before approving devices.")
            Return
        End If

        Dim devices = GetPendingScopeDevices(item)
        If devices.Count = 0 Then
            ' An empty scope gets an explanatory message instead of silently returning.
            ShowNoEligibleScopeDevicesMessage("Approve Devices", item, "pending devices")
            Return
        End If

        Dim message = $"Approve {devices.Count} pending device(s) in ""{item.Name}""?"
        If Not AlverixDialogService.Confirm(Me, "Approve Devices", message) Then
            Return
        End If

        Dim ids = devices.Select(Function(device) device.DeviceId).Distinct().ToList()
        Try
            StatusText.Text = $"Approving {ids.Count} pending device(s)..."
            Dim response = Await _adminConnection.ApproveDevicesAsync(ids, _connectionCancellation.Token).ConfigureAwait(True)
            Await RefreshAdminDataAsync(
            Nothing,
            If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Approval completed.", response.StatusMessage),
            _connectionCancellation.Token,
            False).ConfigureAwait(True)
            ' The approve failure helper takes the dialog title as an argument, unlike the reject
            ' and delete helpers.
            ShowApprovePartialFailureIfNeeded("Approve Devices", response)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Approve Devices", ex.Message)
            StatusText.Text = $"Approval failed: {ex.Message}"
        End Try
    End Function

End Class
End Namespace
