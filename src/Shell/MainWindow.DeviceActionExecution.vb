' These MainWindow methods send admin actions for a set of devices to Alverix Server and then
' refresh the displayed admin data. Each one checks that the admin connection is signed in, sends
' the device ids with duplicates removed, and writes progress and result text to StatusText.
' Errors other than cancellation are shown in an error dialog; OperationCanceledException is
' rethrown to the caller. Rejection targets the pending devices of a scope item and asks for
' confirmation first. The two generic helpers run an executor delegate, and the second one first
' gets a reason from StudioReasonPromptService and stops if that prompt is cancelled.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Studio.Models
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports NLog
Imports QRCoder
Imports Microsoft.Win32
Imports System.Windows.Media.Media3D
Imports System.Net.NetworkInformation
Imports System.Threading.Tasks
Imports Microsoft.Win32.SafeHandles
Imports System.Windows.Interop
Imports Alverix.Protocol

Namespace Shell
Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Rejects the pending devices under a scope item. It returns without contacting the server
    ''' when not signed in, when the scope has no pending devices, or when the user declines the
    ''' danger confirmation.
    ''' </summary>
    Private Async Function RejectScopePendingDevicesAsync(item As ScopeItem) As Task
        ' Both the tracked connection state and the connection's own flag must report
        ' authentication; if either fails, the request is blocked.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, "Reject Devices", "Connect and sign in to Alverix Server before rejecting devices.")
            Return
        End If

        Dim pendingDevices = GetPendingScopeDevices(item)
        If pendingDevices.Count = 0 Then
            ShowNoEligibleScopeDevicesMessage("Reject Devices", item, "pending devices")
            Return
        End If

        If Not AlverixDialogService.ConfirmDanger(Me, "Reject Devices", $"Reject {pendingDevices.Count} pending device(s) in ""{item.Name}"" from Alverix approval?") Then
            Return
        End If

        ' Distinct keeps a device listed more than once from being sent twice; for example, three
        ' pending entries covering two ids send two ids.
        Dim deviceIds = pendingDevices.
            Select(Function(device) device.DeviceId).
            Distinct().
            ToList()

        Try
            StatusText.Text = $"Rejecting {deviceIds.Count} pending device(s)..."
            Dim response = Await _adminConnection.RejectDevicesAsync(deviceIds, _connectionCancellation.Token)
            ' Here the refresh runs before partial failures are shown, while the generic helpers
            ' show partial failures first. A blank or missing server status message falls back to
            ' the fixed completion text.
            Await RefreshAdminDataAsync(Nothing, If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Rejection completed.", response.StatusMessage), _connectionCancellation.Token, False)
            ShowRejectPartialFailureIfNeeded(response)
        Catch exception As OperationCanceledException
            Throw
        Catch exception As Exception
            AlverixDialogService.ShowError(Me, "Reject Devices", exception.Message)
            StatusText.Text = $"Rejection failed: {exception.Message}"
        End Try
    End Function


    ''' <summary>
    ''' Runs the supplied executor against the selected devices, or against selectedDevicesOverride
    ''' when one is given, then refreshes the admin data with the resulting status message.
    ''' </summary>
    Private Async Function ExecuteSelectedDeviceActionAsync(actionTitle As String,
                                                            executor As Func(Of IEnumerable(Of Guid), CancellationToken, Task(Of DeviceActionResponseDto)),
                                                            Optional selectedDevicesOverride As List(Of StudioDevice) = Nothing) As Task
        ' Without an override, nothing happens while the pending-approval scope is selected.
        ' Passing an override skips this check.
        If selectedDevicesOverride Is Nothing AndAlso IsPendingApprovalScopeSelected() Then
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, actionTitle, "Connect and sign in to Alverix Server before sending device actions.")
            Return
        End If

        ' The override wins whenever it is not Nothing, even if it is empty. An empty list ends
        ' the method silently, with no dialog.
        Dim selectedDevices = If(selectedDevicesOverride, GetSelectedDevicesForSend())
        If selectedDevices.Count = 0 Then
            Return
        End If

        Dim deviceIds = selectedDevices.
            Select(Function(device) device.DeviceId).
            Distinct().
            ToList()

        Try
            StatusText.Text = $"{actionTitle} requested for {deviceIds.Count} device(s)..."
            Dim response = Await executor(deviceIds, _connectionCancellation.Token)
            ' The status message is computed once so StatusText and the refresh show the same
            ' text.
            Dim statusMessage = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"{actionTitle} request completed.", response.StatusMessage)
            StatusText.Text = statusMessage
            ' Partial failures are reported before the awaited refresh, so the dialog appears
            ' while the old data is still displayed.
            ShowDeviceActionPartialFailureIfNeeded(actionTitle, response)
            Await RefreshAdminDataAsync(Nothing, statusMessage, _connectionCancellation.Token, False)
        Catch exception As OperationCanceledException
            Throw
        Catch exception As Exception
            AlverixDialogService.ShowError(Me, actionTitle, exception.Message)
            StatusText.Text = $"{actionTitle} failed: {exception.Message}"
        End Try
    End Function


    ''' <summary>
    ''' Follows the same steps as ExecuteSelectedDeviceActionAsync, but first gets a reason for
    ''' commandName and passes it to the executor as the third argument.
    ''' </summary>
    Private Async Function ExecuteSelectedDeviceActionWithReasonAsync(actionTitle As String,
                                                                      commandName As String,
                                                                      executor As Func(Of IEnumerable(Of Guid), CancellationToken, String, Task(Of DeviceActionResponseDto)),
                                                                      Optional selectedDevicesOverride As List(Of StudioDevice) = Nothing) As Task
        If selectedDevicesOverride Is Nothing AndAlso IsPendingApprovalScopeSelected() Then
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            AlverixDialogService.ShowInfo(Me, actionTitle, "Connect and sign in to Alverix Server before sending device actions.")
            Return
        End If

        Dim selectedDevices = If(selectedDevicesOverride, GetSelectedDevicesForSend())
        If selectedDevices.Count = 0 Then
            Return
        End If

        ' The prompt target is built from device names, not ids, so it is built before the ids are
        ' de-duplicated.
        Dim commandTarget = FormatReasonTarget(selectedDevices.Select(Function(device) device.DeviceName))
        Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, commandName, actionTitle, commandTarget, _connectionCancellation.Token)
        ' A cancelled reason prompt records the cancellation in StatusText and returns before any
        ' request is sent.
        If reasonResult.Cancelled Then
            StatusText.Text = $"{actionTitle} cancelled."
            Return
        End If

        ' The ids are collected only after a reason has been obtained, so a cancelled prompt does
        ' no further work.
        Dim deviceIds = selectedDevices.
            Select(Function(device) device.DeviceId).
            Distinct().
            ToList()

        Try
            StatusText.Text = $"{actionTitle} requested for {deviceIds.Count} device(s)..."
            ' The reason from the prompt goes to the executor unchanged, along with the
            ' connection's cancellation token.
            Dim response = Await executor(deviceIds, _connectionCancellation.Token, reasonResult.Reason)
            Dim statusMessage = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"{actionTitle} request completed.", response.StatusMessage)
            StatusText.Text = statusMessage
            ShowDeviceActionPartialFailureIfNeeded(actionTitle, response)
            Await RefreshAdminDataAsync(Nothing, statusMessage, _connectionCancellation.Token, False)
        Catch exception As OperationCanceledException
            Throw
        Catch exception As Exception
            AlverixDialogService.ShowError(Me, actionTitle, exception.Message)
            StatusText.Text = $"{actionTitle} failed: {exception.Message}"
        End Try
    End Function

End Class
End Namespace
