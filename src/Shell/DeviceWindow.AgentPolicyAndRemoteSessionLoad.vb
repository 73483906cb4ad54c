' Saves a per-device agent policy override, loads the Remote View and Remote Console tabs, and
' wires the refresh and run-task buttons of the other tabs to their loaders. All of these share
' the window's admin connection, device id and cancellation token. The save path runs in a fixed
' order: disable the button, ask for a reason, send the override built from the combo boxes, apply
' the returned device settings, then report the status. The Remote View control is created lazily
' and reused. The Remote Console load caches the device name, state and shells for later console
' updates.
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Alverix.Common.Policy
Imports Alverix.Protocol
Imports Alverix.Studio.Authentication
Imports Alverix.Studio.Properties
Imports Alverix.Studio.Consolas
Imports Alverix.Studio.Protocol
Imports Alverix.Studio.Services
Imports NLog

Namespace Shell

    Partial Public Class DeviceWindow
        Inherits Window

        Private Async Sub DeviceAgentPolicySaveButton_Click(
          sender As Object,
          e As RoutedEventArgs)

            Try

                ' The button stays disabled across the awaited calls to prevent overlapping saves.
                ' Finally restores it from the permission check rather than always to True.
                DeviceAgentPolicySaveButton.IsEnabled = False
                DeviceAgentPolicyStatusText.Text = "Saving Agent Policy..."

                Dim reason = Await StudioReasonPromptService.EnsureReasonAsync(
                  Me,
                  _adminConnection,
                  "agent.policy.device.updated",
                  "Save Device Agent Policy",
                  GetDisplayDeviceName(),
                  _cancellation.Token)

                ' Declining the reason prompt returns before any server call, and Finally still
                ' re-enables the button.
                If reason.Cancelled Then
                    DeviceAgentPolicyStatusText.Text = "Save cancelled."
                    Return
                End If

                ' The override is read from the combo box selections at the moment of saving.
                Dim response = Await _adminConnection.UpdateDeviceAgentPolicyOverrideAsync(
                  _deviceId,
                  AgentPolicyComboBoxHelper.BuildOverride(GetDeviceAgentPolicyComboBoxes()),
                  _cancellation.Token,
                  reason.Reason)

                ' Controls are refreshed only when the response carries a device; otherwise the
                ' user's selections stay as they are.
                If response IsNot Nothing AndAlso response.Device IsNot Nothing Then
                    ApplyDeviceAgentPolicySettings(response.Device)
                End If

                ' A null response makes response?.StatusMessage Nothing, so IsNullOrWhiteSpace is
                ' True and the default text is used without dereferencing response.
                DeviceAgentPolicyStatusText.Text =
                    If(String.IsNullOrWhiteSpace(response?.StatusMessage),
                       "Agent Policy saved.",
                       response.StatusMessage)

            Catch ex As OperationCanceledException
                ' A cancelled token during either awaited call ends up here, not in the generic
                ' failure message.
                DeviceAgentPolicyStatusText.Text = "Save cancelled."
            Catch ex As Exception
                DeviceAgentPolicyStatusText.Text = String.Format("Save failed. {0}", ex.Message)
            Finally
                DeviceAgentPolicySaveButton.IsEnabled = CanManageDeviceAgentPolicy()
            End Try

        End Sub

        Private Async Function LoadRemoteViewAsync() As Task

            ' The first load creates the control and adds it to the grid once. Later loads reuse
            ' it, so the name and permissions passed here are fixed at that first creation.
            If _remoteViewControl Is Nothing Then
                _remoteViewControl = New DeviceRemoteViewControl(_adminConnection, _deviceId, GetDisplayDeviceName(), _cancellation.Token, _permissions)
                RemoteViewHostGrid.Children.Add(_remoteViewControl)
            End If
            Await _remoteViewControl.LoadAsync()

        End Function

        Private Async Function StopRemoteViewIfActiveAsync(reason As String) As Task

            If _remoteViewControl Is Nothing Then
                Return
            End If
            ' A stop failure is only logged at debug level, so navigation away from the tab
            ' continues.
            Try
                Await _remoteViewControl.StopIfActiveAsync(reason)
            Catch ex As Exception
                Logger.Debug(ex, "Remote View stop during Device Window navigation failed. DeviceId={0}", New Object() {_deviceId})
            End Try
        End Function

        Private Async Function LoadRemoteConsoleAsync() As Task

            Try
                Await EnsureRemoteAccessReasonStateAsync(False)

                Dim response = Await _adminConnection.GetDeviceAsync(_deviceId, _cancellation.Token)
                If response IsNot Nothing AndAlso response.Device IsNot Nothing Then
                    ' A blank machine name falls back to the display name. A blank State falls
                    ' back to Status.
                    _currentDeviceName = If(String.IsNullOrWhiteSpace(response.Device.MachineName), GetDisplayDeviceName(), response.Device.MachineName)
                    _currentDeviceState = If(String.IsNullOrWhiteSpace(response.Device.State), response.Device.Status, response.Device.State)
                    _remoteConsoleAvailableShells = GetRemoteConsoleAvailableShells(response.Device)
                    UpdateStatusOrb(IsLiveState(_currentDeviceState))
                End If

            Catch ex As OperationCanceledException
                ' Cancellation is rethrown to the caller. Other errors are written to the console
                ' output and the method continues.
                Throw
            Catch ex As Exception
                AppendRemoteConsoleLine(String.Format("Remote console status refresh failed: {0}", ex.Message))
            End Try

            ' This runs whether or not the refresh succeeded, using whatever cached values remain.
            UpdateRemoteConsoleState()

            ' Only an empty output box is cleared, so existing session output survives reloads.
            If RemoteConsoleOutputBox IsNot Nothing AndAlso String.IsNullOrEmpty(RemoteConsoleOutputBox.Text) Then
                ClearRemoteConsoleOutput()
            End If

        End Function

        ''' <summary>
        ''' Each button handler here only awaits the matching method and keeps no state of its own.
        ''' </summary>
        Private Async Sub EventViewerRefreshButton_Click(sender As Object, e As RoutedEventArgs)

            Await LoadEventViewerAsync()

        End Sub

        Private Async Sub TaskListRefreshButton_Click(sender As Object, e As RoutedEventArgs)

            Await LoadTaskListAsync()

        End Sub

        Private Async Sub ServicesRefreshButton_Click(sender As Object, e As RoutedEventArgs)

            Await LoadServicesAsync()

        End Sub

        Private Async Sub TaskListRunNewTaskButton_Click(sender As Object, e As RoutedEventArgs)

            Await ShowRunNewTaskDialogAsync()

        End Sub

    End Class

End Namespace
