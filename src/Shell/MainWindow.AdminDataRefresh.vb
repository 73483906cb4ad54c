' Loads server-side admin data into the main window's device grid and related panels, and logs out
' from the tray username menu. LoadDeviceListAsync reloads only devices and watched users.
' RefreshAdminDataAsync fetches server status, devices, watched users, groups, active tasks,
' licensing and notifications in sequence, and applies none of them until every fetch has
' finished. Both methods use the authenticated _adminConnection and share the _devices collection,
' _deviceView and StatusText. Both pass cancellation on to the caller.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.ViewModels
Imports Alverix.Studio.Windows

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Navigation"

        ''' <summary>
        ''' Acts only when the window's own state and the connection both report an authenticated
        ''' session; otherwise the click does nothing.
        ''' </summary>
        Private Async Sub TrayUsernameLogoutMenuItem_Click(sender As Object, e As RoutedEventArgs)
            If _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated Then
                If TrayUsernameText?.ContextMenu IsNot Nothing Then
                    TrayUsernameText.ContextMenu.IsOpen = False
                End If

                ' Awaiting an empty Background-priority dispatcher operation lets queued
                ' higher-priority work, such as closing and re-rendering the menu, run before
                ' logout begins.
                Await Dispatcher.InvokeAsync(Sub() Return, DispatcherPriority.Background)
                Await LogoutFromStudioAsync()
            End If
        End Sub

        Private Async Function LoadDeviceListAsync(cancellationToken As CancellationToken) As Task
            ' Selection is captured by device key before the collection is cleared, so it can be
            ' reapplied to the new rows once they are loaded.
            Dim selectedDeviceKeys As List(Of Guid) = CaptureDeviceGridSelection()

            ' The grid is emptied and the flag reset before any network call, so during the load,
            ' and after a failure, the empty state and workspace text show that no server data is
            ' loaded.
            _devicesLoadedFromServer = False
            _devices.Clear()
            _deviceView.Refresh()
            UpdateDeviceEmptyState()
            UpdateDeviceWorkspaceText()

            Try
                Dim deviceList = Await _adminConnection.GetDeviceListAsync(cancellationToken)
                Dim watchedUsers = Await _adminConnection.GetWatchedUsersAsync(cancellationToken, False)

                ' Watched users are applied before the rows are added, the same order
                ' RefreshAdminDataAsync uses.
                ApplyWatchedUsers(watchedUsers)
                AddDeviceRows(deviceList)
                _devicesLoadedFromServer = True

                _deviceView.Refresh()
                RestoreDeviceGridSelection(selectedDeviceKeys)
                UpdateDeviceEmptyState()
                UpdateDeviceWorkspaceText()
                StatusText.Text = $"Loaded {deviceList.ReturnedCount} real server device(s)."
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                _devicesLoadedFromServer = False
                _deviceView.Refresh()
                UpdateDeviceEmptyState()
                UpdateDeviceWorkspaceText()
                StatusText.Text = $"Device load failed: {ex.Message}"
            End Try
        End Function

        Private Async Function RefreshAdminDataAsync(initialStatus As ServerStatusResponseDto,
                                                     successMessage As String,
                                                     cancellationToken As CancellationToken,
                                                     showBusyStatus As Boolean) As Task
            ' A non-null initialStatus marks the post-authentication startup path, which is
            ' allowed before _connectionState reaches Authenticated; every other call requires the
            ' authenticated state.
            If _connectionState <> StudioAdminConnectionState.Authenticated AndAlso initialStatus Is Nothing Then
                Throw New InvalidOperationException("The admin connection is not authenticated.")
            End If

            Dim startupScope = initialStatus IsNot Nothing
            ' At startup with the device rail showing, a pending startup device scope takes
            ' precedence over the current selection; it is then cleared so later refreshes fall
            ' back to _selectedScope.
            Dim selectedScopeToPreserve As ScopeItem = If(startupScope AndAlso IsDeviceRailSelected() AndAlso _pendingStartupDeviceScope IsNot Nothing, _pendingStartupDeviceScope, _selectedScope)
            If startupScope Then
                _pendingStartupDeviceScope = Nothing
            End If
            ' _isRefreshing stays True until the Finally block resets it, whether the refresh
            ' succeeds, fails or is cancelled.
            _isRefreshing = True
            Dim refreshName = If(startupScope, "Studio post-auth initialization", "Studio data refresh")

            If showBusyStatus Then
                StatusText.Text = "Refreshing Alverix Server data..."
            End If

            ' currentStage is updated before each step so the catch blocks can log the stage that
            ' was running.
            Dim currentStage = "server status"

            Try
                If startupScope Then
                    Logger.Info("{0} started.", refreshName)
                Else
                    Logger.Debug("{0} started.", refreshName)
                End If

                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                ' On the startup path the status already received is reused instead of being
                ' requested again.
                Dim serverStatus = If(initialStatus, Await _adminConnection.GetServerStatusAsync(cancellationToken))
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                currentStage = "device list"
                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                Dim deviceList = Await _adminConnection.GetDeviceListAsync(cancellationToken)
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                currentStage = "watched users"
                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                Dim watchedUsers = Await _adminConnection.GetWatchedUsersAsync(cancellationToken, False)
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                currentStage = "groups"
                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                Dim groupList = Await _adminConnection.GetGroupListAsync(cancellationToken)
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                currentStage = "active tasks"
                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                Dim activeTasks = Await _adminConnection.GetActiveTasksAsync(cancellationToken)
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                currentStage = "licensing"
                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                Dim licenceSummary = Await _adminConnection.GetLicenceSummaryAsync(cancellationToken)
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                currentStage = "notifications"
                Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                Dim notificationResponse = Await _adminConnection.GetRecentNotificationsAsync(cancellationToken, 50, True)
                Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)

                ' Nothing reaches the window until every fetch above has succeeded, so a failed or
                ' cancelled fetch leaves the data already on screen.
                currentStage = "apply data"
                SetServerConnected(serverStatus)
                ApplyLicenceComplianceSummary(licenceSummary)

                ' Apply watched users before devices so linked-user rows and grid values render correctly.
                ApplyWatchedUsers(watchedUsers)
                ApplyDeviceList(deviceList)
                ApplyActiveTasks(activeTasks)
                ApplyNotifications(notificationResponse)
                ' A True result means the preserved scope's group no longer exists; that message
                ' then replaces the success message.
                Dim selectedGroupRemoved = ApplyGroupList(groupList, selectedScopeToPreserve)
                ' The dashboard reloads only when its rail is showing, and only after all other
                ' data has been applied.
                If IsDashboardRailSelected() Then
                    currentStage = "dashboard"
                    Logger.Debug("{0} stage started: {1}", refreshName, currentStage)
                    Await LoadDashboardAsync(False)
                    Logger.Debug("{0} stage completed: {1}", refreshName, currentStage)
                End If

                If selectedGroupRemoved Then
                    StatusText.Text = "Selected group no longer exists. Showing All Devices."
                ElseIf Not String.IsNullOrWhiteSpace(successMessage) Then
                    StatusText.Text = $"{successMessage} Devices: {deviceList.ReturnedCount}; Groups: {groupList.ReturnedCount}. Last refreshed: {DateTime.Now:HH:mm:ss}."
                End If
                If startupScope Then
                    Logger.Info("{0} completed.", refreshName)
                Else
                    Logger.Debug("{0} completed.", refreshName)
                End If
            Catch ex As OperationCanceledException
                If startupScope Then
                    Logger.Info("{0} cancelled during {1}.", refreshName, currentStage)
                Else
                    Logger.Debug("{0} cancelled during {1}.", refreshName, currentStage)
                End If
                Throw
            Catch ex As Exception
                Logger.Error(ex, "{0} failed during {1}.", refreshName, currentStage)
                Throw
            Finally
                _isRefreshing = False
            End Try
        End Function

#End Region

    End Class

End Namespace
