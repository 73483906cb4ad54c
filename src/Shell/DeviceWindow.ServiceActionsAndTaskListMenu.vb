' Runs service start, stop and restart commands and startup-type changes against a remote device
' from the Services grid, and handles the task list's kill-task and run-new-task menu items. Both
' service methods follow the same path. They check the selection, consult _serviceStartupPolicy,
' disable controls, get a reason from StudioReasonPromptService, call _adminConnection, restore
' the controls in Finally, and write a summary to ServicesStatusText. A confirmed policy warning
' is passed to the admin call as its force flag. A cancellation through _cancellation ends either
' method without a summary.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Studio.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.ViewModels
Imports Alverix.Studio.Services
Imports NLog
Imports QRCoder

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' The action is compared case-insensitively with "Stop" and "Restart", and any other value
    ''' falls through to StartDeviceServiceAsync. IsServiceActionEnabled decides whether the
    ''' selected row and action are allowed.
    ''' </summary>
    Private Async Function ExecuteSelectedServiceActionAsync(action As String) As Task
        Dim selected = TryCast(ServicesGrid.SelectedItem, DeviceServiceRow)
        Dim blockedReason As String = String.Empty
        ' If the action is refused, the status line changes only when a non-blank reason came
        ' back. Otherwise the method returns with no visible feedback.
        If Not IsServiceActionEnabled(selected, action, blockedReason) Then
            If Not String.IsNullOrWhiteSpace(blockedReason) Then
                ServicesStatusText.Text = blockedReason
            End If
            Return
        End If

        ' Only a Warn decision stops for confirmation here. For every other decision, forceWarned
        ' stays False and is sent that way as the force flag.
        Dim serviceDecision = _serviceStartupPolicy.EvaluateRuntimeAction(selected.ServiceName, action)
        Dim forceWarned As Boolean = False
        If serviceDecision.Action = ServiceStartupPolicyAction.Warn Then
            Dim warningMessage As String = If(String.IsNullOrWhiteSpace(serviceDecision.Message), "This service action requires confirmation.", serviceDecision.Message)
            forceWarned = AlverixDialogService.ConfirmDanger(Me,
                                                        $"{action} Service",
                                                        $"{warningMessage}{Environment.NewLine}{Environment.NewLine}{action} {selected.DisplayName} ({selected.ServiceName}) on {GetRemoteConsoleDeviceName()}?")
            If Not forceWarned Then
                Return
            End If
        End If

        ' The running flag is set before UpdateServiceActionMenuState so the menu refresh sees an
        ' action in progress. Finally clears the flag and refreshes the menu again.
        _serviceActionRunning = True
        ServicesRefreshButton.IsEnabled = False
        ServiceStartupTypeComboBox.IsEnabled = False
        ServiceApplyStartupTypeButton.IsEnabled = False
        UpdateServiceActionMenuState()
        ServicesStatusText.Text = $"{FormatServiceActionProgress(action)} {selected.ServiceName}..."

        Dim resultSummary As String = String.Empty
        ' This becomes True only when the device reports success, so a null result, a failure or
        ' an exception never reloads the snapshot.
        Dim refreshAfterAction As Boolean = False
        Try
            ' The reason prompt sits inside Try so that Finally restores the controls even when
            ' the prompt is cancelled. GetServiceActionReasonCommandName chooses the command name
            ' from the action.
            Dim reasonScope = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, GetServiceActionReasonCommandName(action), $"{action} Service", $"{selected.DisplayName} ({selected.ServiceName}) on {GetRemoteConsoleDeviceName()}", _cancellation.Token)
            If reasonScope.Cancelled Then
                ServicesStatusText.Text = $"{action} Service cancelled."
                Return
            End If

            Dim result As DeviceServiceActionResponseDto
            If String.Equals(action, "Stop", StringComparison.OrdinalIgnoreCase) Then
                result = Await _adminConnection.StopDeviceServiceAsync(_deviceId, selected.ServiceName, forceWarned, _cancellation.Token, reasonScope.Reason)
            ElseIf String.Equals(action, "Restart", StringComparison.OrdinalIgnoreCase) Then
                result = Await _adminConnection.RestartDeviceServiceAsync(_deviceId, selected.ServiceName, forceWarned, _cancellation.Token, reasonScope.Reason)
            Else
                result = Await _adminConnection.StartDeviceServiceAsync(_deviceId, selected.ServiceName, forceWarned, _cancellation.Token, reasonScope.Reason)
            End If

            If result Is Nothing Then
                resultSummary = $"{action} did not return a result."
            ElseIf result.Success Then
                refreshAfterAction = True
                resultSummary = $"{action} succeeded for {selected.ServiceName}. Status: {FormatValue(result.PreviousStatus)} -> {FormatValue(result.CurrentStatus)}."
            Else
                ' ErrorMessage is preferred, and StatusMessage is the fallback when ErrorMessage
                ' is blank.
                Dim failureMessage As String = If(String.IsNullOrWhiteSpace(result.ErrorMessage), result.StatusMessage, result.ErrorMessage)
                resultSummary = $"{action} failed for {selected.ServiceName}: {failureMessage}"
            End If
        Catch ex As OperationCanceledException
            Return
        Catch ex As Exception
            resultSummary = $"{action} failed for {selected.ServiceName}: {ex.Message}"
        Finally
            _serviceActionRunning = False
            ' Refresh is re-enabled only if the window's cancellation has not been requested and
            ' the current device state counts as live.
            ServicesRefreshButton.IsEnabled = Not _cancellation.IsCancellationRequested AndAlso IsLiveState(_currentDeviceState)
            UpdateServiceStartupControls()
            UpdateServiceActionMenuState()
        End Try

        ' The reload runs after Finally has restored the controls. The summary is written only
        ' once the reload has finished, with " Snapshot refreshed." appended.
        If refreshAfterAction Then
            Await LoadServicesAsync()
            ServicesStatusText.Text = $"{resultSummary} Snapshot refreshed."
        Else
            ServicesStatusText.Text = resultSummary
        End If
    End Function

    Private Async Function ApplySelectedServiceStartupTypeAsync() As Task
        Dim selected = TryCast(ServicesGrid.SelectedItem, DeviceServiceRow)
        If selected Is Nothing Then
            Return
        End If

        ' The requested type comes from the selected ComboBoxItem's Tag. A missing item or a blank
        ' Tag ends the method silently.
        Dim selectedStartupItem = TryCast(ServiceStartupTypeComboBox.SelectedItem, ComboBoxItem)
        Dim requestedStartupType As String = If(selectedStartupItem?.Tag?.ToString(), String.Empty)
        If String.IsNullOrWhiteSpace(requestedStartupType) Then
            Return
        End If

        ' The current startup type is converted to its tag form with GetServiceStartupTypeTag and
        ' compared case-insensitively with the requested tag. This prevents sending a request that
        ' would change nothing.
        If String.Equals(requestedStartupType, GetServiceStartupTypeTag(selected.StartupType), StringComparison.OrdinalIgnoreCase) Then
            ServicesStatusText.Text = "No startup type change is selected."
            Return
        End If

        ' Unlike the runtime-action path, a blocked decision here shows a warning dialog and stops
        ' before any confirmation or device call.
        Dim startupDecision = _serviceStartupPolicy.Evaluate(selected.ServiceName, requestedStartupType)
        If startupDecision.IsBlocked Then
            AlverixDialogService.ShowWarning(Me,
                                        "Startup Type Blocked",
                                        If(String.IsNullOrWhiteSpace(startupDecision.Message), $"{selected.ServiceName} is blocked by the service startup policy.", startupDecision.Message))
            Return
        End If

        Dim forceWarned As Boolean = False
        If startupDecision.Action = ServiceStartupPolicyAction.Warn Then
            Dim warningMessage As String = If(String.IsNullOrWhiteSpace(startupDecision.Message), "This service startup type change requires confirmation.", startupDecision.Message)
            forceWarned = AlverixDialogService.ConfirmDanger(Me,
                                                        "Confirm Startup Type Change",
                                                        $"{warningMessage}{Environment.NewLine}{Environment.NewLine}Change {selected.DisplayName} ({selected.ServiceName}) to {FormatServiceStartupTypeForDisplay(requestedStartupType)}?")
            If Not forceWarned Then
                Return
            End If
        End If

        ' Only the refresh and apply buttons are disabled during this call.
        ' UpdateServiceStartupControls in Finally sets the startup controls back from the current
        ' state.
        ServicesRefreshButton.IsEnabled = False
        ServiceApplyStartupTypeButton.IsEnabled = False
        ServicesStatusText.Text = $"Changing {selected.ServiceName} startup type..."

        Dim resultSummary As String = String.Empty
        Try
            ' The reason prompt uses the fixed command name "device.service.startuptype.set"
            ' whatever startup type was requested.
            Dim reasonScope = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "device.service.startuptype.set", "Set Service Startup Type", $"{selected.DisplayName} ({selected.ServiceName}) on {GetRemoteConsoleDeviceName()}", _cancellation.Token)
            If reasonScope.Cancelled Then
                ServicesStatusText.Text = "Service startup type change cancelled."
                Return
            End If

            Dim result = Await _adminConnection.SetDeviceServiceStartupTypeAsync(_deviceId, selected.ServiceName, requestedStartupType, forceWarned, _cancellation.Token, reasonScope.Reason)
            If result Is Nothing Then
                resultSummary = "Service startup type change did not return a result."
            ElseIf result.Success Then
                resultSummary = $"Startup type changed for {selected.ServiceName}: {FormatServiceStartupTypeForDisplay(result.PreviousStartupType)} -> {FormatServiceStartupTypeForDisplay(result.CurrentStartupType)}."
            Else
                ' This uses the same message precedence as the service actions: ErrorMessage
                ' first, then StatusMessage.
                Dim failureMessage As String = If(Not String.IsNullOrWhiteSpace(result.ErrorMessage), result.ErrorMessage, result.StatusMessage)
                resultSummary = $"Service startup type change failed: {failureMessage}"
            End If
        Catch ex As OperationCanceledException
            Return
        Catch ex As Exception
            resultSummary = $"Service startup type change failed: {ex.Message}"
        Finally
            ServicesRefreshButton.IsEnabled = Not _cancellation.IsCancellationRequested AndAlso IsLiveState(_currentDeviceState)
            UpdateServiceStartupControls()
        End Try

        ' Unlike the service actions, the snapshot reloads after success, failure, a null result
        ' or an exception. Only the early Returns for a cancelled prompt or an
        ' OperationCanceledException skip it.
        Await LoadServicesAsync()

        If Not String.IsNullOrWhiteSpace(resultSummary) Then
            ServicesStatusText.Text = $"{resultSummary} Snapshot refreshed."
        End If
    End Function

    ''' <summary>
    ''' GetTaskListKillSelection decides both whether killing is allowed and which processes are
    ''' involved. A refusal shows an info dialog only when a non-blank reason is given. The user
    ''' must then confirm through ConfirmTaskListKill before KillSelectedTaskListProcessesAsync runs
    ''' with the same selection.
    ''' </summary>
    Private Async Sub TaskListKillTaskMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim selection = GetTaskListKillSelection()
        If Not selection.IsAllowed Then
            If Not String.IsNullOrWhiteSpace(selection.DisabledReason) Then
                AlverixDialogService.ShowInfo(Me, "Kill Task", selection.DisabledReason)
            End If
            Return
        End If

        If Not ConfirmTaskListKill(selection) Then
            Return
        End If

        Await KillSelectedTaskListProcessesAsync(selection)
    End Sub

    ''' <summary>
    ''' Async Sub is needed because WPF Click handlers must match the RoutedEventHandler signature.
    ''' All of the work is delegated to ShowRunNewTaskDialogAsync.
    ''' </summary>
    Private Async Sub TaskListRunNewTaskMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ShowRunNewTaskDialogAsync()
    End Sub

End Class
End Namespace
