' Drives the monitor grid in the main window and the switching between workspaces. Selection,
' permissions, connection state and the loading and open-editor flags set which context menu items
' and alert buttons are visible or enabled. Each row's check history becomes a small sparkline,
' column clicks sort through a comparer on the list view, and a details window can be opened for
' one row. The sort handler writes _monitorSortKey and _monitorSortAscending, which
' ApplyMonitorSort and the header arrows read back. _scopeHiddenForFullWidthModule pairs each hide
' of the scope pane with one restore, and the scan target box is filled from saved settings or the
' first active local subnet.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json.Nodes
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports QRCoder

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Brings the alert panel in line with its toggle. The two acknowledge buttons appear only
    ''' while the panel is expanded and the user holds either permission. Alert states are refreshed
    ''' last so their enabled flags match the new layout. UpdateMonitorActionStates sets the same
    ''' two buttons from permission alone, so whichever of the two methods runs last decides their
    ''' visibility.
    ''' </summary>
    Private Sub UpdateMonitorAlertsPanelState()
        If MonitorAlertsToggle Is Nothing Then
            Return
        End If

        ' An indeterminate (null) IsChecked counts as collapsed.
        Dim expanded As Boolean = MonitorAlertsToggle.IsChecked.GetValueOrDefault(False)
        MonitorAlertsToggle.Content = If(expanded, MonitorCollapsedTriangle, MonitorExpandedTriangle)
        MonitorAlertsToggle.ToolTip = If(expanded, "Collapse monitor alerts", "Expand monitor alerts")

        If MonitorAlertsContent IsNot Nothing Then
            MonitorAlertsContent.Visibility = If(expanded, Visibility.Visible, Visibility.Collapsed)
        End If
        If MonitorAlertAcknowledgeSelectedButton IsNot Nothing Then
            MonitorAlertAcknowledgeSelectedButton.Visibility = If(expanded AndAlso HasAnyPermission("monitor.acknowledge", "monitor.manage"), Visibility.Visible, Visibility.Collapsed)
        End If
        If MonitorAlertAcknowledgeAllButton IsNot Nothing Then
            MonitorAlertAcknowledgeAllButton.Visibility = If(expanded AndAlso HasAnyPermission("monitor.acknowledge", "monitor.manage"), Visibility.Visible, Visibility.Collapsed)
        End If

        UpdateMonitorAlertStates()
    End Sub

    ''' <summary>
    ''' Sets TrendPoints, HasTrendData and TrendPlaceholderText together, so the row shows either a
    ''' line or one message. Null history is treated as empty. Example: five points, two of them
    ''' failed, leaves three usable samples, which are drawn as a sparkline.
    ''' </summary>
    Private Shared Sub ApplyMonitorHistory(row As MonitorTargetRow,
                                           history As MonitorGetHistoryResponseDto)
        If row Is Nothing Then
            Return
        End If

        Dim points = If(history?.Points, New List(Of MonitorHistoryPointDto)())
        If points.Count = 0 Then
            row.TrendPoints = New PointCollection()
            row.HasTrendData = False
            row.TrendPlaceholderText = "No data yet"
            Return
        End If

        ' Keeps successful samples that have a response time and takes the newest
        ' MonitorSparklineHistoryLimit of them by CheckedUtc. It then re-sorts them oldest first
        ' so that x grows with time.
        Dim responsePoints = points.
                             Where(Function(point) point IsNot Nothing AndAlso point.Success AndAlso point.ResponseTimeMs.HasValue).
                             OrderByDescending(Function(point) point.CheckedUtc).
                             Take(MonitorSparklineHistoryLimit).
                             OrderBy(Function(point) point.CheckedUtc).
                             ToList()
        If responsePoints.Count = 0 Then
            row.TrendPoints = New PointCollection()
            row.HasTrendData = False
            row.TrendPlaceholderText = "No response data"
            Return
        End If

        ' A single sample cannot form a line, so the row gets a message instead of one point.
        If responsePoints.Count = 1 Then
            row.TrendPoints = New PointCollection()
            row.HasTrendData = False
            row.TrendPlaceholderText = "Need more data"
            Return
        End If

        row.TrendPoints = CreateMonitorSparklinePoints(responsePoints)
        ' This is checked again here because CreateMonitorSparklinePoints returns an empty
        ' collection when it gets fewer than two samples.
        row.HasTrendData = row.TrendPoints.Count >= 2
        row.TrendPlaceholderText = If(row.HasTrendData, String.Empty, "Need more data")
    End Sub

    ''' <summary>
    ''' Maps samples onto a band 120 units wide, with x spread evenly by index and y running from 22
    ''' at the minimum to 8 at the maximum, so slower responses draw higher. Example: values 100,
    ''' 150 and 200 give min 100 and range 100. That yields x = 0, 60, 120 and y = 22, 15, 8.
    ''' </summary>
    Private Shared Function CreateMonitorSparklinePoints(samples As IReadOnlyList(Of MonitorHistoryPointDto)) As PointCollection
        Dim points As New PointCollection()
        If samples Is Nothing OrElse samples.Count < 2 Then
            Return points
        End If

        ' Negative response times are clamped to zero and missing ones become zero, although
        ' ApplyMonitorHistory has already filtered out the missing ones.
        Dim values = samples.
                     Select(Function(sample) Math.Max(0, sample.ResponseTimeMs.GetValueOrDefault(0))).
                     ToList()
        Dim minimum = values.Min()
        Dim maximum = values.Max()
        ' A range of at least 1 avoids dividing by zero when every value is equal.
        Dim range = Math.Max(1, maximum - minimum)
        ' Guards the divisor; with two or more samples this is simply Count - 1.
        Dim denominator = Math.Max(1, samples.Count - 1)
        For index = 0 To samples.Count - 1
            Dim x = CDbl(index) / CDbl(denominator) * 120.0R
            Dim normalized = CDbl(values(index) - minimum) / CDbl(range)
            Dim y = 22.0R - (normalized * 14.0R)
            ' When all values are equal, the line is drawn flat at mid-height (15) instead of
            ' along the bottom edge.
            If minimum = maximum Then
                y = 15.0R
            End If

            points.Add(New Point(x, y))
        Next

        Return points
    End Function

    Private Sub MonitorDetailsButton_Click(sender As Object, e As RoutedEventArgs)
        OpenSelectedMonitorDetails()
    End Sub

    ''' <summary>
    ''' Example: ("Paused", 3, 4, 1) gives "Paused 3 of 4 monitor(s). 1 failed.". A failed count of
    ''' zero or less drops the second sentence.
    ''' </summary>
    Private Shared Function FormatBulkActionStatus(action As String,
                                                   succeeded As Integer,
                                                   total As Integer,
                                                   failed As Integer) As String
        If failed <= 0 Then
            Return $"{action} {succeeded} of {total} monitor(s)."
        End If

        Return $"{action} {succeeded} of {total} monitor(s). {failed} failed."
    End Function

    ''' <summary>
    ''' Copies the listed settings from the current monitor and changes only IsEnabled. A pause or
    ''' resume request therefore resends the monitor's other values unchanged. A null monitor gives
    ''' a null mutation.
    ''' </summary>
    Private Shared Function BuildMonitorMutation(monitor As MonitorTargetDto,
                                                 isEnabled As Boolean) As MonitorTargetMutationDto
        If monitor Is Nothing Then
            Return Nothing
        End If

        Return New MonitorTargetMutationDto() With {
            .Name = monitor.Name,
            .TargetHost = monitor.TargetHost,
            .CheckType = monitor.CheckType,
            .TargetType = monitor.TargetType,
            .MonitorKind = monitor.MonitorKind,
            .Port = monitor.Port,
            .IntervalSeconds = monitor.IntervalSeconds,
            .TimeoutMilliseconds = monitor.TimeoutMilliseconds,
            .WarningThresholdMs = monitor.WarningThresholdMs,
            .DownAfterFailures = monitor.DownAfterFailures,
            .IsEnabled = isEnabled,
            .LinkedDeviceId = monitor.LinkedDeviceId
        }
    End Function

    Private Sub MonitorTargetsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateMonitorActionStates()
    End Sub

    Private Sub MonitorAlertsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateMonitorAlertStates()
    End Sub

    Private Sub MonitorAlertsToggle_Changed(sender As Object, e As RoutedEventArgs)
        UpdateMonitorAlertsPanelState()
    End Sub

    ''' <summary>
    ''' Takes over sorting from the DataGrid. Setting e.Handled stops the built-in sort so that the
    ''' custom comparer alone orders the rows. Columns with no SortMemberPath return before Handled
    ''' is set, which leaves them to the grid's default behaviour.
    ''' </summary>
    Private Sub MonitorTargetsGrid_Sorting(sender As Object, e As DataGridSortingEventArgs)
        If e.Column Is Nothing Then
            Return
        End If

        Dim sortPath = If(e.Column.SortMemberPath, String.Empty)
        If String.IsNullOrWhiteSpace(sortPath) Then
            Return
        End If

        e.Handled = True
        ' Clicking the active column again (case-insensitive) flips the direction, and a new
        ' column starts ascending.
        If String.Equals(_monitorSortKey, sortPath, StringComparison.OrdinalIgnoreCase) Then
            _monitorSortAscending = Not _monitorSortAscending
        Else
            _monitorSortKey = sortPath
            _monitorSortAscending = True
        End If

        ApplyMonitorSort()
    End Sub

    ''' <summary>
    ''' Walks up from the clicked element to its DataGridRow. Double-clicks on headers or on empty
    ''' space find no row and are ignored.
    ''' </summary>
    Private Sub MonitorTargetsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then
            Return
        End If

        Dim monitorRow = TryCast(row.Item, MonitorTargetRow)
        If monitorRow Is Nothing Then
            Return
        End If

        OpenMonitorDetails(monitorRow)
    End Sub

    ''' <summary>
    ''' Details open only when exactly one row is selected. With zero or several, the status bar
    ''' explains why.
    ''' </summary>
    Private Sub OpenSelectedMonitorDetails()
        Dim monitorRow = GetSingleSelectedMonitorRow()
        If monitorRow Is Nothing Then
            StatusText.Text = "Select one monitor before opening details."
            Return
        End If

        OpenMonitorDetails(monitorRow)
    End Sub

    ''' <summary>
    ''' Needs an authenticated session. The window is modeless, owned by and centred on the main
    ''' window, and is given the connection's cancellation token and whether the user may manage
    ''' monitors. Callers pass a non-null row.
    ''' </summary>
    Private Sub OpenMonitorDetails(row As MonitorTargetRow)
        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, "Monitor Details", "Connect and sign in to Alverix Server before viewing monitor details.")
            Return
        End If

        Dim detailWindow As New MonitorDetailWindow(_adminConnection,
                                                    row.MonitorId,
                                                    row.Name,
                                                    _connectionCancellation.Token,
                                                    HasAnyPermission("monitor.manage")) With {
            .Owner = Me,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }
        detailWindow.Show()
        StatusText.Text = $"Opened monitor details for {row.Name}."
    End Sub

    ''' <summary>
    ''' Keeps only selected rows that are still in the grid's current items, so rows that have left
    ''' the view are not acted on. Before the grid exists, this returns an empty list.
    ''' </summary>
    Private Function GetSelectedMonitorRows() As List(Of MonitorTargetRow)
        If MonitorTargetsGrid Is Nothing Then
            Return New List(Of MonitorTargetRow)()
        End If

        Return MonitorTargetsGrid.SelectedItems.OfType(Of MonitorTargetRow)().
                                  Where(Function(row) row IsNot Nothing AndAlso MonitorTargetsGrid.Items.Contains(row)).
                                  ToList()
    End Function

    Private Function GetSingleSelectedMonitorRow() As MonitorTargetRow
        Dim selectedRows = GetSelectedMonitorRows()
        If selectedRows.Count <> 1 Then
            Return Nothing
        End If

        Return selectedRows(0)
    End Function

    ''' <summary>
    ''' Setting CustomSort on the ListCollectionView re-sorts it with MonitorTargetRowComparer. The
    ''' header arrows and the empty-state display are then refreshed. Nothing happens if
    ''' _monitorView is not a ListCollectionView.
    ''' </summary>
    Private Sub ApplyMonitorSort()
        Dim collectionView = TryCast(_monitorView, ListCollectionView)
        If collectionView Is Nothing Then
            Return
        End If

        collectionView.CustomSort = New MonitorTargetRowComparer(_monitorSortKey, _monitorSortAscending)
        UpdateMonitorSortIndicators()
        UpdateMonitorEmptyState()
    End Sub

    ''' <summary>
    ''' Clears every column's arrow first, then marks the column whose SortMemberPath matches the
    ''' key. If no column matches, no arrow is shown.
    ''' </summary>
    Private Sub UpdateMonitorSortIndicators()
        If MonitorTargetsGrid Is Nothing Then
            Return
        End If

        For Each dataGridColumn As DataGridColumn In MonitorTargetsGrid.Columns
            dataGridColumn.SortDirection = Nothing
        Next

        Dim activeColumn = MonitorTargetsGrid.Columns.
                           FirstOrDefault(Function(column) String.Equals(column.SortMemberPath, _monitorSortKey, StringComparison.OrdinalIgnoreCase))
        If activeColumn IsNot Nothing Then
            activeColumn.SortDirection = If(_monitorSortAscending,
                                            ListSortDirection.Ascending,
                                            ListSortDirection.Descending)
        End If
    End Sub

    ''' <summary>
    ''' adminReady requires an authenticated session, no monitor load in progress and no monitor
    ''' editors open. Edit, Delete, Pause and Resume are hidden, not just disabled, when
    ''' unavailable. Add stays visible to managers but is disabled while not ready, and Details and
    ''' Refresh are only enabled or disabled.
    ''' </summary>
    Private Sub UpdateMonitorActionStates()
        If MonitorTargetsGrid Is Nothing Then
            Return
        End If

        Dim adminReady = IsAdminAuthenticated() AndAlso Not _isLoadingMonitor AndAlso _monitorEditorOpenCount = 0
        Dim canManageMonitors = HasAnyPermission("monitor.manage")
        Dim canAcknowledgeAlerts = HasAnyPermission("monitor.acknowledge", "monitor.manage")
        Dim selectedRows = GetSelectedMonitorRows()
        Dim selectedCount = selectedRows.Count
        Dim hasSelection = selectedCount > 0
        Dim hasSingleSelection = selectedCount = 1
        Dim hasEnabledSelection = selectedRows.Any(Function(row) row.IsEnabled)
        Dim hasDisabledSelection = selectedRows.Any(Function(row) Not row.IsEnabled)
        ' True even when nothing is selected, but canPause also needs hasEnabledSelection, so
        ' Pause effectively needs at least one enabled row. Resume needs every selected row to be
        ' disabled. Example: one enabled and one paused row allows Pause but not Resume.
        Dim canPauseSelection = hasEnabledSelection OrElse Not hasDisabledSelection
        Dim canResumeSelection = hasDisabledSelection AndAlso Not hasEnabledSelection
        Dim canAdd = adminReady AndAlso canManageMonitors
        Dim canViewDetails = adminReady AndAlso hasSingleSelection
        Dim canEdit = adminReady AndAlso canManageMonitors AndAlso hasSingleSelection
        Dim canDelete = adminReady AndAlso canManageMonitors AndAlso hasSelection
        Dim canPause = adminReady AndAlso canManageMonitors AndAlso canPauseSelection AndAlso hasEnabledSelection
        Dim canResume = adminReady AndAlso canManageMonitors AndAlso canResumeSelection AndAlso hasDisabledSelection

        If MonitorContextDetailsMenuItem IsNot Nothing Then
            MonitorContextDetailsMenuItem.IsEnabled = canViewDetails
        End If

        If MonitorContextAddMenuItem IsNot Nothing Then
            MonitorContextAddMenuItem.Visibility = If(canManageMonitors, Visibility.Visible, Visibility.Collapsed)
            MonitorContextAddMenuItem.IsEnabled = canAdd
        End If

        If MonitorContextEditMenuItem IsNot Nothing Then
            MonitorContextEditMenuItem.Visibility = If(canManageMonitors AndAlso canEdit, Visibility.Visible, Visibility.Collapsed)
            MonitorContextEditMenuItem.IsEnabled = canEdit
        End If

        If MonitorContextDeleteMenuItem IsNot Nothing Then
            MonitorContextDeleteMenuItem.Visibility = If(canManageMonitors AndAlso canDelete, Visibility.Visible, Visibility.Collapsed)
            MonitorContextDeleteMenuItem.IsEnabled = canDelete
        End If

        If MonitorContextPauseMenuItem IsNot Nothing Then
            MonitorContextPauseMenuItem.Visibility = If(canManageMonitors AndAlso canPause, Visibility.Visible, Visibility.Collapsed)
            MonitorContextPauseMenuItem.IsEnabled = canPause
        End If

        If MonitorContextResumeMenuItem IsNot Nothing Then
            MonitorContextResumeMenuItem.Visibility = If(canManageMonitors AndAlso canResume, Visibility.Visible, Visibility.Collapsed)
            MonitorContextResumeMenuItem.IsEnabled = canResume
        End If

        If MonitorContextRefreshMenuItem IsNot Nothing Then
            MonitorContextRefreshMenuItem.IsEnabled = adminReady
        End If

        ' Must run after the item visibilities above, because the separators are derived from
        ' them.
        UpdateMonitorContextMenuSeparators()

        ' Permission alone decides here, which overrides the expanded-panel rule applied in
        ' UpdateMonitorAlertsPanelState.
        If MonitorAlertAcknowledgeSelectedButton IsNot Nothing Then
            MonitorAlertAcknowledgeSelectedButton.Visibility = If(canAcknowledgeAlerts, Visibility.Visible, Visibility.Collapsed)
        End If
        If MonitorAlertAcknowledgeAllButton IsNot Nothing Then
            MonitorAlertAcknowledgeAllButton.Visibility = If(canAcknowledgeAlerts, Visibility.Visible, Visibility.Collapsed)
        End If
        UpdateMonitorAlertStates()
    End Sub

    Private Sub MonitorTargetsContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdateMonitorActionStates()
    End Sub

    ''' <summary>
    ''' Both separators show only when at least one of Edit, Delete, Pause or Resume is visible, so
    ''' no separator frames an empty section.
    ''' </summary>
    Private Sub UpdateMonitorContextMenuSeparators()
        Dim hasMutationBlock = IsContextMenuObjectVisible(MonitorContextEditMenuItem) OrElse
                               IsContextMenuObjectVisible(MonitorContextDeleteMenuItem) OrElse
                               IsContextMenuObjectVisible(MonitorContextPauseMenuItem) OrElse
                               IsContextMenuObjectVisible(MonitorContextResumeMenuItem)

        If MonitorContextManageSeparator IsNot Nothing Then
            MonitorContextManageSeparator.Visibility = If(hasMutationBlock, Visibility.Visible, Visibility.Collapsed)
        End If
        If MonitorContextRefreshSeparator IsNot Nothing Then
            MonitorContextRefreshSeparator.Visibility = If(hasMutationBlock, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Both the window's recorded state and the connection object must report an authenticated
    ''' session.
    ''' </summary>
    Private Function IsAdminAuthenticated() As Boolean
        Return _connectionState = StudioAdminConnectionState.Authenticated AndAlso
               _adminConnection.IsAuthenticated
    End Function

    ''' <summary>
    ''' Shows only the scan panel and fills in a default target first. An empty box afterwards means
    ''' no local subnet was found, and the status text says so.
    ''' </summary>
    Private Sub ShowScanWorkspace()
        WorkspaceHeading.Text = "Network Scan"
        WorkspaceSubheading.Text = "Use ICMP and ARP to find devices on the network"
        WorkspaceSubheading.Visibility = Visibility.Visible
        DashboardPanel.Visibility = Visibility.Collapsed
        DeviceWorkspacePanel.Visibility = Visibility.Collapsed
        ActiveTasksPanel.Visibility = Visibility.Collapsed
        MonitorWorkspacePanel.Visibility = Visibility.Collapsed
        ScanWorkspacePanel.Visibility = Visibility.Visible
        SettingsPanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Collapsed
        DeploymentsPanel.Visibility = Visibility.Collapsed
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        EnsureDefaultScanTarget()
        UpdateScanEmptyState()
        UpdateOuiStatus()
        StatusText.Text = If(String.IsNullOrWhiteSpace(ScanTargetComboBox.Text),
                             "Scan selected. No active local IPv4 subnet was found.",
                             "Scan selected.")
    End Sub

    ''' <summary>
    ''' LoadAsync is started without awaiting each time this workspace is shown. The header shows
    ''' "Not loaded" when the panel does not exist.
    ''' </summary>
    Private Sub ShowSecurityPostureWorkspace()
        WorkspaceHeading.Text = "Security Posture"
        WorkspaceSubheading.Text = "Estate-wide endpoint exposure and protection summary"
        WorkspaceSubheading.Visibility = Visibility.Visible
        DashboardPanel.Visibility = Visibility.Collapsed
        DeviceWorkspacePanel.Visibility = Visibility.Collapsed
        ActiveTasksPanel.Visibility = Visibility.Collapsed
        MonitorWorkspacePanel.Visibility = Visibility.Collapsed
        ScanWorkspacePanel.Visibility = Visibility.Collapsed
        SettingsPanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Collapsed
        DeploymentsPanel.Visibility = Visibility.Collapsed
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        SecurityPostureHeaderPanel.Visibility = Visibility.Visible
        SecurityPostureGeneratedText.Text = If(_securityPosturePanel Is Nothing, "Not loaded", _securityPosturePanel.HeaderStatusText)

        If _securityPosturePanel IsNot Nothing Then
            _securityPosturePanel.Visibility = Visibility.Visible
            _securityPosturePanel.LoadAsync()
        End If

        StatusText.Text = If(IsAdminAuthenticated(), "Security Posture selected.", "Connect and sign in to Alverix Server to load Security Posture.")
    End Sub

    ''' <summary>
    ''' Collapses the same panels and the posture header, then starts an inventory load with the
    ''' connection's cancellation token, without awaiting it.
    ''' </summary>
    Private Sub ShowInventoryWorkspace()
        WorkspaceHeading.Text = "Inventory"
        WorkspaceSubheading.Text = "Estate-wide software and hardware inventory"
        WorkspaceSubheading.Visibility = Visibility.Visible
        DashboardPanel.Visibility = Visibility.Collapsed
        DeviceWorkspacePanel.Visibility = Visibility.Collapsed
        ActiveTasksPanel.Visibility = Visibility.Collapsed
        MonitorWorkspacePanel.Visibility = Visibility.Collapsed
        ScanWorkspacePanel.Visibility = Visibility.Collapsed
        SettingsPanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Collapsed
        DeploymentsPanel.Visibility = Visibility.Collapsed
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        SecurityPostureHeaderPanel.Visibility = Visibility.Collapsed

        If _inventoryPanel IsNot Nothing Then
            _inventoryPanel.Visibility = Visibility.Visible
            _inventoryPanel.LoadAsync(_connectionCancellation.Token)
        End If

        StatusText.Text = If(IsAdminAuthenticated(), "Inventory selected.", "Connect and sign in to Alverix Server to load Inventory.")
    End Sub

    ''' <summary>
    ''' Keeps the header text in step with the panel's own status whenever the panel reports a
    ''' change.
    ''' </summary>
    Private Sub SecurityPosturePanel_HeaderStatusChanged(sender As Object, e As EventArgs)
        If SecurityPostureGeneratedText IsNot Nothing AndAlso _securityPosturePanel IsNot Nothing Then
            SecurityPostureGeneratedText.Text = _securityPosturePanel.HeaderStatusText
        End If
    End Sub

    ''' <summary>
    ''' The guard makes a second call a no-op, so a repeated call cannot overwrite the saved width
    ''' with the zero width set below. Widths of 42 or less count as collapsed, and then the last
    ''' remembered width is saved instead.
    ''' </summary>
    Private Sub HideScopePaneForFullWidthModule()
        If _scopeHiddenForFullWidthModule Then
            Return
        End If

        _scopeHiddenForFullWidthModule = True
        _scopeExpandedBeforeFullWidthModule = _isScopeExpanded
        _scopeWidthBeforeFullWidthModule = If(ScopePaneColumn.ActualWidth > 42, ScopePaneColumn.ActualWidth, _previousScopeWidth)
        _scopeSplitterWidthBeforeFullWidthModule = ScopeSplitterColumn.ActualWidth
        ScopePaneColumn.Width = New GridLength(0)
        ScopeSplitterColumn.Width = New GridLength(0)
        ScopePane.Visibility = Visibility.Collapsed
        ScopeSplitter.Visibility = Visibility.Collapsed
        CollapsedScopeStrip.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Reverses HideScopePaneForFullWidthModule only once per hide. A saved width of 42 or less
    ''' falls back to DefaultScopeWidth, and a zero splitter width falls back to ScopeSplitterWidth.
    ''' A pane that was collapsed goes back through SetScopeExpanded(False).
    ''' </summary>
    Private Sub RestoreScopePaneAfterFullWidthModule()
        If Not _scopeHiddenForFullWidthModule Then
            Return
        End If

        _scopeHiddenForFullWidthModule = False
        _previousScopeWidth = If(_scopeWidthBeforeFullWidthModule > 42, _scopeWidthBeforeFullWidthModule, DefaultScopeWidth)
        If _scopeExpandedBeforeFullWidthModule Then
            ScopePaneColumn.Width = New GridLength(_previousScopeWidth)
            ScopeSplitterColumn.Width = New GridLength(If(_scopeSplitterWidthBeforeFullWidthModule > 0, _scopeSplitterWidthBeforeFullWidthModule, ScopeSplitterWidth))
            ScopePane.Visibility = Visibility.Visible
            ScopeSplitter.Visibility = Visibility.Visible
            CollapsedScopeStrip.Visibility = Visibility.Collapsed
            _isScopeExpanded = True
        Else
            SetScopeExpanded(False)
        End If
    End Sub

    Private Sub LoadScanSettings(settings As StudioSettings)
        _scanRecentTargets.Clear()
        For Each target In If(settings?.RecentScanTargets, New List(Of String)())
            If Not String.IsNullOrWhiteSpace(target) AndAlso Not _scanRecentTargets.Contains(target.Trim()) Then
                _scanRecentTargets.Add(target.Trim())
            End If
        Next

        ' Order of preference is the last successful target, then the first local subnet, then
        ' empty.
        Dim selectedTarget = If(settings?.LastSuccessfulScanTarget, String.Empty)
        If String.IsNullOrWhiteSpace(selectedTarget) Then
            selectedTarget = GetDefaultLocalSubnetTarget()
        End If

        ScanTargetComboBox.Text = selectedTarget
        UpdateScanTargetValidation()
    End Sub

    ''' <summary>
    ''' Leaves text the user has typed untouched. Otherwise it reads settings fresh from the store
    ''' and applies the same fallback as LoadScanSettings.
    ''' </summary>
    Private Sub EnsureDefaultScanTarget()
        If Not String.IsNullOrWhiteSpace(ScanTargetComboBox.Text) Then
            UpdateScanTargetValidation()
            Return
        End If

        Dim selectedTarget = If(_settingsStore.Load().LastSuccessfulScanTarget, String.Empty)
        If String.IsNullOrWhiteSpace(selectedTarget) Then
            selectedTarget = GetDefaultLocalSubnetTarget()
        End If

        ScanTargetComboBox.Text = selectedTarget
        UpdateScanTargetValidation()
    End Sub

    Private Function GetDefaultLocalSubnetTarget() As String
        Try
            Dim subnet = _scanSubnetService.GetActiveLocalSubnets().FirstOrDefault()
            If subnet Is Nothing Then
                Return String.Empty
            End If

            Return $"{Ipv4AddressMath.ToIPAddress(subnet.NetworkStart)}/{subnet.PrefixLength}"
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

End Class
End Namespace
