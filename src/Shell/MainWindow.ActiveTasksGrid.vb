' Filters the monitor grid, and drives the active-task grids' filter sync, context menus, detail
' windows, selection and type-ahead, along with the scope-list and device-grid handlers of the
' main window. Monitor rows pass through FilterMonitor whenever the view is refreshed by the
' search or filter handlers. Active-task context menus are built per grid and opened in two steps.
' The right-button-down handler picks the row, closes any open menu and records the grid. The up
' handler then schedules a deferred open that checks a shared version counter, so only the latest
' request opens. Menu item enabled states are recomputed from the grid's rows just before each
' opening.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Alverix.Studio.Models

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Predicate for the monitor view: non-MonitorTargetRow items are hidden, and the status,
    ''' check-type, source and search filters must each pass in turn. A combo box whose text equals
    ''' its "All…" fallback filters nothing; otherwise a row whose field differs from the selected
    ''' text, ignoring case, is hidden.
    ''' </summary>
    Private Function FilterMonitor(item As Object) As Boolean
        Dim monitor = TryCast(item, MonitorTargetRow)
        If monitor Is Nothing Then Return False

        ' With no selection or null content the text falls back to WatchedFilterAll, so the status
        ' filter then keeps every row.
        Dim statusText As String = GetMonitorFilterText(MonitorStatusFilterBox, WatchedFilterAll)
        If Not String.Equals(statusText, WatchedFilterAll, StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(monitor.Status, statusText, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim checkText As String = GetMonitorFilterText(MonitorCheckTypeFilterBox, "All check types")
        If Not String.Equals(checkText, "All check types", StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(monitor.CheckType, checkText, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim sourceText As String = GetMonitorFilterText(MonitorSourceFilterBox, "All monitors")
        ' "Alverix-linked" keeps only linked devices, and "Manual/unmanaged" keeps only unlinked
        ' ones. Any other source value keeps both.
        If String.Equals(sourceText, "Alverix-linked", StringComparison.OrdinalIgnoreCase) AndAlso Not monitor.IsLinkedDevice Then
            Return False
        End If

        If String.Equals(sourceText, "Manual/unmanaged", StringComparison.OrdinalIgnoreCase) AndAlso monitor.IsLinkedDevice Then
            Return False
        End If

        ' A missing search box counts as empty text, and blank or whitespace-only search text
        ' keeps the row.
        Dim searchText As String = (If(MonitorSearchBox?.Text, String.Empty)).Trim()
        If searchText.Length = 0 Then Return True

        Return ContainsMonitorSearchText(monitor, searchText)
    End Function

    ''' <summary>
    ''' Case-insensitive substring match over the text fields, plus the port formatted with
    ''' invariant culture, so a search of "44" matches port 443.
    ''' </summary>
    Private Shared Function ContainsMonitorSearchText(monitor As MonitorTargetRow, searchText As String) As Boolean
        Return ContainsText(monitor.Name, searchText) _
            OrElse ContainsText(monitor.TargetHost, searchText) _
            OrElse ContainsText(monitor.Target, searchText) _
            OrElse ContainsText(monitor.CheckType, searchText) _
            OrElse ContainsText(monitor.Status, searchText) _
            OrElse ContainsText(monitor.ResponseTime, searchText) _
            OrElse ContainsText(monitor.LastIssue, searchText) _
            OrElse (monitor.Port.HasValue AndAlso monitor.Port.Value.ToString(CultureInfo.InvariantCulture).IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' A null field is treated as empty, so it never matches the non-empty text FilterMonitor
    ''' passes in.
    ''' </summary>
    Private Shared Function ContainsText(value As String, searchText As String) As Boolean
        Return (If(value, String.Empty)).IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Prefers CompletedAtUtc and otherwise falls back to UpdatedAtUtc, which may itself be
    ''' Nothing; a null task also gives Nothing.
    ''' </summary>
    Private Shared Function GetActiveTaskTerminalTime(task As ActiveTaskRow) As DateTimeOffset?
        If task Is Nothing Then Return Nothing
        If task.CompletedAtUtc.HasValue Then Return task.CompletedAtUtc
        Return task.UpdatedAtUtc
    End Function

    ''' <summary>
    ''' No selected ComboBoxItem, or null content, yields WatchedFilterAll.
    ''' </summary>
    Private Function GetActiveTaskFilterText() As String
        Return If(TryCast(ActiveTaskFilterBox?.SelectedItem, ComboBoxItem)?.Content?.ToString(), WatchedFilterAll)
    End Function

    Private Shared Function GetMonitorFilterText(comboBox As ComboBox, fallback As String) As String
        Return If(TryCast(comboBox?.SelectedItem, ComboBoxItem)?.Content?.ToString(), fallback)
    End Function

    ''' <summary>
    ''' Before _deviceView exists, typing does nothing; afterwards the status text is refreshed to
    ''' match the re-filtered view.
    ''' </summary>
    Private Sub SearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _deviceView IsNot Nothing Then
            _deviceView.Refresh()
            UpdateStatus()
        End If
    End Sub

    Private Sub MonitorSearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        RefreshMonitorFilter()
    End Sub

    Private Sub MonitorFilter_Changed(sender As Object, e As SelectionChangedEventArgs)
        RefreshMonitorFilter()
    End Sub

    ''' <summary>
    ''' The view is refreshed first so the empty-state and action-state updates see the newly
    ''' filtered rows.
    ''' </summary>
    Private Sub RefreshMonitorFilter()
        _monitorView?.Refresh()
        UpdateMonitorEmptyState()
        UpdateMonitorActionStates()
    End Sub

    ''' <summary>
    ''' The combo boxes are synced before the view refresh, and the empty-state and menu updates run
    ''' when either the grid view or the pane view exists.
    ''' </summary>
    Private Sub ActiveTaskFilterBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        SyncActiveTaskFilterSelection(TryCast(sender, ComboBox))

        If _activeTaskView IsNot Nothing Then
            _activeTaskView.Refresh()
        End If

        If _activeTaskView IsNot Nothing OrElse _activeTaskPaneView IsNot Nothing Then
            UpdateActiveTasksEmptyState()
            UpdateActiveTasksContextMenuStates()
        End If
    End Sub

    ''' <summary>
    ''' Setting ActiveTaskFilterBox's selection raises SelectionChanged again, which re-enters here;
    ''' the flag makes that nested call return at once instead of looping.
    ''' </summary>
    Private Sub SyncActiveTaskFilterSelection(source As ComboBox)
        If source Is Nothing OrElse _isUpdatingActiveTaskFilter Then Return

        _isUpdatingActiveTaskFilter = True
        Try
            Dim selectedText As String = GetComboBoxSelectedText(source)
            SetComboBoxSelectedText(ActiveTaskFilterBox, selectedText)
        Finally
            _isUpdatingActiveTaskFilter = False
        End Try
    End Sub

    Private Shared Function GetComboBoxSelectedText(comboBox As ComboBox) As String
        Return If(TryCast(comboBox?.SelectedItem, ComboBoxItem)?.Content?.ToString(), WatchedFilterAll)
    End Function

    ''' <summary>
    ''' Matches items by their content text, ignoring case; the first match wins, and with no match
    ''' the selection is left unchanged.
    ''' </summary>
    Private Shared Sub SetComboBoxSelectedText(comboBox As ComboBox, selectedText As String)
        If comboBox Is Nothing Then Return

        For Each item In comboBox.Items.OfType(Of ComboBoxItem)()
            If String.Equals(item.Content?.ToString(), selectedText, StringComparison.OrdinalIgnoreCase) Then
                comboBox.SelectedItem = item
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each tick starts the refresh call without awaiting it, so the tick handler returns
    ''' immediately.
    ''' </summary>
    Private Sub ActiveTasksLiveRefreshTimer_Tick(sender As Object, e As EventArgs)
        RefreshActiveTasksIfConnectedAsync()
    End Sub

    ''' <summary>
    ''' Walks from the clicked menu item to its context menu and then to the menu's placement
    ''' target. If any link is missing it falls back to ActiveTasksGrid.
    ''' </summary>
    Private Function GetActiveTasksContextSelectedRows(sender As Object) As List(Of ActiveTaskRow)
        Dim menuItem As MenuItem = TryCast(sender, MenuItem)
        Dim contextMenu As ContextMenu = TryCast(menuItem?.Parent, ContextMenu)
        Dim grid As DataGrid = TryCast(contextMenu?.PlacementTarget, DataGrid)
        grid = If(grid, ActiveTasksGrid)
        Return grid.SelectedItems.OfType(Of ActiveTaskRow)().ToList()
    End Function

    ''' <summary>
    ''' A CanClear row is always removable. Otherwise active or waiting rows never are, and the rest
    ''' only when studio-local or sourced from "PackageDeployment". Example: CanClear False, not
    ''' active or waiting, Source "PackageDeployment" gives True.
    ''' </summary>
    Private Shared Function CanRemoveActiveTaskRow(row As ActiveTaskRow) As Boolean
        If row Is Nothing Then Return False
        If row.CanClear Then Return True
        If row.IsActive OrElse row.IsWaiting Then Return False

        Return IsStudioLocalTask(row) OrElse String.Equals(row.Source, "PackageDeployment", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds "Source|TaskId", with a null Source written as empty; Source Nothing and TaskId "42"
    ''' gives "|42". A blank TaskId gives an empty string.
    ''' </summary>
    Private Shared Function BuildActiveTaskClearReference(row As ActiveTaskRow) As String
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.TaskId) Then Return String.Empty
        Return $"{If(row.Source, String.Empty)}|{row.TaskId}"
    End Function

    ''' <summary>
    ''' Called with no menu, it recurses once for each of the two menus. Items are matched by Tag.
    ''' Refresh is always enabled, and Retry and RemoveSelected depend on the selected rows. The two
    ''' clear items depend on all rows in the grid. Items with other tags are left unchanged.
    ''' </summary>
    Private Sub UpdateActiveTasksContextMenuStates(Optional contextMenu As ContextMenu = Nothing)
        If contextMenu Is Nothing Then
            UpdateActiveTasksContextMenuStates(_activeTasksGridContextMenu)
            UpdateActiveTasksContextMenuStates(_activeTasksPaneGridContextMenu)
            Return
        End If

        Dim grid As DataGrid = TryCast(contextMenu.PlacementTarget, DataGrid)
        grid = If(grid, ActiveTasksGrid)
        Dim allRows = grid.Items.OfType(Of ActiveTaskRow)().ToList()
        Dim selectedRows = grid.SelectedItems.OfType(Of ActiveTaskRow)().ToList()
        Dim canRemoveSelected = selectedRows.Any(AddressOf CanRemoveActiveTaskRow)
        Dim canClearCompleted = allRows.Any(Function(row) row.IsCompleted AndAlso row.CanClear)
        Dim canClearHistory = allRows.Any(Function(row) row.CanClear)
        Dim canRetrySelected = selectedRows.Any(Function(row) row.EffectiveCanRetry)

        For Each menuItem In contextMenu.Items.OfType(Of MenuItem)()
            Dim commandName As String = If(menuItem.Tag?.ToString(), String.Empty)
            If String.Equals(commandName, "Refresh", StringComparison.OrdinalIgnoreCase) Then
                SetMenuItemEnabled(menuItem, True)
            ElseIf String.Equals(commandName, "Retry", StringComparison.OrdinalIgnoreCase) Then
                SetMenuItemEnabled(menuItem, canRetrySelected)
            ElseIf String.Equals(commandName, "RemoveSelected", StringComparison.OrdinalIgnoreCase) Then
                SetMenuItemEnabled(menuItem, canRemoveSelected)
            ElseIf String.Equals(commandName, "ClearCompleted", StringComparison.OrdinalIgnoreCase) Then
                SetMenuItemEnabled(menuItem, canClearCompleted)
            ElseIf String.Equals(commandName, "ClearHistory", StringComparison.OrdinalIgnoreCase) Then
                SetMenuItemEnabled(menuItem, canClearHistory)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The pane menu stops after Refresh, Retry and RemoveSelected, while the main grid's menu adds
    ''' a separator and the two clear items. Each Tag must equal a command name checked in
    ''' UpdateActiveTasksContextMenuStates, or its enabled state is never updated.
    ''' </summary>
    Private Function CreateActiveTasksContextMenu(isPaneMenu As Boolean) As ContextMenu
        Dim contextMenu As New ContextMenu With {
            .Placement = PlacementMode.MousePoint
        }

        Dim refreshItem As New MenuItem With {.Header = "Refresh", .Tag = "Refresh"}
        AddHandler refreshItem.Click, AddressOf ActiveTasksContextRefresh_Click
        contextMenu.Items.Add(refreshItem)

        Dim retryItem As New MenuItem With {.Header = "Retry", .Tag = "Retry"}
        AddHandler retryItem.Click, AddressOf ActiveTasksRetry_Click
        contextMenu.Items.Add(retryItem)

        Dim removeSelectedItem As New MenuItem With {.Header = "Remove selected task(s)", .Tag = "RemoveSelected"}
        AddHandler removeSelectedItem.Click, AddressOf ActiveTasksRemoveSelected_Click
        contextMenu.Items.Add(removeSelectedItem)

        If isPaneMenu Then Return contextMenu

        contextMenu.Items.Add(New Separator())

        Dim clearCompletedItem As New MenuItem With {.Header = "Clear all completed", .Tag = "ClearCompleted"}
        AddHandler clearCompletedItem.Click, AddressOf ActiveTasksClearCompleted_Click
        contextMenu.Items.Add(clearCompletedItem)

        Dim clearAllHistoryItem As New MenuItem With {.Header = "Clear all history", .Tag = "ClearHistory"}
        AddHandler clearAllHistoryItem.Click, AddressOf ActiveTasksClearAllHistory_Click
        contextMenu.Items.Add(clearAllHistoryItem)

        Return contextMenu
    End Function

    ''' <summary>
    ''' Skips the assignment when the state already matches.
    ''' </summary>
    Private Shared Sub SetMenuItemEnabled(menuItem As MenuItem, isEnabled As Boolean)
        If menuItem Is Nothing OrElse menuItem.IsEnabled = isEnabled Then Return

        menuItem.IsEnabled = isEnabled
    End Sub

    ''' <summary>
    ''' Remembers whether a menu was open so the up handler can delay reopening. Right-clicking an
    ''' unselected row makes it the only selection, while a row already in a multi-selection keeps
    ''' that selection. The press is marked handled and the grid recorded for the up handler.
    ''' </summary>
    Private Sub ActiveTasksGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If grid Is Nothing Then Return

        _activeTasksContextMenuWasOpenOnRightClick = CloseActiveTasksContextMenus()

        If row IsNot Nothing AndAlso Not row.IsSelected Then
            If grid.SelectionMode = DataGridSelectionMode.Single Then
                grid.SelectedItem = row.Item
            Else
                grid.SelectedItems.Clear()
                row.IsSelected = True
            End If
        End If

        grid.Focus()
        _pendingActiveTasksContextMenuGrid = grid
        e.Handled = True
    End Sub

    Private Sub ActiveTasksGrid_PreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Prefers the grid recorded on button-down over the sender, and clears both pending fields
        ' so each press opens at most one menu.
        Dim grid As DataGrid = If(_pendingActiveTasksContextMenuGrid, TryCast(sender, DataGrid))
        If grid Is Nothing Then Return

        _pendingActiveTasksContextMenuGrid = Nothing
        e.Handled = True
        OpenActiveTasksContextMenuDeferred(grid, _activeTasksContextMenuWasOpenOnRightClick)
        _activeTasksContextMenuWasOpenOnRightClick = False
    End Sub

    Private Sub ActiveTasksGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then Return

        Dim task As ActiveTaskRow = TryCast(row.Item, ActiveTaskRow)
        If task Is Nothing Then Return

        OpenActiveTaskDetailWindow(task)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Keeps one detail window per task key. Opening an existing one restores it from minimized and
    ''' activates it, and the Closed handler drops the entry so a later double-click creates a new
    ''' window.
    ''' </summary>
    Private Sub OpenActiveTaskDetailWindow(task As ActiveTaskRow)
        If task Is Nothing Then Return

        Dim key As String = GetActiveTaskRowKey(task)
        Dim existingWindow As ActiveTaskDetailWindow = Nothing
        If _activeTaskDetailWindows.TryGetValue(key, existingWindow) AndAlso existingWindow IsNot Nothing Then
            If existingWindow.WindowState = WindowState.Minimized Then
                existingWindow.WindowState = WindowState.Normal
            End If
            existingWindow.Activate()
            Return
        End If

        Dim detailWindow As New ActiveTaskDetailWindow(task) With {.Owner = Me}
        _activeTaskDetailWindows(key) = detailWindow
        AddHandler detailWindow.Closed,
            Sub(s, e)
                _activeTaskDetailWindows.Remove(key)
            End Sub
        detailWindow.Show()
    End Sub

    ''' <summary>
    ''' Each call bumps the version, and a queued open whose captured version is stale returns
    ''' without opening. Example: two quick right-clicks capture versions 1 and 2, so only the
    ''' second opens. After a menu was just closed the open waits 90 ms on a timer; otherwise it is
    ''' queued at ContextIdle priority.
    ''' </summary>
    Private Sub OpenActiveTasksContextMenuDeferred(grid As DataGrid, afterPreviousMenu As Boolean)
        If grid Is Nothing Then Return

        _activeTasksContextMenuOpenVersion += 1
        Dim openVersion As Integer = _activeTasksContextMenuOpenVersion
        Dim openMenu As Action =
            Sub()
                If openVersion <> _activeTasksContextMenuOpenVersion Then Return
                OpenActiveTasksContextMenu(grid)
            End Sub

        If Not afterPreviousMenu Then
            Dispatcher.BeginInvoke(openMenu, DispatcherPriority.ContextIdle)
            Return
        End If

        Dim timer As New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromMilliseconds(90)
        }
        AddHandler timer.Tick,
            Sub(s, e)
                ' Stopping first makes the timer fire once, even when the version check then
                ' returns.
                timer.Stop()
                If openVersion <> _activeTasksContextMenuOpenVersion Then Return
                OpenActiveTasksContextMenu(grid)
            End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Placement and item states are set right before opening, so the menu reflects the current
    ''' selection and rows.
    ''' </summary>
    Private Sub OpenActiveTasksContextMenu(grid As DataGrid)
        Dim contextMenu As ContextMenu = GetActiveTasksContextMenu(grid)
        If grid Is Nothing OrElse contextMenu Is Nothing Then Return

        contextMenu.PlacementTarget = grid
        contextMenu.Placement = PlacementMode.MousePoint
        UpdateActiveTasksContextMenuStates(contextMenu)
        contextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' The pane grid gets the pane menu, and any other grid, including Nothing, gets the main
    ''' grid's menu.
    ''' </summary>
    Private Function GetActiveTasksContextMenu(grid As DataGrid) As ContextMenu
        If ReferenceEquals(grid, ActiveTasksPaneGrid) Then Return _activeTasksPaneGridContextMenu
        Return _activeTasksGridContextMenu
    End Function

    ''' <summary>
    ''' Closes whichever menus are open and reports whether any was, which decides whether the next
    ''' open is delayed.
    ''' </summary>
    Private Function CloseActiveTasksContextMenus() As Boolean
        Dim closedAnyMenu = False

        If _activeTasksGridContextMenu IsNot Nothing AndAlso _activeTasksGridContextMenu.IsOpen Then
            _activeTasksGridContextMenu.IsOpen = False
            closedAnyMenu = True
        End If

        If _activeTasksPaneGridContextMenu IsNot Nothing AndAlso _activeTasksPaneGridContextMenu.IsOpen Then
            _activeTasksPaneGridContextMenu.IsOpen = False
            closedAnyMenu = True
        End If

        Return closedAnyMenu
    End Function

    ''' <summary>
    ''' Ctrl+A selects all rows and Ctrl+Shift+A clears the selection; other keys pass through.
    ''' </summary>
    Private Sub ActiveTasksGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        If e.Key = Key.A AndAlso Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            If Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
                grid.SelectedItems.Clear()
            Else
                grid.SelectAll()
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Type-ahead over the grid. Characters typed within one second of the previous one extend the
    ''' search text, and a longer gap starts over. Example: "s" then "e" quickly searches "se", but
    ''' after a two-second pause "e" searches alone. Control characters and input without keyboard
    ''' focus are ignored.
    ''' </summary>
    Private Sub ActiveTasksGrid_TextInput(sender As Object, e As TextCompositionEventArgs)
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        If grid Is Nothing OrElse String.IsNullOrEmpty(e.Text) OrElse Not grid.IsKeyboardFocusWithin OrElse Char.IsControl(e.Text(0)) Then Return

        Dim nowUtc As DateTimeOffset = DateTimeOffset.UtcNow
        If nowUtc - _activeTaskTypeSearchUtc > TimeSpan.FromSeconds(1) Then
            _activeTaskTypeSearchText = String.Empty
        End If

        _activeTaskTypeSearchUtc = nowUtc
        _activeTaskTypeSearchText &= e.Text
        ' Input is only marked handled when a row matched, so unmatched text keeps flowing to the
        ' grid.
        If SelectMatchingActiveTask(grid, _activeTaskTypeSearchText) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the first row in display order that matches and makes it the only selection,
    ''' scrolled into view and focused.
    ''' </summary>
    Private Shared Function SelectMatchingActiveTask(grid As DataGrid, prefix As String) As Boolean
        If grid Is Nothing OrElse String.IsNullOrWhiteSpace(prefix) Then Return False

        For Each item In grid.Items
            Dim row As ActiveTaskRow = TryCast(item, ActiveTaskRow)
            If row Is Nothing OrElse Not ActiveTaskMatchesPrefix(row, prefix) Then Continue For

            grid.SelectedItems.Clear()
            grid.SelectedItem = row
            grid.ScrollIntoView(row)
            grid.Focus()
            Return True
        Next

        Return False
    End Function

    Private Shared Function ActiveTaskMatchesPrefix(row As ActiveTaskRow, prefix As String) As Boolean
        Return StartsWithText(row.Target, prefix) _
            OrElse StartsWithText(row.ItemName, prefix) _
            OrElse StartsWithText(row.TaskType, prefix) _
            OrElse StartsWithText(row.Status, prefix)
    End Function

    ''' <summary>
    ''' Leading and trailing spaces in the value are ignored, and a blank value or prefix never
    ''' matches.
    ''' </summary>
    Private Shared Function StartsWithText(value As String, prefix As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso Not String.IsNullOrWhiteSpace(prefix) AndAlso value.Trim().StartsWith(prefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Section headers redirect to a default pane item. The tasks rail refreshes the task view and
    ''' the monitor rail stops here. The device rail saves the scope and then falls through. The
    ''' dashboard rail sets its heading and returns before the device updates; anything else
    ''' reaching the end updates the device workspace, filter panel, layout and view.
    ''' </summary>
    Private Sub ScopeList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        _selectedScope = TryCast(ScopeList.SelectedItem, ScopeItem)

        If _selectedScope IsNot Nothing AndAlso _selectedScope.IsSectionHeader Then
            SelectDefaultGroupsPaneItem()
            Return
        End If

        If IsTasksRailSelected() Then
            UpdateTasksWorkspaceText()
            If _activeTaskView IsNot Nothing Then _activeTaskView.Refresh()
            UpdateActiveTasksEmptyState()
            UpdateStatus()
            Return
        End If

        If IsMonitorRailSelected() Then
            Return
        End If

        If IsDeviceRailSelected() Then
            SaveLastDeviceScope(_selectedScope)
        End If

        If IsDashboardRailSelected() Then
            WorkspaceHeading.Text = "Dashboard"
            WorkspaceSubheading.Text = "High-level overview of Alverix estate health."
            WorkspaceSubheading.Visibility = Visibility.Visible
            Return
        End If

        UpdateDeviceWorkspaceText()
        UpdateWatchedObjectsFilterPanel()
        UpdatePendingApprovalDeviceGridLayout()
        If _deviceView IsNot Nothing Then
            _deviceView.Refresh()
            UpdateStatus()
        End If
    End Sub

    ''' <summary>
    ''' Blocked in licence restricted mode. A missing selection or an empty DeviceId does nothing,
    ''' and pending-approval devices only get a status message.
    ''' </summary>
    Private Sub DeviceGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If IsLicenceRestrictedModeActive() Then
            StatusText.Text = "Device properties are disabled: licence restricted mode."
            e.Handled = True
            Return
        End If

        Dim device As StudioDevice = TryCast(DeviceGrid.SelectedItem, StudioDevice)
        If device Is Nothing OrElse device.DeviceId = Guid.Empty Then Return

        If IsPendingApprovalDevice(device) Then
            StatusText.Text = "Approve the device before opening its Device Window."
            Return
        End If

        OpenDeviceWindow(device)
    End Sub

    ''' <summary>
    ''' Right-clicking an unselected row makes it the only selection, while a row inside a
    ''' multi-selection keeps it. The event is not marked handled, so it continues on to the grid.
    ''' </summary>
    Private Sub DeviceGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then Return

        If Not row.IsSelected Then
            DeviceGrid.SelectedItems.Clear()
            row.IsSelected = True
        End If

        DeviceGrid.Focus()
    End Sub

    ''' <summary>
    ''' Visibility is updated before the groups submenu is filled, each time the menu opens.
    ''' </summary>
    Private Sub DeviceGridContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdateDeviceGridContextMenuVisibility()
        PopulateDeviceGridGroupsMenu()
    End Sub

End Class
End Namespace
