' Loads per-device data into the device window and saves the Remote Desktop port override. It
' covers polling for a fresher inventory snapshot, fetching the security posture, and fetching the
' device record that supplies the Remote Desktop target, port, port source and override. Each
' loader calls the admin connection with the window's device id and shared cancellation token. It
' stores results in window fields and pushes them to the UI through apply and update helpers.
' Loaders ignore cancellation silently and show other failures as status text.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports FirewallEvent = Alverix.Common.FirewallEvent
Imports Alverix.Protocol.Admin
Imports Alverix.Common
Imports Alverix.Studio.Protocol
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports PortInfo = Alverix.Common.PortInfo
Imports SoftwareStatus = Alverix.Common.SoftwareStatus
Imports Alverix.Studio.Utils
Namespace Shell
    Partial Public Class DeviceWindow
        Inherits Window

        ''' <summary>
        ''' Polls at most 8 times, waiting 1 s before the first reload and 2 s before each later
        ''' one, so it gives up silently after about 1 + 7×2 = 15 s of delay. Any type other than
        ''' Software takes the hardware path. It stops early once the stored received-at time is
        ''' newer than previousReceivedAt. A cancelled token makes Task.Delay throw out to the
        ''' caller.
        ''' </summary>
        Private Async Function WaitForInventoryRefreshAsync(inventoryType As InventoryType, previousReceivedAt As DateTimeOffset?) As Task
            Const maxAttempts As Integer = 8
            For attempt = 0 To maxAttempts - 1
                Await Task.Delay(If(attempt = 0, 1000, 2000), _cancellation.Token)
                If inventoryType = InventoryType.Software Then
                    Await LoadSoftwareInventoryAsync(True)
                    If IsInventoryReceivedAtNewer(_softwareInventoryReceivedAtUtc, previousReceivedAt) Then
                        Exit For
                    End If
                Else
                    Await LoadHardwareInventoryAsync(True)
                    If IsInventoryReceivedAtNewer(_hardwareInventoryReceivedAtUtc, previousReceivedAt) Then
                        Exit For
                    End If
                End If
            Next
        End Function

        Private Async Function LoadSecurityPostureAsync() As Task
            ' Re-entrancy guard: a call made while a load is in flight returns at once rather than
            ' issuing a parallel request. The Finally block clears the flag so a failure or
            ' cancellation cannot leave it stuck.
            If _securityPostureLoading Then
                Return
            End If

            _securityPostureLoading = True
            SecurityPostureStatusText.Text = "Loading security posture snapshot..."
            SecurityPostureEmptyText.Visibility = Visibility.Collapsed
            ' Both panels stay hidden while the request is pending. After success,
            ' ApplySecurityPosture is the only step that sets what shows.
            SecurityPostureContent.Visibility = Visibility.Collapsed

            Try
                ' If the token is cancelled, the empty catch swallows it and the status text is
                ' left at the loading message.
                Dim response = Await _adminConnection.GetDeviceSecurityPostureAsync(_deviceId, _cancellation.Token)
                ApplySecurityPosture(response)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                ' The grid and warnings list are cleared so findings from an earlier load are not
                ' shown beside the error.
                SecurityPostureContent.Visibility = Visibility.Collapsed
                SecurityPostureFindingsGrid.ItemsSource = Nothing
                SecurityPostureWarningsList.ItemsSource = Nothing
                SecurityPostureStatusText.Text = $"Security posture could not be loaded: {ex.Message}"
                SecurityPostureEmptyText.Text = "Security posture could not be loaded."
                SecurityPostureEmptyText.Visibility = Visibility.Visible
            Finally
                _securityPostureLoading = False
            End Try
        End Function

        Private Async Function LoadRemoteDesktopAsync() As Task
            RemoteDesktopStatusText.Text = "Loading Remote Desktop target..."
            RemoteDesktopEmptyText.Text = "Remote Desktop is disconnected."
            ' The host is hidden only when no session is connected or connecting, so reloading the
            ' target does not blank a live session.
            If Not _remoteDesktopConnected AndAlso Not _remoteDesktopConnecting Then
                RemoteDesktopWindowsFormsHost.Visibility = Visibility.Hidden
            End If
            ' All three Remote Desktop buttons stay disabled during the load. The error path below
            ' disables them again explicitly.
            SetRemoteDesktopButtonsEnabled(False, False, False)

            Try
                Await EnsureRemoteAccessReasonStateAsync(False)
                Dim response = Await _adminConnection.GetDeviceAsync(_deviceId, _cancellation.Token)
                If response IsNot Nothing AndAlso response.Device IsNot Nothing Then
                    ' The name falls back to the display name when MachineName is blank. The state
                    ' prefers State and falls back to Status.
                    _currentDeviceName = If(String.IsNullOrWhiteSpace(response.Device.MachineName), GetDisplayDeviceName(), response.Device.MachineName)
                    _currentDeviceState = If(String.IsNullOrWhiteSpace(response.Device.State), response.Device.Status, response.Device.State)
                    _remoteDesktopTarget = GetRemoteDesktopTarget(response.Device)
                    _remoteDesktopPort = NormalizeRemoteDesktopPort(response.Device.EffectiveRdpPort)
                    _remoteDesktopPortSource = If(response.Device.EffectiveRdpPortSourceDisplayName, String.Empty)
                    _remoteDesktopPortOverride = response.Device.RdpPortOverride
                    ApplyRemoteDesktopPortSettings(response.Device)
                    ApplyDeviceAgentPolicySettings(response.Device)
                    UpdateStatusOrb(IsLiveState(_currentDeviceState))
                Else
                    _remoteDesktopTarget = String.Empty
                    ' With no device in the response, the target is cleared and the port resets to
                    ' 3389, the standard RDP port. The name and state keep their earlier values.
                    _remoteDesktopPort = 3389
                    _remoteDesktopPortSource = String.Empty
                    _remoteDesktopPortOverride = Nothing
                End If

                ' The loaded flag is set on success and on ordinary failure, but not on
                ' cancellation.
                _remoteDesktopLoaded = True
                UpdateRemoteDesktopState()
                ResizeRemoteDesktopHost()
                UpdateInventoryFreshnessStatus()
            Catch ex As OperationCanceledException
            Catch ex As Exception
                _remoteDesktopLoaded = True
                _remoteDesktopTarget = String.Empty
                RemoteDesktopStatusText.Text = $"Remote Desktop target could not be loaded: {ex.Message}"
                RemoteDesktopTargetText.Text = "Target: unavailable"
                RemoteDesktopEmptyText.Text = "Remote Desktop target could not be loaded."
                SetRemoteDesktopButtonsEnabled(False, False, False)
            End Try
        End Function

        ''' <summary>
        ''' Fetches the same device record and updates the same fields as LoadRemoteDesktopAsync,
        ''' but reports only through the settings status text and does not call
        ''' UpdateRemoteDesktopState. Each control is checked for Nothing before it is touched.
        ''' </summary>
        Private Async Function LoadDeviceSettingsAsync() As Task
            If RemoteDesktopPortSettingsStatusText IsNot Nothing Then
                RemoteDesktopPortSettingsStatusText.Text = "Loading Remote Desktop settings..."
            End If

            If RemoteDesktopPortSaveButton IsNot Nothing Then
                ' This method disables the save button but has no line that re-enables it.
                RemoteDesktopPortSaveButton.IsEnabled = False
            End If

            Try
                Dim response = Await _adminConnection.GetDeviceAsync(_deviceId, _cancellation.Token)
                If response IsNot Nothing AndAlso response.Device IsNot Nothing Then
                    _currentDeviceName = If(String.IsNullOrWhiteSpace(response.Device.MachineName), GetDisplayDeviceName(), response.Device.MachineName)
                    _currentDeviceState = If(String.IsNullOrWhiteSpace(response.Device.State), response.Device.Status, response.Device.State)
                    _remoteDesktopTarget = GetRemoteDesktopTarget(response.Device)
                    _remoteDesktopPort = NormalizeRemoteDesktopPort(response.Device.EffectiveRdpPort)
                    _remoteDesktopPortSource = If(response.Device.EffectiveRdpPortSourceDisplayName, String.Empty)
                    _remoteDesktopPortOverride = response.Device.RdpPortOverride
                    ApplyRemoteDesktopPortSettings(response.Device)
                    ApplyDeviceAgentPolicySettings(response.Device)
                    UpdateStatusOrb(IsLiveState(_currentDeviceState))
                ElseIf RemoteDesktopPortSettingsStatusText IsNot Nothing Then
                    RemoteDesktopPortSettingsStatusText.Text = "Device settings could not be loaded."
                End If
            Catch ex As OperationCanceledException
            Catch ex As Exception
                If RemoteDesktopPortSettingsStatusText IsNot Nothing Then
                    RemoteDesktopPortSettingsStatusText.Text = $"Device settings could not be loaded: {ex.Message}"
                End If
            End Try
        End Function

        Private Async Sub RemoteDesktopPortSaveButton_Click(sender As Object, e As RoutedEventArgs)
            ' Blank input leaves the override as Nothing, which clears it. For example, " 3390 "
            ' trims to 3390 and is accepted, while "0", "70000" or "abc" fail. A failed check
            ' returns before the Try block, so no request is made and the button state is left as
            ' it was.
            Dim rdpPortOverride As Integer? = Nothing
            Dim value = If(RemoteDesktopPortOverrideTextBox.Text, String.Empty).Trim()
            If Not String.IsNullOrWhiteSpace(value) Then
                Dim parsedPort As Integer
                If Not Integer.TryParse(value, parsedPort) OrElse parsedPort < 1 OrElse parsedPort > 65535 Then
                    RemoteDesktopPortSettingsStatusText.Text = "Port must be blank or an integer from 1 to 65535."
                    Return
                End If

                rdpPortOverride = parsedPort
            End If

            Try
                RemoteDesktopPortSaveButton.IsEnabled = False
                RemoteDesktopPortSettingsStatusText.Text = "Saving Remote Desktop settings..."
                ' The reason prompt is keyed to the action "device.rdpport.set". If the user
                ' cancels it, the Return still runs the Finally block.
                Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "device.rdpport.set", "Save Device Remote Desktop Settings", GetDisplayDeviceName(), _cancellation.Token)
                If reasonResult.Cancelled Then
                    RemoteDesktopPortSettingsStatusText.Text = "Save cancelled."
                    Return
                End If

                Dim result = Await _adminConnection.UpdateDeviceRdpPortOverrideAsync(_deviceId, rdpPortOverride, _cancellation.Token, reasonResult.Reason)
                ' Fields are refreshed only when the server returns a device. Otherwise the
                ' previous target and port stay in place.
                If result IsNot Nothing AndAlso result.Device IsNot Nothing Then
                    _remoteDesktopTarget = GetRemoteDesktopTarget(result.Device)
                    _remoteDesktopPort = NormalizeRemoteDesktopPort(result.Device.EffectiveRdpPort)
                    _remoteDesktopPortSource = If(result.Device.EffectiveRdpPortSourceDisplayName, String.Empty)
                    _remoteDesktopPortOverride = result.Device.RdpPortOverride
                    ApplyRemoteDesktopPortSettings(result.Device)
                    UpdateRemoteDesktopState()
                End If

                ' The null-conditional lets a Nothing result still fall through to the default
                ' saved message.
                RemoteDesktopPortSettingsStatusText.Text = If(String.IsNullOrWhiteSpace(result?.StatusMessage), "Remote Desktop settings saved.", result.StatusMessage)
            Catch ex As OperationCanceledException
                ' Unlike the loaders, a cancelled save is reported to the user rather than
                ' ignored.
                RemoteDesktopPortSettingsStatusText.Text = "Save cancelled."
            Catch ex As Exception
                RemoteDesktopPortSettingsStatusText.Text = $"Save failed. {ex.Message}"
            Finally
                ' Re-enabling depends on the permission check rather than on true, so a user who
                ' cannot manage settings keeps a disabled button after any outcome.
                RemoteDesktopPortSaveButton.IsEnabled = CanManageDeviceRemoteDesktopSettings()
            End Try
        End Sub

    End Class
End Namespace
