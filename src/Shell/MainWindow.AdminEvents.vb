' Keeps the main Studio window in step with live admin events pushed over the admin connection,
' and manages the device windows and background refresh loops tied to that connection. Events
' raised off the UI thread are marshalled through the Dispatcher to ApplyAdminEvent, which
' deserializes each payload by event name and routes it to a handler. Device updates change rows
' in _devices in place, recompute watched-user matches on other rows, refresh the grid view and
' pass the new state to any DeviceWindow in _deviceWindows. The auto-refresh and
' async-notification loops each get a token source linked to _connectionCancellation, so
' cancelling the connection token also stops them.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Controls.ListViews
Imports Alverix.Studio.Services
Imports Alverix.Studio.Models

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' A missing or unapproved device always shows "Pending", whatever its runtime state.
        ''' Otherwise Status wins over State, and blank values fall back to an empty string; for
        ''' example Status "" with State "ShuttingDown" gives "Shutting Down".
        ''' </summary>
        Private Shared Function GetStudioDeviceStatus(device As DeviceSummaryDto) As String
            If device Is Nothing OrElse Not device.IsApproved Then
                Return "Pending"
            End If

            Dim state = If(Not String.IsNullOrWhiteSpace(device.Status), device.Status, If(device.State, String.Empty))
            Return FormatRuntimeStatus(state)
        End Function

        ''' <summary>
        ''' Unknown tokens pass through unchanged and Nothing becomes empty. Text that is already
        ''' formatted, such as "Shutting Down", falls to Case Else and comes back as it was, so
        ''' formatting a value twice does no harm.
        ''' </summary>
        Private Shared Function FormatRuntimeStatus(rawStatus As String) As String
            Select Case rawStatus
                Case "Online"
                    Return "Online"
                Case "Offline"
                    Return "Offline"
                Case "ShuttingDown"
                    Return "Shutting Down"
                Case "Rebooting"
                    Return "Rebooting"
                Case "LoggingOff"
                    Return "Logging Off"
                Case Else
                    Return If(rawStatus, String.Empty)
            End Select
        End Function

        ''' <summary>
        ''' Converts to the local time zone, then uses the current culture's short date and short
        ''' time pattern ("g"). A missing value gives an empty grid cell.
        ''' </summary>
        Private Shared Function FormatGridDateTime(value As DateTimeOffset?) As String
            If Not value.HasValue Then
                Return String.Empty
            End If

            Return value.Value.ToLocalTime().ToString("g")
        End Function

        ''' <summary>
        ''' Trims the text and adds a "v" prefix only when one is not already there, ignoring case.
        ''' For example " 1.2.3 " becomes "v1.2.3", while "V2.0" stays "V2.0".
        ''' </summary>
        Private Shared Function FormatAlverixClientVersion(clientVersion As String) As String
            If String.IsNullOrWhiteSpace(clientVersion) Then
                Return String.Empty
            End If

            Dim normalizedVersion = clientVersion.Trim()
            Return If(normalizedVersion.StartsWith("v", StringComparison.OrdinalIgnoreCase), normalizedVersion, $"v{normalizedVersion}")
        End Function

        ''' <summary>
        ''' Only a case-insensitive "Offline" counts as offline. A blank state is treated as neither
        ''' offline nor online.
        ''' </summary>
        Private Shared Function IsOfflineState(state As String) As Boolean
            If String.IsNullOrWhiteSpace(state) Then
                Return False
            End If

            Return String.Equals(state, "Offline", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Transitional states count as online. Both the raw server token and its formatted
        ''' spelling are accepted, so the check works on values before or after FormatRuntimeStatus.
        ''' </summary>
        Private Shared Function IsOnlineState(state As String) As Boolean
            If String.IsNullOrWhiteSpace(state) Then
                Return False
            End If

            Return String.Equals(state, "Online", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(state, "Rebooting", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(state, "ShuttingDown", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(state, "Shutting Down", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(state, "LoggingOff", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(state, "Logging Off", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Keeps at most one window per DeviceId. A second request brings the existing window
        ''' forward instead of opening another. Devices that IsPendingApprovalDevice flags are
        ''' refused with a status message, and the method returns Nothing.
        ''' </summary>
        Private Function OpenDeviceWindow(device As Alverix.Studio.Models.StudioDevice) As DeviceWindow
            If device Is Nothing OrElse IsPendingApprovalDevice(device) Then
                StatusText.Text = "Approve the device before opening its Device Window."
                Return Nothing
            End If

            Dim existing = _deviceWindows.FirstOrDefault(Function(candidate) candidate.DeviceId = device.DeviceId)
            If existing IsNot Nothing Then
                ' A minimized window is restored first so that Activate brings it into view.
                If existing.WindowState = WindowState.Minimized Then
                    existing.WindowState = WindowState.Normal
                End If

                existing.Activate()
                Return existing
            End If

            Dim window = New DeviceWindow(_adminConnection, _permissions, device.DeviceId, device.DeviceName) With {
                .WindowStartupLocation = WindowStartupLocation.CenterScreen
            }
            ' The Closed handler removes the window from _deviceWindows, which keeps the
            ' one-window-per-device lookup above accurate.
            AddHandler window.Closed, AddressOf DeviceWindow_Closed
            _deviceWindows.Add(window)
            window.Show()
            Return window
        End Function

        ''' <summary>
        ''' The posture panel can name a device that has no row in _devices. In that case a
        ''' placeholder StudioDevice is built from the event's id and name, using the id in "D"
        ''' format when the name is blank, so the window can still be opened.
        ''' </summary>
        Private Sub SecurityPosturePanel_DeviceOpenRequested(sender As Object, e As SecurityPostureDeviceOpenRequestedEventArgs)
            If e Is Nothing OrElse e.DeviceId = Guid.Empty Then
                Return
            End If

            Dim device = _devices.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.DeviceId = e.DeviceId)
            If device Is Nothing Then
                device = New Alverix.Studio.Models.StudioDevice With {
                    .DeviceId = e.DeviceId,
                    .DeviceName = If(String.IsNullOrWhiteSpace(e.DeviceName), e.DeviceId.ToString("D"), e.DeviceName)
                }
            End If

            OpenDeviceWindow(device)
        End Sub

        Private Sub AdminConnection_AdminEventReceived(sender As Object, eventEnvelope As AdminEventEnvelope)
            If eventEnvelope Is Nothing Then
                Return
            End If

            ' The connection may raise this event on a background thread. ApplyAdminEvent changes
            ' UI-bound collections, so it must run on the Dispatcher; BeginInvoke queues it
            ' without blocking the caller.
            If Dispatcher.CheckAccess() Then
                ApplyAdminEvent(eventEnvelope)
            Else
                Dispatcher.BeginInvoke(New Action(Sub() ApplyAdminEvent(eventEnvelope)))
            End If
        End Sub

        Private Sub AdminConnection_ConnectionClosed(sender As Object, e As StudioAdminConnectionClosedEventArgs)
            ' A close that happens while the window is shutting down or during a user logout is
            ' expected and ignored. HandleAdminConnectionClosed checks these flags again, because
            ' they can change between queuing and running.
            If _isClosing OrElse _manualLogoutRequested Then
                Return
            End If

            If Dispatcher.CheckAccess() Then
                HandleAdminConnectionClosed(e)
            Else
                Dispatcher.BeginInvoke(New Action(Sub() HandleAdminConnectionClosed(e)))
            End If
        End Sub

        Private Sub HandleAdminConnectionClosed(e As StudioAdminConnectionClosedEventArgs)
            ' Only a drop from the Authenticated state shows the lost-connection UI.
            If _isClosing OrElse _manualLogoutRequested OrElse _connectionState <> StudioAdminConnectionState.Authenticated Then
                Return
            End If

            ' The server's reason is added only to the status message. The login gate shows fixed
            ' text.
            Dim reason = If(e?.Reason, String.Empty)
            Dim message = If(String.IsNullOrWhiteSpace(reason),
                             "The connection to Alverix Server was lost.",
                             $"The connection to Alverix Server was lost. {reason}")
            SetServerConnectionLost(message)
            ApplyLoginGateVisualState(True, "Connection Dropped", "The connection to Alverix Server was lost. Sign in again to continue.")
            ' The returned task is not awaited, so the handler returns before the gate finishes
            ' showing.
            ShowAuthenticationGateAsync(True, "Connection dropped. Sign in again to continue.")
        End Sub

        ''' <summary>
        ''' Matches EventName ignoring case and ignores unrecognised names. A payload that fails to
        ''' deserialize drops the event, except PackageListChanged, which falls back to an empty DTO
        ''' so the package list still reloads with no product or version.
        ''' </summary>
        Private Sub ApplyAdminEvent(eventEnvelope As AdminEventEnvelope)
            If eventEnvelope Is Nothing Then
                Return
            End If

            If String.Equals(eventEnvelope.EventName, "DeviceUpdated", StringComparison.OrdinalIgnoreCase) Then
                Dim payload As DeviceUpdatedAdminEventDto = Nothing
                Try
                    payload = JsonProtocolSerializer.DeserializeObject(Of DeviceUpdatedAdminEventDto)(eventEnvelope.PayloadJson)
                Catch ex As Exception
                    Return
                End Try

                ApplyDeviceUpdatedEvent(payload)
                Return
            End If

            If String.Equals(eventEnvelope.EventName, "NotificationCreated", StringComparison.OrdinalIgnoreCase) Then
                Dim payload As NotificationCreatedAdminEventDto = Nothing
                Try
                    payload = JsonProtocolSerializer.DeserializeObject(Of NotificationCreatedAdminEventDto)(eventEnvelope.PayloadJson)
                Catch ex As Exception
                    Return
                End Try

                ' A payload without a notification is passed on as Nothing rather than skipped
                ' here.
                AddOrUpdateNotification(If(payload Is Nothing, Nothing, payload.Notification))
                Return
            End If

            If String.Equals(eventEnvelope.EventName, "PackageListChanged", StringComparison.OrdinalIgnoreCase) Then
                Dim payload As PackageListChangedAdminEventDto = Nothing
                Try
                    payload = JsonProtocolSerializer.DeserializeObject(Of PackageListChangedAdminEventDto)(eventEnvelope.PayloadJson)
                Catch ex As Exception
                    payload = New PackageListChangedAdminEventDto()
                End Try

                ApplyPackageListChangedEvent(payload)
                Return
            End If

            If String.Equals(eventEnvelope.EventName, "PackageTaskChanged", StringComparison.OrdinalIgnoreCase) Then
                Dim payload As PackageTaskChangedAdminEventDto = Nothing
                Try
                    payload = JsonProtocolSerializer.DeserializeObject(Of PackageTaskChangedAdminEventDto)(eventEnvelope.PayloadJson)
                Catch ex As Exception
                    Return
                End Try

                ApplyPackageTaskChangedEvent(payload)
            End If
        End Sub

        Private Sub ApplyPackageTaskChangedEvent(changed As PackageTaskChangedAdminEventDto)
            If changed Is Nothing OrElse changed.DeviceId = Guid.Empty Then
                Return
            End If

            ' Loops over a snapshot, so a window that changes _deviceWindows during the call (for
            ' example by closing) does not break the loop.
            For Each window In _deviceWindows.ToList()
                If window.DeviceId = changed.DeviceId Then
                    window.RefreshDevicePackagesForPackageTask(changed)
                End If
            Next
        End Sub

        Private Sub ApplyPackageListChangedEvent(changed As PackageListChangedAdminEventDto)
            ' Ignored unless both the window's own state and the connection report authentication.
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                Return
            End If

            ' The loaded flag is cleared on every accepted event. An immediate reload starts only
            ' when the packages rail is showing and no load is already running. Missing product or
            ' version values are sent as empty strings.
            _packagesLoadedFromServer = False
            If IsPackagesRailSelected() AndAlso Not _isLoadingPackages Then
                LoadPackagesAsync(If(changed?.Product, String.Empty), If(changed?.Version, String.Empty))
            End If
        End Sub

        ''' <summary>
        ''' Applies a partial update to an existing row; unknown device ids are ignored and no row
        ''' is added. The order of steps matters: status is set before the offline check, and the
        ''' offline check runs after the LoggedInUser step, so an offline update clears any user it
        ''' also reported.
        ''' </summary>
        Private Sub ApplyDeviceUpdatedEvent(update As DeviceUpdatedAdminEventDto)
            If update Is Nothing OrElse update.DeviceId = Guid.Empty Then
                Return
            End If

            Dim device = _devices.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.DeviceId = update.DeviceId)
            If device Is Nothing Then
                Return
            End If

            If Not String.IsNullOrWhiteSpace(update.ApprovalStatus) Then
                ' IsApproved is true only for "Approved", ignoring case. Any other non-blank
                ' status, such as "Rejected", makes it false.
                device.ApprovalStatus = update.ApprovalStatus
                device.IsApproved = String.Equals(update.ApprovalStatus, "Approved", StringComparison.OrdinalIgnoreCase)
            End If

            ' DisplayStatus is stored as sent. A raw Status is formatted first, so "LoggingOff" is
            ' stored as "Logging Off" in both Status and State.
            If Not String.IsNullOrWhiteSpace(update.DisplayStatus) Then
                device.Status = update.DisplayStatus
                device.State = update.DisplayStatus
            ElseIf Not String.IsNullOrWhiteSpace(update.Status) Then
                device.Status = FormatRuntimeStatus(update.Status)
                device.State = device.Status
            End If

            ' Decided by ChangedFields rather than by checking for a value, so an update that
            ' clears the user (Nothing becomes "") is still applied.
            If HasChangedField(update, "LoggedInUser") Then
                Dim previousWatchedUserKey = If(device.WatchedUserKey, String.Empty)
                device.LoggedInUser = If(update.LoggedInUser, String.Empty)
                Dim currentWatchedUserKey = ResolveWatchedUserKey(device.LoggedInUser)
                ' The device counts as a watched-user match when any row in _devices watches the
                ' user now logged in.
                device.IsWatchedUserMatch = Not String.IsNullOrWhiteSpace(currentWatchedUserKey)
                device.WatchedUserKey = currentWatchedUserKey
                device.WatchedIndicatorToolTip = GetWatchedIndicatorToolTip(device.IsWatched, device.IsWatchedUserMatch, device.WatchedUserKey)
                ' Rows watching the previous user are set offline and rows watching the new user
                ' are set online.
                UpdateWatchedUserRowsForUserChange(previousWatchedUserKey, currentWatchedUserKey, device.DeviceName)
            End If

            ' Uses the device's status after this update, so this step runs for any update to a
            ' device that is offline, even one that did not change its status. An offline device
            ' keeps no logged-in user.
            If IsOfflineState(device.Status) Then
                Dim previousWatchedUserKey = If(device.WatchedUserKey, String.Empty)
                device.LoggedInUser = String.Empty
                device.IsWatchedUserMatch = False
                device.WatchedUserKey = String.Empty
                device.WatchedIndicatorToolTip = GetWatchedIndicatorToolTip(device.IsWatched, False, String.Empty)

                If Not String.IsNullOrWhiteSpace(previousWatchedUserKey) Then
                    ' Every row watching the user who was on this device is reset, even when no
                    ' new user is known.
                    For Each watchedDevice In _devices.Where(Function(candidate) candidate IsNot Nothing AndAlso
                                                                  String.Equals(candidate.WatchedUserKey, previousWatchedUserKey, StringComparison.OrdinalIgnoreCase))
                        watchedDevice.Status = "Offline"
                        watchedDevice.State = "Offline"
                        watchedDevice.IpAddress = String.Empty
                        watchedDevice.IsWatchedUserMatch = False
                        watchedDevice.WatchedIndicatorToolTip = $"Watched user: {watchedDevice.WatchedUserKey}"
                    Next
                End If
            End If

            ' LastSeen is overwritten only when the update carries a value.
            If update.LastSeenUtc.HasValue Then
                device.LastSeenUtc = update.LastSeenUtc
                device.LastSeenDisplay = FormatGridDateTime(update.LastSeenUtc)
            End If

            ' Each timestamp is replaced only when present. The display prefers received over
            ' collected; for example, with received unset and collected set, the collected time is
            ' shown.
            If HasChangedField(update, "HardwareInventory") Then
                If update.HardwareInventoryCollectedAtUtc.HasValue Then
                    device.HardwareInventoryCollectedAtUtc = update.HardwareInventoryCollectedAtUtc
                End If

                If update.HardwareInventoryReceivedAtUtc.HasValue Then
                    device.HardwareInventoryReceivedAtUtc = update.HardwareInventoryReceivedAtUtc
                End If

                device.LastInventoryDisplay = FormatGridDateTime(If(device.HardwareInventoryReceivedAtUtc.HasValue,
                                                                    device.HardwareInventoryReceivedAtUtc,
                                                                    device.HardwareInventoryCollectedAtUtc))
                ' Sends the update's received time, which may be Nothing, so each window can
                ' decide whether to reload.
                UpdateDeviceWindowHardwareInventory(update.DeviceId, update.HardwareInventoryReceivedAtUtc)
            End If

            If HasChangedField(update, "WindowsUpdateState") Then
                ' A changed field with no state object shows "Unknown".
                device.WindowsUpdatesDisplay = FormatWindowsUpdatesDisplay(update.WindowsUpdateState)
            End If

            ' Rows are changed in place, so the view has to be refreshed to re-apply its sorting
            ' and filtering. Open windows then get the row's status, whether or not it changed.
            _deviceView.Refresh()
            UpdateDeviceWindowKnownState(update.DeviceId, device.Status)
            UpdateStatus()
        End Sub

        ''' <summary>
        ''' Field names match ignoring case. A missing ChangedFields list means that no field counts
        ''' as changed.
        ''' </summary>
        Private Shared Function HasChangedField(update As DeviceUpdatedAdminEventDto, fieldName As String) As Boolean
            If update Is Nothing OrElse update.ChangedFields Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then
                Return False
            End If

            Return update.ChangedFields.Any(Function(field) String.Equals(field, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Checks run in this order: install in progress, scan checking, the server's DisplayText
        ''' with rewrites, IsStale, scan failure, scan success with a count, and finally "Unknown".
        ''' Earlier checks override later ones.
        ''' </summary>
        Private Shared Function FormatWindowsUpdatesDisplay(state As WindowsUpdateStateDto) As String
            If state Is Nothing Then
                Return "Unknown"
            End If

            If String.Equals(state.LastInstallStatus, "Installing", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(state.LastInstallStatus, "Started", StringComparison.OrdinalIgnoreCase) Then
                Return "Installing..."
            End If

            If String.Equals(state.ScanStatus, "Checking", StringComparison.OrdinalIgnoreCase) Then
                Return "Checking..."
            End If

            If Not String.IsNullOrWhiteSpace(state.DisplayText) Then
                Dim displayText = state.DisplayText.Trim()
                If String.Equals(displayText, "Stale", StringComparison.OrdinalIgnoreCase) Then
                    Return "Check overdue"
                End If

                If String.Equals(displayText, "Scan failed", StringComparison.OrdinalIgnoreCase) Then
                    Return "Check failed"
                End If

                ' "0" becomes "Up to date" only on a successful scan with a known count of 0. When
                ' the count is Nothing, GetValueOrDefault(-1) gives -1, so the text "0" is
                ' returned as is.
                If String.Equals(displayText, "0", StringComparison.Ordinal) AndAlso
                   String.Equals(state.ScanStatus, "Succeeded", StringComparison.OrdinalIgnoreCase) AndAlso
                   state.AvailableUpdateCount.GetValueOrDefault(-1) = 0 Then
                    Return "Up to date"
                End If

                Return displayText
            End If

            ' IsStale is consulted only when the server sent no DisplayText.
            If state.IsStale Then
                Return "Check overdue"
            End If

            If String.Equals(state.ScanStatus, "Failed", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(state.ScanStatus, "Unavailable", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(state.ScanStatus, "Busy", StringComparison.OrdinalIgnoreCase) Then
                Return "Check failed"
            End If

            ' A successful scan with a known count shows that count, for example 5 gives "5",
            ' formatted with the invariant culture. A count of 0 reads "Up to date".
            If String.Equals(state.ScanStatus, "Succeeded", StringComparison.OrdinalIgnoreCase) AndAlso state.AvailableUpdateCount.HasValue Then
                If state.AvailableUpdateCount.Value = 0 Then
                    Return "Up to date"
                End If

                Return state.AvailableUpdateCount.Value.ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            Return "Unknown"
        End Function

        ''' <summary>
        ''' Trims the user name and finds a row whose WatchedUserKey matches it, ignoring case. It
        ''' returns that row's key with its own casing, not the user text; for example " USER01 "
        ''' with key "user01" gives "user01". A blank user or no match gives an empty string.
        ''' </summary>
        Private Function ResolveWatchedUserKey(loggedInUser As String) As String
            Dim normalizedLoggedInUser = If(loggedInUser, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(normalizedLoggedInUser) Then
                Return String.Empty
            End If

            Dim match = _devices.FirstOrDefault(Function(device) device IsNot Nothing AndAlso
                                                           String.Equals(device.WatchedUserKey, normalizedLoggedInUser, StringComparison.OrdinalIgnoreCase))
            Return If(match Is Nothing, String.Empty, If(match.WatchedUserKey, String.Empty))
        End Function

        Private Sub UpdateWatchedUserRowsForUserChange(previousWatchedUserKey As String, currentWatchedUserKey As String, deviceName As String)
            Dim previous = If(previousWatchedUserKey, String.Empty)
            Dim current = If(currentWatchedUserKey, String.Empty)

            ' Previous rows are reset only when the key actually changed, ignoring case, so the
            ' same user reported again does not briefly go offline.
            If Not String.IsNullOrWhiteSpace(previous) AndAlso
               Not String.Equals(previous, current, StringComparison.OrdinalIgnoreCase) Then
                For Each watchedDevice In _devices.Where(Function(candidate) candidate IsNot Nothing AndAlso
                                                              String.Equals(candidate.WatchedUserKey, previous, StringComparison.OrdinalIgnoreCase))
                    watchedDevice.Status = "Offline"
                    watchedDevice.State = "Offline"
                    watchedDevice.IpAddress = String.Empty
                    watchedDevice.IsWatchedUserMatch = False
                    watchedDevice.WatchedIndicatorToolTip = $"Watched user: {watchedDevice.WatchedUserKey}"
                Next
            End If

            If Not String.IsNullOrWhiteSpace(current) Then
                ' Rows watching the current user are shown online, with IpAddress set to the name
                ' of the device the user is logged into.
                For Each watchedDevice In _devices.Where(Function(candidate) candidate IsNot Nothing AndAlso
                                                              String.Equals(candidate.WatchedUserKey, current, StringComparison.OrdinalIgnoreCase))
                    watchedDevice.Status = "Online"
                    watchedDevice.State = "Online"
                    watchedDevice.IpAddress = If(deviceName, String.Empty)
                    watchedDevice.IsWatchedUserMatch = True
                    watchedDevice.WatchedIndicatorToolTip = $"Watched user: {watchedDevice.WatchedUserKey}"
                Next
            End If
        End Sub

        Private Sub UpdateDeviceWindowKnownState(deviceId As Guid, status As String)
            For Each window In _deviceWindows.ToList()
                If window.DeviceId = deviceId Then
                    ' Every window open for this device gets the status, which may be unchanged.
                    window.UpdateKnownState(status)
                End If
            Next
        End Sub

        Private Sub UpdateDeviceWindowHardwareInventory(deviceId As Guid, receivedAtUtc As DateTimeOffset?)
            For Each window In _deviceWindows.ToList()
                If window.DeviceId = deviceId Then
                    ' Passes the time through unchanged; each window compares it with what it
                    ' already holds.
                    window.RefreshHardwareInventoryIfNewer(receivedAtUtc)
                End If
            Next
        End Sub


        Private Sub DeviceWindow_Closed(sender As Object, e As EventArgs)
            Dim window = TryCast(sender, DeviceWindow)
            If window Is Nothing Then
                Return
            End If

            ' Unhooking the handler and removing the window keeps _deviceWindows limited to open
            ' windows.
            RemoveHandler window.Closed, AddressOf DeviceWindow_Closed
            _deviceWindows.Remove(window)
        End Sub

        ''' <summary>
        ''' Windows stay open and are only marked as disconnected with the given message.
        ''' </summary>
        Private Sub MarkDeviceWindowsDisconnected(message As String)
            For Each window In _deviceWindows.ToList()
                window.MarkDisconnected(message)
            Next
        End Sub

        Private Sub CloseDeviceWindows()
            ' Uses a snapshot because each Close raises Closed, and DeviceWindow_Closed then
            ' removes that window from _deviceWindows during the loop. An
            ' InvalidOperationException from Close is ignored so the remaining windows still
            ' close, and Clear afterwards empties the list even for windows that did not close.
            For Each window In _deviceWindows.ToList()
                Try
                    window.Close()
                Catch ex As InvalidOperationException
                End Try
            Next

            _deviceWindows.Clear()
        End Sub

        Private Sub StartAutoRefresh(settings As StudioSettings)
            ' Stops any existing loop first, so at most one auto-refresh loop is running.
            StopAutoRefresh()

            If settings Is Nothing OrElse Not settings.AutoRefreshEnabled Then
                Return
            End If

            ' The interval has a 5-second floor: a setting of 2 gives 5, and 30 stays 30.
            Dim intervalSeconds = System.Math.Max(5, settings.AutoRefreshIntervalSeconds)
            _autoRefreshCancellation = CancellationTokenSource.CreateLinkedTokenSource(_connectionCancellation.Token)
            _autoRefreshTask = RunAutoRefreshLoopAsync(TimeSpan.FromSeconds(intervalSeconds), _autoRefreshCancellation.Token)
        End Sub

        ''' <summary>
        ''' Cancels and disposes the source, then drops the task without awaiting it. A loop that is
        ''' mid-iteration sees its token cancelled and finishes in the background.
        ''' </summary>
        Private Sub StopAutoRefresh()
            If _autoRefreshCancellation IsNot Nothing Then
                Try
                    _autoRefreshCancellation.Cancel()
                Catch ex As Exception

                End Try

                _autoRefreshCancellation.Dispose()
                _autoRefreshCancellation = Nothing
            End If

            _autoRefreshTask = Nothing
        End Sub

        Private Sub StartAsyncNotificationPolling()
            ' Stops any earlier loop and resets the last sequence to -1 before the new loop
            ' starts.
            StopAsyncNotificationPolling()
            _lastAsyncNotificationSequence = -1
            _asyncNotificationCancellation = CancellationTokenSource.CreateLinkedTokenSource(_connectionCancellation.Token)
            _asyncNotificationTask = RunAsyncNotificationLoopAsync(_asyncNotificationCancellation.Token)
        End Sub

        Private Sub StopAsyncNotificationPolling()
            If _asyncNotificationCancellation IsNot Nothing Then
                Try
                    _asyncNotificationCancellation.Cancel()
                Catch
                End Try

                _asyncNotificationCancellation.Dispose()
                _asyncNotificationCancellation = Nothing
            End If

            _asyncNotificationTask = Nothing
        End Sub

        Private Sub StartActiveTasksLiveRefresh()
            ' Does nothing if the timer was never created or is already running. The interval is
            ' set before Start.
            If _activeTasksLiveRefreshTimer Is Nothing OrElse _activeTasksLiveRefreshTimer.IsEnabled Then
                Return
            End If

            UpdateActiveTasksRefreshCadence()
            _activeTasksLiveRefreshTimer.Start()
        End Sub

        Private Sub StopActiveTasksLiveRefresh()
            If _activeTasksLiveRefreshTimer Is Nothing Then
                Return
            End If

            _activeTasksLiveRefreshTimer.Stop()
        End Sub

        Private Sub UpdateActiveTasksRefreshCadence()
            If _activeTasksLiveRefreshTimer Is Nothing Then
                Return
            End If

            ' Uses the busy interval while any row is active or waiting, and the idle interval
            ' otherwise.
            Dim activeAndQueued = _activeTasks.Any(Function(row) row IsNot Nothing AndAlso (row.IsActive OrElse row.IsWaiting))
            Dim targetInterval = If(activeAndQueued, ActiveTasksBusyRefreshInterval, ActiveTasksIdleRefreshInterval)
            ' Assigns only when the value differs, because setting Interval on a running
            ' DispatcherTimer restarts its countdown.
            If _activeTasksLiveRefreshTimer.Interval <> targetInterval Then
                _activeTasksLiveRefreshTimer.Interval = targetInterval
            End If
        End Sub

        Private Sub AppendConsoleOutputSafe(output As ConsoleOutputDto)
            If output Is Nothing Then
                Return
            End If

            ' Marshals to the UI thread for the console pane; Nothing output is ignored.
            If Dispatcher.CheckAccess() Then
                _consolePane.AppendConsoleOutput(output)
            Else
                Dispatcher.BeginInvoke(New Action(Sub() _consolePane.AppendConsoleOutput(output)))
            End If
        End Sub

        ''' <summary>
        ''' Negative values are clamped to 0. For example 90061 s gives "1d 1h 1m", 3700 s gives "1h
        ''' 1m", and 59 s gives "0m 59s"; the days part uses the floor of TotalDays.
        ''' </summary>
        Private Shared Function FormatUptime(uptimeSeconds As Long) As String
            If uptimeSeconds < 0 Then
                uptimeSeconds = 0
            End If

            Dim span = TimeSpan.FromSeconds(uptimeSeconds)

            If span.TotalDays >= 1 Then
                Return $"{CInt(Math.Floor(span.TotalDays))}d {span.Hours}h {span.Minutes}m"
            End If

            If span.TotalHours >= 1 Then
                Return $"{span.Hours}h {span.Minutes}m"
            End If

            Return $"{span.Minutes}m {span.Seconds}s"
        End Function

    End Class


End Namespace
