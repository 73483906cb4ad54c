' Partial MainWindow logic that reacts to the admin connection's state and merges server list
' responses into the window's bound collections. The licence banner is redrawn under a re-entrancy
' guard, and then rail, console and device-grid menus are re-evaluated. The two teardown paths,
' disconnect and connection lost, run the same sequence: they stop polling, clear permissions,
' caches and rows, and mark open device windows disconnected. Device lists are rebuilt from
' scratch, but active tasks are merged in place by a "Source:TaskId" key so that row objects,
' selection and focus survive refreshes. Notifications are either replaced wholesale or upserted
' one at a time with a cap, and refresh requests from other threads are marshalled to the
' dispatcher and coalesced while one is in flight.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Controls.Monitor
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.Dialogs
Imports Alverix.Studio.Utilities
Imports MediaColor = System.Windows.Media.Color
Imports WpfBrushes = System.Windows.Media.Brushes
Imports WpfPoint = System.Windows.Point

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' A call that arrives while the guard is set only records the summary and returns, so when a
    ''' refresh below leads back here the banner and dependent UI are not rebuilt recursively; the
    ''' outer call keeps using its own summary argument.
    ''' </summary>
    Private Sub ApplyLicenceComplianceSummary(summary As LicenceSummaryDto)
        If _isApplyingLicenceComplianceSummary Then
            _latestLicenceSummary = summary
            Return
        End If

        _isApplyingLicenceComplianceSummary = True

        Try
            ' The field is set before the parameterless over-limit and restricted-mode checks and
            ' the rail and console refreshes, so any of them that read it see this summary.
            _latestLicenceSummary = summary

            ' If the banner elements are not available, only the banner is skipped; the rail,
            ' console and grid-menu refreshes below still run.
            If LicenceComplianceBanner IsNot Nothing AndAlso LicenceComplianceBannerText IsNot Nothing Then
                ' A Nothing summary, as passed by both teardown paths, hides the banner and clears
                ' its text.
                If summary Is Nothing OrElse Not IsLicenceOverLimitActive() Then
                    LicenceComplianceBanner.Visibility = Visibility.Collapsed
                    LicenceComplianceBannerText.Text = String.Empty
                Else
                    ' Restricted mode is checked first and gets the stronger wording; both
                    ' messages show OverLimitBy, e.g. 3 gives "managing 3 more approved
                    ' device(s)".
                    If IsLicenceRestrictedModeActive() Then
                        LicenceComplianceBannerText.Text =
                            $"Licence restricted mode. Alverix is managing {summary.OverLimitBy} more approved device(s) than the installed licence allows. Functionality will be limited until additional licences are added or devices are deleted."
                        LicenceComplianceBanner.Visibility = Visibility.Visible
                    Else
                        LicenceComplianceBannerText.Text =
                            $"Licence limit exceeded. Alverix is managing {summary.OverLimitBy} more approved device(s) than the installed licence allows. Device approvals are restricted until additional licences are added or devices are deleted."
                        LicenceComplianceBanner.Visibility = Visibility.Visible
                    End If
                End If
            End If

            RebuildRailForPermissions()
            UpdateConsoleIntellisenseAvailability()

            ' The context-menu visibility update needs both the grid and its menu to exist.
            If DeviceGrid IsNot Nothing AndAlso DeviceGrid.ContextMenu IsNot Nothing Then
                UpdateDeviceGridContextMenuVisibility()
            End If
        Finally
            ' Resetting in Finally means an exception in a refresh cannot leave the guard set,
            ' which would make every later summary be stored but never shown.
            _isApplyingLicenceComplianceSummary = False
        End Try
    End Sub
    ''' <summary>
    ''' Polling and live task refresh are stopped before anything is cleared, so the rows emptied
    ''' below are not refilled by a refresh still in progress.
    ''' </summary>
    Private Sub SetServerDisconnected(message As String)
        StopAsyncNotificationPolling()
        StopActiveTasksLiveRefresh()
        ' Permissions are cleared before RebuildRailForPermissions and UpdateTrayIdentityText so
        ' both show the signed-out state.
        _permissions.Clear()
        _serverFileCacheLoaded = False
        _serverFileCacheLoadInProgress = False
        _serverFileCacheRows.Clear()
        _inventoryPanel.SetCanExport(False)
        InitializeDashboardCardOptions(_settingsStore.Load())
        RebuildRailForPermissions()
        ' The state is set before UpdateConsoleIntellisenseAvailability, which compares it with
        ' Authenticated, so autocomplete and help hints are switched off.
        _connectionState = StudioAdminConnectionState.Disconnected
        _latestServerStatus = Nothing
        ApplyLicenceComplianceSummary(Nothing)
        LogoutButton.IsEnabled = False
        UpdateTrayIdentityText()
        ClearServerDeviceRows()
        ClearActiveTaskRows()
        ClearNotificationRows()
        ClearPackageRows()

        ' The hosted overview is detached and the field is cleared as well, so no reference to the
        ' old control remains.
        If DeploymentsOverviewHost IsNot Nothing Then
            DeploymentsOverviewHost.Content = Nothing
        End If

        _deploymentsOverviewControl = Nothing
        ClearMonitorRows()
        StopDashboardAutoRefresh()
        UpdateDashboardAvailability()
        ResetScopePane()
        UpdateNotificationSettingsAvailability()
        ApplySettingsDiagnosticsUnavailable("Connect to Alverix Server to view diagnostics.")
        ApplyServerStartupConfigUnavailable("Connect to Alverix Server to load Startup.lvb.")
        ApplyExternalToolsUnavailable("Connect to Alverix Server to load External Tools.")
        ApplyHardwareSupportLinksUnavailable("Connect to Alverix Server to load Hardware Support Links.")
        MarkDeviceWindowsDisconnected("Disconnected from Alverix Server.")
        UpdateConsoleIntellisenseAvailability()
        ConnectionStatusText.Text = $"Disconnected from {_serverEndpointText}"
        ' A blank message or the generic "Server: Disconnected" is replaced with a fuller
        ' sentence; any other message is shown unchanged.
        StatusText.Text = If(String.IsNullOrWhiteSpace(message) OrElse
                     String.Equals(message, "Server: Disconnected", StringComparison.OrdinalIgnoreCase),
                     "Alverix Server admin endpoint is disconnected.",
                     message)
    End Sub
    ''' <summary>
    ''' Runs the same teardown as SetServerDisconnected, but records ConnectionLost, uses loss
    ''' wording and writes one console error; edits to either sequence usually need mirroring in the
    ''' other.
    ''' </summary>
    Private Sub SetServerConnectionLost(message As String)
        StopAsyncNotificationPolling()
        StopActiveTasksLiveRefresh()
        _permissions.Clear()
        _serverFileCacheLoaded = False
        _serverFileCacheLoadInProgress = False
        _serverFileCacheRows.Clear()
        _inventoryPanel.SetCanExport(False)
        InitializeDashboardCardOptions(_settingsStore.Load())
        RebuildRailForPermissions()
        _connectionState = StudioAdminConnectionState.ConnectionLost
        _latestServerStatus = Nothing
        ApplyLicenceComplianceSummary(Nothing)
        LogoutButton.IsEnabled = False
        UpdateTrayIdentityText()
        ClearServerDeviceRows()
        ClearActiveTaskRows()
        ClearNotificationRows()
        ClearPackageRows()

        If DeploymentsOverviewHost IsNot Nothing Then
            DeploymentsOverviewHost.Content = Nothing
        End If

        _deploymentsOverviewControl = Nothing
        ClearMonitorRows()
        StopDashboardAutoRefresh()
        UpdateDashboardAvailability()
        ResetScopePane()
        UpdateNotificationSettingsAvailability()
        ApplySettingsDiagnosticsUnavailable("Connect to Alverix Server to view diagnostics.")
        ApplyServerStartupConfigUnavailable("Connect to Alverix Server to load Startup.lvb.")
        ApplyExternalToolsUnavailable("Connect to Alverix Server to load External Tools.")
        ApplyHardwareSupportLinksUnavailable("Connect to Alverix Server to load Hardware Support Links.")
        MarkDeviceWindowsDisconnected("Connection to Alverix Server was lost.")
        UpdateConsoleIntellisenseAvailability()
        ConnectionStatusText.Text = $"Disconnected from {_serverEndpointText}"
        ' A non-blank message is appended, e.g. "timeout" becomes "Disconnected from Alverix
        ' Server. timeout".
        StatusText.Text = If(String.IsNullOrWhiteSpace(message),
                     "Disconnected from Alverix Server.",
                     $"Disconnected from Alverix Server. {message}")

        ' While the flag stays set, further losses add no more console errors, so repeated drops
        ' do not flood the console.
        If Not _consoleConnectionLossShown Then
            _consolePane.AppendError("Disconnected from Alverix Server.")
            _consoleConnectionLossShown = True
        End If
    End Sub
    ''' <summary>
    ''' Missing or blank values show "-". Blank role names are dropped, so roles "Admin", "" and
    ''' "Operator" give "Role: Admin, Operator", and no roles give "Role: -".
    ''' </summary>
    Private Sub UpdateTrayIdentityText()
        If TrayUsernameText IsNot Nothing Then
            Dim username = If(_permissions?.Username, String.Empty)
            TrayUsernameText.Text = If(String.IsNullOrWhiteSpace(username), "-", username)
        End If

        If TrayRoleText IsNot Nothing Then
            Dim roles = If(_permissions?.Roles, Enumerable.Empty(Of String)()).
                Where(Function(role) Not String.IsNullOrWhiteSpace(role)).
                ToList()
            TrayRoleText.Text = $"Role: {If(roles.Count = 0, "-", String.Join(", ", roles))}"
        End If
    End Sub
    ''' <summary>
    ''' Left-click opens the username's context menu anchored to the text; Handled stops the click
    ''' routing further.
    ''' </summary>
    Private Sub TrayUsernameText_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If TrayUsernameText?.ContextMenu IsNot Nothing Then
            TrayUsernameText.ContextMenu.PlacementTarget = TrayUsernameText
            TrayUsernameText.ContextMenu.IsOpen = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Both items are enabled only when the window's state is Authenticated and the connection
    ''' itself reports authenticated, checked fresh each time the menu opens.
    ''' </summary>
    Private Sub TrayUsernameContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        If TrayUsernameChangePasswordMenuItem IsNot Nothing Then
            TrayUsernameChangePasswordMenuItem.IsEnabled = _connectionState = StudioAdminConnectionState.Authenticated AndAlso
                                                           _adminConnection.IsAuthenticated
        End If

        If TrayUsernameLogoutMenuItem IsNot Nothing Then
            TrayUsernameLogoutMenuItem.IsEnabled = _connectionState = StudioAdminConnectionState.Authenticated AndAlso
                                                   _adminConnection.IsAuthenticated
        End If
    End Sub
    ''' <summary>
    ''' Settings are reloaded on each call, so changes to the hint delay or toggles apply the next
    ''' time this runs.
    ''' </summary>
    Private Sub UpdateConsoleIntellisenseAvailability()
        Dim settings = _settingsStore.Load()
        Dim connected = _connectionState = StudioAdminConnectionState.Authenticated AndAlso
                        _adminConnection.IsAuthenticated

        ' When the console may not be used, it is collapsed whether it is docked open or floating
        ' in its own window.
        If Not CanUseConsole() AndAlso (_consoleState <> ConsoleDockState.Collapsed OrElse _floatingConsoleWindow IsNot Nothing) Then
            ApplyConsoleState(ConsoleDockState.Collapsed)
        End If

        _consolePane.CommandHelpHintDelayMs = settings.ConsoleCommandHelpHintDelayMs
        ' Each feature needs its setting on, an authenticated connection and console permission;
        ' losing any one turns it off.
        _consolePane.CommandAutocompleteEnabled = settings.ConsoleCommandAutocompleteEnabled AndAlso
                                                  connected AndAlso
                                                  CanUseConsole()
        _consolePane.CommandHelpHintsEnabled = settings.ConsoleCommandHelpHintsEnabled AndAlso
                                               connected AndAlso
                                               CanUseConsole()
    End Sub
    ''' <summary>
    ''' The selection is captured before Clear removes the rows and is restored after the views
    ''' refresh.
    ''' </summary>
    Private Sub ApplyDeviceList(result As DeviceListResponseDto)
        Dim savedSelection = CaptureDeviceGridSelection()
        ' The flag is false while the collection is being rebuilt and becomes true only once the
        ' rows and device-window states are in place.
        _devicesLoadedFromServer = False
        _devices.Clear()
        AddDeviceRows(result)
        UpdateDeviceWindowStates(result)
        _devicesLoadedFromServer = True
        _deviceView.Refresh()
        _activeTaskView.Refresh()
        RestoreDeviceGridSelection(savedSelection)
        UpdateDeviceEmptyState()

        ' Only the workspace text for the rail currently shown is updated.
        If IsDeviceRailSelected() Then
            UpdateDeviceWorkspaceText()
        ElseIf IsTasksRailSelected() Then
            UpdateTasksWorkspaceText()
            UpdateActiveTasksEmptyState()
        End If
    End Sub
    ''' <summary>
    ''' Server devices are added first and enabled watched users are appended as extra grid rows; a
    ''' Nothing result yields watched-user rows only.
    ''' </summary>
    Private Sub AddDeviceRows(result As DeviceListResponseDto)
        For Each summary In If(result?.Devices, New List(Of DeviceSummaryDto)())
            _devices.Add(CreateGridDevice(summary))
        Next

        For Each user In _watchedUsers.Where(Function(item) item IsNot Nothing AndAlso item.IsEnabled)
            _devices.Add(CreateWatchedUserGridRow(user))
        Next
    End Sub
    ''' <summary>
    ''' Replaces the list with the enabled, non-null users from the response; a Nothing result
    ''' leaves it empty.
    ''' </summary>
    Private Sub ApplyWatchedUsers(result As WatchedUserListResponseDto)
        _watchedUsers.Clear()
        _watchedUsers.AddRange((If(result?.Users, New List(Of WatchedUserDto)())).
            Where(Function(user) user IsNot Nothing AndAlso user.IsEnabled))
    End Sub
    ''' <summary>
    ''' Merges in place rather than clearing, so existing row objects, and any selection or focus
    ''' bound to them, are kept across refreshes.
    ''' </summary>
    Private Sub ApplyActiveTasks(result As ActiveTasksListResponseDto)
        ' Remembers whether an earlier load had finished; on the first load the empty state and
        ' context menus are updated even when nothing changed.
        Dim restoreHiddenTasksLoaded = _activeTasksLoadedFromServer
        _activeTasksLoadedFromServer = False
        Dim incomingTasks = (If(result?.Tasks, New List(Of ActiveTaskDto)())).
            Where(Function(task) task IsNot Nothing).
            ToList()
        Dim incomingTaskKeys = New HashSet(Of String)(incomingTasks.Select(AddressOf GetActiveTaskDtoKey), StringComparer.OrdinalIgnoreCase)
        Dim itemsChanged = False
        Dim filterMembershipChanged = False

        ' The loop runs backwards so RemoveAt does not shift rows not yet visited. StudioLocal
        ' rows are kept whatever the incoming list holds.
        For index = _activeTasks.Count - 1 To 0 Step -1
            If IsStudioLocalTask(_activeTasks(index)) Then
                Continue For
            End If

            If Not incomingTaskKeys.Contains(GetActiveTaskRowKey(_activeTasks(index))) Then
                _activeTasks.RemoveAt(index)
                itemsChanged = True
            End If
        Next

        ' This pass adds missing tasks and moves existing ones toward the server's order. Insert
        ' is clamped, so with 2 rows held and incoming index 5 the row goes to position 2, the
        ' end.
        For index = 0 To incomingTasks.Count - 1
            Dim taskDto = incomingTasks(index)
            Dim key = GetActiveTaskDtoKey(taskDto)
            Dim existingTask = _activeTasks.FirstOrDefault(Function(task) String.Equals(GetActiveTaskRowKey(task), key, StringComparison.OrdinalIgnoreCase))

            If existingTask Is Nothing Then
                _activeTasks.Insert(Math.Min(index, _activeTasks.Count), ActiveTaskRow.FromDto(taskDto))
                itemsChanged = True
            Else
                ' A change of filter bucket, e.g. Active to Completed, changes which filtered
                ' views show the row and needs a refresh even if no item was added, removed or
                ' moved.
                Dim beforeBucket = GetActiveTaskFilterBucket(existingTask)
                If existingTask.UpdateFromDto(taskDto) AndAlso
                   Not String.Equals(beforeBucket, GetActiveTaskFilterBucket(existingTask), StringComparison.OrdinalIgnoreCase) Then
                    filterMembershipChanged = True
                End If

                Dim currentIndex = _activeTasks.IndexOf(existingTask)
                ' Rows are moved only when the target index exists; StudioLocal rows stay in the
                ' collection and can shift these positions.
                If currentIndex >= 0 AndAlso currentIndex <> index AndAlso index < _activeTasks.Count Then
                    _activeTasks.Move(currentIndex, index)
                    itemsChanged = True
                End If
            End If
        Next

        _activeTasksLoadedFromServer = True

        Dim viewChanged = itemsChanged OrElse filterMembershipChanged

        ' Selection and focus are captured by key before the views refresh and are restored
        ' afterwards against the rows then present.
        If viewChanged Then
            Dim previousDashboardKeys = CaptureActiveTaskSelection(ActiveTasksGrid)
            Dim previousPaneKeys = CaptureActiveTaskSelection(ActiveTasksPaneGrid)
            Dim hadDashboardFocus = HasActiveTaskGridFocus(ActiveTasksGrid)
            Dim hadPaneFocus = HasActiveTaskGridFocus(ActiveTasksPaneGrid)
            _activeTaskView.Refresh()
            _activeTaskPaneView.Refresh()
            RestoreActiveTaskSelection(ActiveTasksGrid, previousDashboardKeys)
            RestoreActiveTaskSelection(ActiveTasksPaneGrid, previousPaneKeys)
            RestoreActiveTaskGridFocus(ActiveTasksGrid, hadDashboardFocus)
            RestoreActiveTaskGridFocus(ActiveTasksPaneGrid, hadPaneFocus)
            UpdateActiveTasksEmptyState()
            UpdateActiveTasksContextMenuStates(Nothing)
        ElseIf Not restoreHiddenTasksLoaded Then
            UpdateActiveTasksEmptyState()
            UpdateActiveTasksContextMenuStates(Nothing)
        End If

        ' With no change in items or buckets, the pane view is still refreshed so updated values
        ' on existing rows are re-evaluated, with its selection preserved.
        If Not viewChanged Then
            Dim unchangedPaneKeys = CaptureActiveTaskSelection(ActiveTasksPaneGrid)
            _activeTaskPaneView.Refresh()
            RestoreActiveTaskSelection(ActiveTasksPaneGrid, unchangedPaneKeys)
            UpdateActiveTasksEmptyState()
        End If

        UpdateActiveTasksRefreshCadence()

        If IsTasksRailSelected() Then
            UpdateTasksWorkspaceText()
        End If
    End Sub
    ''' <summary>
    ''' A row counts as Studio-local when its Source is "StudioLocal", ignoring case.
    ''' </summary>
    Private Shared Function IsStudioLocalTask(row As ActiveTaskRow) As Boolean
        Return row IsNot Nothing AndAlso String.Equals(row.Source, "StudioLocal", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Replaces all rows, newest first by CreatedUtc, skipping null entries; a Nothing result
    ''' leaves the list empty.
    ''' </summary>
    Private Sub ApplyNotifications(result As NotificationListRecentResponseDto)
        _notifications.Clear()

        For Each notification In (If(result?.Notifications, New List(Of NotificationDto)())).
            Where(Function(item) item IsNot Nothing).
            OrderByDescending(Function(item) item.CreatedUtc)
            _notifications.Add(NotificationRow.FromDto(notification))
        Next

        UpdateNotificationsEmptyState()
    End Sub
    ''' <summary>
    ''' Notifications with no id are ignored. Known ids are updated in place and keep their
    ''' position, while new ones go to the top.
    ''' </summary>
    Private Sub AddOrUpdateNotification(notification As NotificationDto)
        If notification Is Nothing OrElse notification.NotificationId = Guid.Empty Then
            Return
        End If

        Dim existingNotification = _notifications.FirstOrDefault(Function(item) item.NotificationId = notification.NotificationId)

        If existingNotification IsNot Nothing Then
            existingNotification.UpdateFromDto(notification)
        Else
            _notifications.Insert(0, NotificationRow.FromDto(notification))

            ' Trims from the end, e.g. holding 100 rows plus 1 new gives 101 and the last row is
            ' removed.
            While _notifications.Count > 100
                _notifications.RemoveAt(_notifications.Count - 1)
            End While
        End If

        UpdateNotificationsEmptyState()
    End Sub
    ''' <summary>
    ''' Keys are case-insensitive; a Nothing grid yields an empty set, which makes the matching
    ''' restore a no-op.
    ''' </summary>
    Private Shared Function CaptureActiveTaskSelection(grid As DataGrid) As HashSet(Of String)
        Dim selectedKeys = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If grid Is Nothing Then
            Return selectedKeys
        End If

        For Each row In grid.SelectedItems.OfType(Of ActiveTaskRow)()
            selectedKeys.Add(GetActiveTaskRowKey(row))
        Next

        Return selectedKeys
    End Function
    ''' <summary>
    ''' Only rows still in the grid's items are reselected; keys whose rows are gone are dropped.
    ''' </summary>
    Private Shared Sub RestoreActiveTaskSelection(grid As DataGrid, selectedKeys As HashSet(Of String))
        If grid Is Nothing OrElse selectedKeys Is Nothing Then
            Return
        End If

        Dim rowsToSelect = grid.Items.OfType(Of ActiveTaskRow)().
                           Where(Function(row) selectedKeys.Contains(GetActiveTaskRowKey(row))).
                           ToList()

        grid.SelectedItems.Clear()

        For Each row In rowsToSelect
            grid.SelectedItems.Add(row)
        Next
    End Sub
    ''' <summary>
    ''' Focus inside the grid, such as on a cell or editor, counts as well as focus on the grid
    ''' itself.
    ''' </summary>
    Private Shared Function HasActiveTaskGridFocus(grid As DataGrid) As Boolean
        Return grid IsNot Nothing AndAlso
               (grid.IsKeyboardFocused OrElse grid.IsKeyboardFocusWithin)
    End Function
    ''' <summary>
    ''' Focus is set later at Input priority, after the refresh has been processed, and visibility
    ''' is checked again because the grid may have been hidden by then.
    ''' </summary>
    Private Sub RestoreActiveTaskGridFocus(grid As DataGrid, hadFocus As Boolean)
        If grid Is Nothing OrElse Not hadFocus OrElse Not grid.IsVisible Then
            Return
        End If

        Dispatcher.BeginInvoke(
                New Action(Sub()
                               If grid.IsVisible Then
                                   grid.Focus()
                               End If
                           End Sub),
                System.Windows.Threading.DispatcherPriority.Input)
    End Sub
    ''' <summary>
    ''' Builds "Source:TaskId", e.g. source "Agent" and id "42" give "Agent:42"; missing parts
    ''' become empty. It must match GetActiveTaskRowKey so incoming tasks find their rows.
    ''' </summary>
    Private Shared Function GetActiveTaskDtoKey(task As ActiveTaskDto) As String
        Dim taskId = task?.TaskId
        Dim source = task?.Source
        Return $"{If(source, String.Empty)}:{If(taskId, String.Empty)}"
    End Function
    Private Shared Function GetActiveTaskRowKey(row As ActiveTaskRow) As String
        Return $"{If(row?.Source, String.Empty)}:{If(row?.TaskId, String.Empty)}"
    End Function
    ''' <summary>
    ''' Checks run in order, so a row that is both failed and completed counts as "Failed", and
    ''' waiting beats both.
    ''' </summary>
    Private Shared Function GetActiveTaskFilterBucket(row As ActiveTaskRow) As String
        If row Is Nothing Then
            Return "Other"
        End If

        If row.IsWaiting Then Return "Waiting"
        If row.IsFailed Then Return "Failed"
        If row.IsCompleted Then Return "Completed"
        If row.IsActive Then Return "Active"
        Return "Other"
    End Function
    Private Sub UploadService_UploadActivityChanged(sender As Object, e As EventArgs)
        RefreshActiveTasksIfConnectedSafe()
    End Sub
    ''' <summary>
    ''' Calls from other threads are re-posted to the dispatcher. While a refresh is in flight,
    ''' requests only set the pending flag instead of starting another.
    ''' </summary>
    Private Sub RefreshActiveTasksIfConnectedSafe()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf RefreshActiveTasksIfConnectedSafe))
            Return
        End If

        If _activeTasksRefreshInFlight Then
            _activeTasksRefreshPending = True
            Return
        End If

        RefreshActiveTasksIfConnectedAsync()
    End Sub
    ''' <summary>
    ''' The command text is trimmed and a Nothing value is treated as empty before the names are
    ''' compared.
    ''' </summary>
    Private Shared Function ShouldRefreshActiveTasksAfterConsoleCommand(commandText As String) As Boolean
        Dim command As String = If(commandText, String.Empty).Trim()

        Return IsCommandNameMatch(command, "file.send") _
          OrElse IsCommandNameMatch(command, "file.transfers") _
          OrElse IsCommandNameMatch(command, "file.transfers.clear") _
          OrElse IsCommandNameMatch(command, "device.windowsupdate.scan") _
          OrElse IsCommandNameMatch(command, "group.windowsupdate.scan") _
          OrElse IsCommandNameMatch(command, "device.windowsupdate.install") _
          OrElse IsCommandNameMatch(command, "group.windowsupdate.install") _
          OrElse IsCommandNameMatch(command, "device.update.scan") _
          OrElse IsCommandNameMatch(command, "group.update.scan") _
          OrElse IsCommandNameMatch(command, "device.update.install") _
          OrElse IsCommandNameMatch(command, "group.update.install")
    End Function
    ''' <summary>
    ''' Does nothing when no device windows are open. Windows whose device is absent from the
    ''' response keep their last known state.
    ''' </summary>
    Private Sub UpdateDeviceWindowStates(result As DeviceListResponseDto)
        If result Is Nothing OrElse result.Devices Is Nothing OrElse _deviceWindows.Count = 0 Then
            Return
        End If

        Dim stateByDeviceId = result.Devices.
            Where(Function(device) device IsNot Nothing).
            ToDictionary(Function(device) device.DeviceId, Function(device) GetStudioDeviceStatus(device))

        ' The loop runs over a snapshot copy of the open windows rather than the live collection.
        For Each deviceWindow In _deviceWindows.ToList()
            Dim state As String = Nothing

            If stateByDeviceId.TryGetValue(deviceWindow.DeviceId, state) Then
                deviceWindow.UpdateKnownState(state)
            End If
        Next
    End Sub
End Class
End Namespace
