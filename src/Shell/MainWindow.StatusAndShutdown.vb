' Derives the status-bar text and the empty-state placeholders for each rail section, and tears
' the window down when it closes. UpdateStatus checks the rail selections in a fixed order and
' takes the first match. It writes StatusText and then calls the empty-state helper for Tasks,
' Scan, Monitor or the device grid; Dashboard, Deployments and Security Posture get only a text.
' The helpers read counts from grids and collections shared with the rest of the class, and return
' early while needed controls are still Nothing. On close, hooks, handlers and timers are detached
' before other windows close and cancellation sources are cancelled, with the base OnClosed called
' last.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Models
Imports System.Runtime.CompilerServices
Imports TextBox = System.Windows.Controls.TextBox
Imports System.Windows.Automation
Imports Microsoft.Win32
Imports WpfTextBox = System.Windows.Controls.TextBox
Imports System.Net.Http

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Shared Function GetStudioVersion() As String
        Dim informationalVersion = Assembly.GetExecutingAssembly().GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion
        If Not String.IsNullOrWhiteSpace(informationalVersion) Then
            Return informationalVersion.Trim()
        End If

        Dim assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version
        Return If(assemblyVersion Is Nothing, "unknown", assemblyVersion.ToString())
    End Function

    ''' <summary>
    ''' Each branch returns, so if several rail predicates were true the earliest one wins; the
    ''' device-grid text is used only when none of the listed rails is selected.
    ''' </summary>
    Private Sub UpdateStatus()
        If IsDashboardRailSelected() Then
            StatusText.Text = If(IsAdminAuthenticated(), "Dashboard selected.", "Connect and sign in to Alverix Server to load the Dashboard.")
            Return
        End If

        If IsTasksRailSelected() Then
            StatusText.Text = $"{ActiveTasksGrid.Items.Count} task item(s) visible."
            UpdateActiveTasksEmptyState()
            Return
        End If

        If IsScanRailSelected() Then
            StatusText.Text = $"{_scanResults.Count} responsive scan result(s)."
            UpdateScanEmptyState()
            Return
        End If

        If IsMonitorRailSelected() Then
            ' Loading is checked before loaded, so during a reload after a successful load the
            ' loading message shows until _isLoadingMonitor clears.
            If _isLoadingMonitor Then
                StatusText.Text = "Loading monitor targets from Alverix Server..."
            ElseIf _monitorLoadedFromServer Then
                StatusText.Text = $"{_monitorTargetRows.Count} monitor target(s) loaded from Alverix Server."
            Else
                StatusText.Text = "Connect and sign in to Alverix Server to load Monitor."
            End If
            UpdateMonitorEmptyState()
            Return
        End If

        If IsDeploymentsRailSelected() Then
            StatusText.Text = If(IsAdminAuthenticated(), "Deployments selected.", "Connect and sign in to Alverix Server to load Deployments.")
            Return
        End If

        If IsSecurityPostureRailSelected() Then
            StatusText.Text = If(IsAdminAuthenticated(), "Security Posture selected.", "Connect and sign in to Alverix Server to load Security Posture.")
            Return
        End If

        Dim visibleCount = DeviceGrid.Items.Count
        ' With no scope selected, 12 visible rows and a search box holding "  web ", the text is:
        ' 12 device(s) in All Devices matching "web".
        Dim scopeName = If(_selectedScope?.Name, "All Devices")
        Dim searchText = SearchBox.Text.Trim()
        ' An empty or blank search adds nothing, giving "12 device(s) in All Devices.".
        Dim filterText = If(searchText.Length = 0, "", $" matching ""{searchText}""")
        StatusText.Text = $"{visibleCount} device(s) in {scopeName}{filterText}."
        UpdateDeviceEmptyState()
    End Sub

    Private Sub UpdateDeviceEmptyState()
        ' Returns without changes when the text or grid control does not exist yet.
        If DeviceEmptyStateText Is Nothing OrElse DeviceGrid Is Nothing Then
            Return
        End If

        DeviceEmptyStateText.Visibility = If(DeviceGrid.Items.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub UpdateActiveTasksEmptyState()
        If ActiveTasksGrid Is Nothing Then
            Return
        End If

        ' The main grid and the pane grid are counted separately, so each placeholder reflects its
        ' own list.
        Dim hasVisibleTasks = ActiveTasksGrid.Items.Count > 0
        Dim hasPaneTasks = ActiveTasksPaneGrid IsNot Nothing AndAlso ActiveTasksPaneGrid.Items.Count > 0
        Dim filterText = GetActiveTaskFilterText()
        ' The case-insensitive match against WatchedFilterAll separates "no tasks at all" from
        ' "tasks hidden by a filter".
        Dim message = If(String.Equals(filterText, WatchedFilterAll, StringComparison.OrdinalIgnoreCase), "No tasks", "No matching tasks")

        If ActiveTasksEmptyStateText IsNot Nothing Then
            ActiveTasksEmptyStateText.Text = message
            ActiveTasksEmptyStateText.Visibility = If(hasVisibleTasks, Visibility.Collapsed, Visibility.Visible)
        End If

        If ActiveTasksPaneEmptyStateText IsNot Nothing Then
            ActiveTasksPaneEmptyStateText.Text = "No active tasks"
            ActiveTasksPaneEmptyStateText.Visibility = If(hasPaneTasks, Visibility.Collapsed, Visibility.Visible)
        End If
    End Sub

    Private Sub UpdateMonitorEmptyState()
        If MonitorEmptyStatePanel Is Nothing OrElse MonitorTargetsGrid Is Nothing Then
            Return
        End If

        ' The total comes from the backing rows and the visible count from the grid. With 5 rows
        ' all filtered out, the counter reads "Showing 0 of 5 monitors" and the no-match title is
        ' used.
        Dim totalCount = _monitorTargetRows.Count
        Dim visibleCount = MonitorTargetsGrid.Items.Count
        MonitorEmptyStatePanel.Visibility = If(visibleCount = 0, Visibility.Visible, Visibility.Collapsed)

        If MonitorFilteredCountText IsNot Nothing Then
            MonitorFilteredCountText.Text = $"Showing {visibleCount} of {totalCount} monitors"
        End If

        If MonitorEmptyStateTitleText IsNot Nothing AndAlso MonitorEmptyStateBodyText IsNot Nothing Then
            If totalCount = 0 Then
                MonitorEmptyStateTitleText.Text = "No monitors configured"
                MonitorEmptyStateBodyText.Text = "Add a monitor to start tracking device and service health."
            Else
                MonitorEmptyStateTitleText.Text = "No monitors match the current filters"
                MonitorEmptyStateBodyText.Text = "Adjust the search or filters to show more monitor targets."
            End If
        End If
    End Sub

    Private Sub UpdateNotificationsEmptyState()
        If NotificationsList Is Nothing Then
            Return
        End If

        Dim totalCount = _notifications.Count
        ' Nothing entries are excluded from the unread count but still counted in totalCount.
        Dim unreadCount = Enumerable.Count(_notifications, Function(item) item IsNot Nothing AndAlso Not item.IsRead)

        If NotificationsEmptyStateText IsNot Nothing Then
            NotificationsEmptyStateText.Visibility = If(totalCount = 0, Visibility.Visible, Visibility.Collapsed)
        End If

        If NotificationsSummaryText IsNot Nothing Then
            ' Priority is none, then unread, then total, so 4 notifications with 0 unread show "4
            ' recent".
            If totalCount = 0 Then
                NotificationsSummaryText.Text = "No notifications"
            ElseIf unreadCount > 0 Then
                NotificationsSummaryText.Text = $"{unreadCount} unread"
            Else
                NotificationsSummaryText.Text = $"{totalCount} recent"
            End If
        End If

        If NotificationsCollapsedSummaryText IsNot Nothing Then
            NotificationsCollapsedSummaryText.Text = $"{unreadCount} unread"
        End If

        ' Both bulk actions need something to act on and an authenticated admin connection.
        If NotificationsMarkAllReadButton IsNot Nothing Then
            NotificationsMarkAllReadButton.IsEnabled = unreadCount > 0 AndAlso _connectionState = StudioAdminConnectionState.Authenticated
        End If

        If NotificationsClearAllButton IsNot Nothing Then
            NotificationsClearAllButton.IsEnabled = totalCount > 0 AndAlso _connectionState = StudioAdminConnectionState.Authenticated
        End If
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        ' Set before any teardown starts.
        _isClosing = True
        If _mainWindowHwndSource IsNot Nothing Then
            ' Removing the hook stops native window messages from reaching MainWindow_WndProc
            ' after close.
            _mainWindowHwndSource.RemoveHook(AddressOf MainWindow_WndProc)
            _mainWindowHwndSource = Nothing
        End If

        DetachConsoleFromHosts()
        DetachActiveTasksFloatingWindow()
        ' SystemEvents is static, so its event would keep referencing this window until the
        ' handler is removed.
        RemoveHandler SystemEvents.UserPreferenceChanged, AddressOf SystemEvents_UserPreferenceChanged
        ' Each timer is stopped, unhooked and set to Nothing so no Tick runs against a closed
        ' window; the same three steps repeat for every timer below.
        If _deviceGridScrollbarRestoreTimer IsNot Nothing Then
            _deviceGridScrollbarRestoreTimer.Stop()
            RemoveHandler _deviceGridScrollbarRestoreTimer.Tick, AddressOf DeviceGridScrollbarRestoreTimer_Tick
            _deviceGridScrollbarRestoreTimer = Nothing
        End If
        If _deviceGridColumnSaveTimer IsNot Nothing Then
            _deviceGridColumnSaveTimer.Stop()
            RemoveHandler _deviceGridColumnSaveTimer.Tick, AddressOf DeviceGridColumnSaveTimer_Tick
            _deviceGridColumnSaveTimer = Nothing
        End If
        If _activeTasksLiveRefreshTimer IsNot Nothing Then
            _activeTasksLiveRefreshTimer.Stop()
            RemoveHandler _activeTasksLiveRefreshTimer.Tick, AddressOf ActiveTasksLiveRefreshTimer_Tick
            _activeTasksLiveRefreshTimer = Nothing
        End If
        If _monitorAutoRefreshTimer IsNot Nothing Then
            _monitorAutoRefreshTimer.Stop()
            RemoveHandler _monitorAutoRefreshTimer.Tick, AddressOf MonitorAutoRefreshTimer_Tick
            _monitorAutoRefreshTimer = Nothing
        End If
        If _dashboardAutoRefreshTimer IsNot Nothing Then
            _dashboardAutoRefreshTimer.Stop()
            RemoveHandler _dashboardAutoRefreshTimer.Tick, AddressOf DashboardAutoRefreshTimer_Tick
            _dashboardAutoRefreshTimer = Nothing
        End If
        If _scanUiFlushTimer IsNot Nothing Then
            _scanUiFlushTimer.Stop()
            RemoveHandler _scanUiFlushTimer.Tick, AddressOf ScanUiFlushTimer_Tick
            _scanUiFlushTimer = Nothing
        End If
        ' Device and package-editor windows are closed through their own helpers first, then any
        ' other window still open in the application.
        CloseDeviceWindows()
        ClosePackageEditorWindows()
        CloseRemainingAuxiliaryWindows()
        StopAutoRefresh()
        StopAsyncNotificationPolling()
        ' The scan source is cancelled and disposed only if one exists, and is cleared afterwards.
        If _scanCancellation IsNot Nothing Then
            _scanCancellation.Cancel()
            _scanCancellation.Dispose()
            _scanCancellation = Nothing
        End If
        ' The connection cancellation source and admin connection are used without a Nothing
        ' check, so both must exist by the time the window closes.
        _connectionCancellation.Cancel()
        _connectionCancellation.Dispose()
        _adminConnection.Dispose()
        MyBase.OnClosed(e)
    End Sub

    Private Sub CloseRemainingAuxiliaryWindows()
        Dim app = System.Windows.Application.Current
        If app Is Nothing Then
            Return
        End If

        ' ToList takes a snapshot, because closing windows changes Application.Windows during the
        ' loop. This window is skipped so it is not closed again from inside its own OnClosed.
        For Each openWindow In app.Windows.OfType(Of Window)().ToList()
            If openWindow Is Nothing OrElse ReferenceEquals(openWindow, Me) Then
                Continue For
            End If

            ' An InvalidOperationException from Close is ignored so the remaining windows are
            ' still closed.
            Try
                openWindow.Close()
            Catch ex As InvalidOperationException

            End Try
        Next
    End Sub

    Private Sub ClosePackageEditorWindows()
        ' Iterating a snapshot keeps the loop valid if closing an editor changes the collection.
        ' The Clear afterwards drops every remaining reference, even for editors whose Close
        ' threw.
        For Each editor In _packageEditorWindows.ToList()
            Try
                editor.Close()
            Catch ex As InvalidOperationException

            End Try
        Next

        _packageEditorWindows.Clear()
    End Sub

End Class
End Namespace
