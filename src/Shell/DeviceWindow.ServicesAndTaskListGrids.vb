' Drives the Services and Task List grids of the device window: it turns the selected row into
' details text and decides which startup-type controls and context-menu actions are enabled.
' Permission checks, the live connection state, busy flags, cancellation and the service or kill
' policies all feed into that decision, and a tooltip explains why an action is disabled. Process
' snapshot responses become rows in _allTaskListRows, which are then filtered by the search box
' into _taskListRows, and the first visible row is selected. Selection-change and
' context-menu-opening handlers recompute the enabled state, so menus reflect the flags at the
' moment they open. Typing in the task list builds a short-lived prefix that jumps to the first
' matching process.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin

Namespace Shell

Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Maps a startup-type display text to the Tag text of a startup combo box item, comparing
    ''' case-insensitively. Both "Automatic delayed start" and "AutomaticDelayedStart" give
    ''' "AutomaticDelayedStart". Anything unrecognised, including null, falls back to "Manual":
    ''' "automatic" gives "Automatic", and "Boot" gives "Manual".
    ''' </summary>
    Private Shared Function GetServiceStartupTypeTag(displayText As String) As String
        If String.Equals(displayText, "Automatic delayed start", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(displayText, "AutomaticDelayedStart", StringComparison.OrdinalIgnoreCase) Then
            Return "AutomaticDelayedStart"
        End If

        If String.Equals(displayText, "Automatic", StringComparison.OrdinalIgnoreCase) Then
            Return "Automatic"
        End If

        If String.Equals(displayText, "Disabled", StringComparison.OrdinalIgnoreCase) Then
            Return "Disabled"
        End If

        Return "Manual"
    End Function

    ''' <summary>
    ''' Produces a one-line preview of at most 120 characters. Null or blank input gives "-". Longer
    ''' text is cut to 117 characters plus "...", so a 200-character description becomes exactly 120
    ''' characters.
    ''' </summary>
    Private Shared Function BuildServiceDescriptionPreview(description As String) As String
        Dim normalized As String = If(description, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return "-"
        End If

        ' Runs after Trim, so only interior line breaks are affected. CR and LF are replaced
        ' separately, so a CRLF pair becomes two spaces.
        normalized = normalized.Replace(ChrW(13), " ").Replace(ChrW(10), " ")
        If normalized.Length <= 120 Then
            Return normalized
        End If

        Return normalized.Substring(0, 117) & "..."
    End Function

    ''' <summary>
    ''' A missing value gives "-". The "Yes"/"No" output is the same text that
    ''' IsServiceActionEnabled compares CanStop against.
    ''' </summary>
    Private Shared Function FormatBoolean(value As Boolean?) As String
        If Not value.HasValue Then
            Return "-"
        End If

        Return If(value.Value, "Yes", "No")
    End Function

    ''' <summary>
    ''' Blank entries are dropped and duplicates are kept, so {"a", "", "b"} gives "a, b". A null
    ''' sequence, or one with only blank entries, gives "-".
    ''' </summary>
    Private Shared Function FormatStringList(values As IEnumerable(Of String)) As String
        Dim source As System.Collections.Generic.IEnumerable(Of String) = If(values, Enumerable.Empty(Of String)())
        Dim items As List(Of String) = source.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
        If items.Count = 0 Then
            Return "-"
        End If

        Return String.Join(", ", items)
    End Function

    ''' <summary>
    ''' A row matches when any of its seven text fields contains the search text according to
    ''' ContainsText. A null row or blank search returns False, so a caller that wants blank search
    ''' to show everything must test for it before calling.
    ''' </summary>
    Private Shared Function ContainsServiceSearchText(row As DeviceServiceRow, searchText As String) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(searchText) Then
            Return False
        End If

        Return ContainsText(row.DisplayName, searchText) _
            OrElse ContainsText(row.ServiceName, searchText) _
            OrElse ContainsText(row.Status, searchText) _
            OrElse ContainsText(row.StartupType, searchText) _
            OrElse ContainsText(row.ServiceAccount, searchText) _
            OrElse ContainsText(row.Description, searchText) _
            OrElse ContainsText(row.ExecutablePath, searchText)
    End Function

    ''' <summary>
    ''' Refreshes the details panel, the startup controls and the action menu together, so all three
    ''' describe the same selected row.
    ''' </summary>
    Private Sub ServicesGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateServiceDetails(TryCast(ServicesGrid.SelectedItem, DeviceServiceRow))
        UpdateServiceStartupControls()
        UpdateServiceActionMenuState()
    End Sub

    ''' <summary>
    ''' Right-clicking an unselected row selects it first, so the context menu acts on the row under
    ''' the cursor. Clicks outside any row leave the selection unchanged.
    ''' </summary>
    Private Sub ServicesGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row IsNot Nothing AndAlso Not row.IsSelected Then
            ServicesGrid.SelectedItem = row.Item
            row.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' Recomputes enablement when the menu opens, because busy flags or connection state may have
    ''' changed since the last selection change.
    ''' </summary>
    Private Sub ServicesGrid_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        UpdateServiceActionMenuState()
    End Sub

    ''' <summary>
    ''' A null row resets the header and shows a prompt. Field values are inserted as they are, with
    ''' no formatting.
    ''' </summary>
    Private Sub UpdateServiceDetails(row As DeviceServiceRow)
        If row Is Nothing Then
            ServicesDetailsHeaderText.Text = "Selected service"
            ServicesDetailsText.Text = "Select a service to view details."
            Return
        End If

        ServicesDetailsHeaderText.Text = row.DisplayName

        Dim details As New StringBuilder()
        details.AppendLine($"Display name: {row.DisplayName}")
        details.AppendLine($"Service name: {row.ServiceName}")
        details.AppendLine($"Status: {row.Status}")
        details.AppendLine($"Startup type: {row.StartupType}")
        details.AppendLine($"Service account: {row.ServiceAccount}")
        details.AppendLine($"Executable path: {row.ExecutablePath}")
        details.AppendLine($"Service type: {row.ServiceType}")
        details.AppendLine($"Can stop: {row.CanStop}")
        details.AppendLine($"Can pause: {row.CanPause}")
        details.AppendLine($"Dependencies: {row.Dependencies}")
        details.AppendLine($"Dependents: {row.Dependents}")
        ' The blank line separates the description from the key/value lines. The final TrimEnd
        ' removes only trailing whitespace, so an empty description leaves "Description:" as the
        ' last line.
        details.AppendLine()
        details.AppendLine("Description:")
        details.AppendLine(row.Description)

        ServicesDetailsText.Text = details.ToString().TrimEnd()
    End Sub

    ''' <summary>
    ''' Enables the startup controls only when every condition holds. The user must be allowed to
    ''' edit, a row must be selected, and no load or action may be running. The device must also be
    ''' live and the window's cancellation must not be requested. Only then is the startup policy
    ''' consulted.
    ''' </summary>
    Private Sub UpdateServiceStartupControls()
        Dim selectedRow As DeviceServiceRow = TryCast(ServicesGrid?.SelectedItem, DeviceServiceRow)
        ' AndAlso short-circuits, so selectedRow is known to be non-null inside the canApply
        ' branch below.
        Dim canApply As Boolean = CanEditServiceStartupType() AndAlso selectedRow IsNot Nothing AndAlso Not _servicesLoading AndAlso Not _serviceActionRunning AndAlso IsLiveState(_currentDeviceState) AndAlso Not _cancellation.IsCancellationRequested
        Dim disabledReason As String = String.Empty

        If canApply Then
            ' The policy is queried with the fixed target "Manual" for the selected service, so
            ' the decision does not depend on the type the combo box currently shows.
            Dim policyDecision As ServiceStartupPolicyDecision = _serviceStartupPolicy.Evaluate(selectedRow.ServiceName, "Manual")
            If policyDecision.IsBlocked Then
                canApply = False
                disabledReason = If(String.IsNullOrWhiteSpace(policyDecision.Message), $"{selectedRow.ServiceName} is blocked by the service startup policy.", policyDecision.Message)
            End If
        End If

        ServiceStartupTypeComboBox.IsEnabled = canApply
        ServiceApplyStartupTypeButton.IsEnabled = canApply
        ' The permission message overrides any policy reason. Tooltip priority is the enabled
        ' hint, then "Permission denied.", then the policy message, then a generic prompt.
        If Not CanEditServiceStartupType() Then
            disabledReason = "Permission denied."
        End If
        ServiceApplyStartupTypeButton.ToolTip = If(canApply, "Apply startup type to the selected remote service", If(String.IsNullOrWhiteSpace(disabledReason), "Select an online service to change startup type.", disabledReason))

        ' With no selection the combo box is cleared. Otherwise it follows the service's current
        ' startup type, even while it is disabled.
        If selectedRow Is Nothing Then
            ServiceStartupTypeComboBox.SelectedIndex = -1
            Return
        End If

        SelectServiceStartupType(GetServiceStartupTypeTag(selectedRow.StartupType))
    End Sub

    ''' <summary>
    ''' Each of the three menu items is evaluated on its own against the same selected row.
    ''' </summary>
    Private Sub UpdateServiceActionMenuState()
        Dim selectedRow As DeviceServiceRow = TryCast(ServicesGrid?.SelectedItem, DeviceServiceRow)
        SetServiceActionMenuState(ServicesStartMenuItem, selectedRow, "Start")
        SetServiceActionMenuState(ServicesStopMenuItem, selectedRow, "Stop")
        SetServiceActionMenuState(ServicesRestartMenuItem, selectedRow, "Restart")
    End Sub

    ''' <summary>
    ''' A null menu item is ignored. Enabled items get no tooltip, and disabled items show the
    ''' reason from IsServiceActionEnabled.
    ''' </summary>
    Private Sub SetServiceActionMenuState(menuItem As MenuItem, row As DeviceServiceRow, action As String)
        If menuItem Is Nothing Then
            Return
        End If

        Dim disabledReason As String = String.Empty
        Dim isEnabled As Boolean = IsServiceActionEnabled(row, action, disabledReason)
        menuItem.IsEnabled = isEnabled
        menuItem.ToolTip = If(isEnabled, Nothing, disabledReason)
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order: permission, selection, busy flags, live state, runtime
    ''' policy, then status rules. The first failure sets disabledReason and returns, so a user
    ''' without permission and with no selection sees only "Permission denied.". The reason is reset
    ''' first, so a stale value never reaches the caller.
    ''' </summary>
    Private Function IsServiceActionEnabled(row As DeviceServiceRow, action As String, ByRef disabledReason As String) As Boolean
        disabledReason = String.Empty

        If Not CanControlService(action) Then
            disabledReason = "Permission denied."
            Return False
        End If

        If row Is Nothing Then
            disabledReason = "Select a service."
            Return False
        End If

        If _servicesLoading OrElse _serviceActionRunning Then
            disabledReason = "A service operation is already running."
            Return False
        End If

        If Not IsLiveState(_currentDeviceState) Then
            disabledReason = "Service actions are available only for online connected devices."
            Return False
        End If

        ' The runtime policy is keyed by service name and by the action text exactly as passed in.
        Dim runtimePolicyDecision As ServiceStartupPolicyDecision = _serviceStartupPolicy.EvaluateRuntimeAction(row.ServiceName, action)
        If runtimePolicyDecision.IsBlocked Then
            disabledReason = If(String.IsNullOrWhiteSpace(runtimePolicyDecision.Message), $"{row.ServiceName} is blocked by the service runtime policy.", runtimePolicyDecision.Message)
            Return False
        End If

        ' Status rules use StatusKey rather than the display Status and compare
        ' case-insensitively. Start requires "Stopped", while Stop and Restart require "Running".
        ' Any other action text skips these rules and returns True once the earlier checks pass.
        If String.Equals(action, "Start", StringComparison.OrdinalIgnoreCase) Then
            If Not String.Equals(row.StatusKey, "Stopped", StringComparison.OrdinalIgnoreCase) Then
                disabledReason = "Start is available only for stopped services."
                Return False
            End If
        ElseIf String.Equals(action, "Stop", StringComparison.OrdinalIgnoreCase) Then
            If Not String.Equals(row.StatusKey, "Running", StringComparison.OrdinalIgnoreCase) Then
                disabledReason = "Stop is available only for running services."
                Return False
            End If

            ' Only an explicit "No" blocks the action, so a CanStop of "-" or "Yes" still allows
            ' Stop.
            If String.Equals(row.CanStop, "No", StringComparison.OrdinalIgnoreCase) Then
                disabledReason = "Windows reports this service cannot be stopped."
                Return False
            End If
        ElseIf String.Equals(action, "Restart", StringComparison.OrdinalIgnoreCase) Then
            If Not String.Equals(row.StatusKey, "Running", StringComparison.OrdinalIgnoreCase) Then
                disabledReason = "Restart is available only for running services."
                Return False
            End If

            If String.Equals(row.CanStop, "No", StringComparison.OrdinalIgnoreCase) Then
                disabledReason = "Windows reports this service cannot be stopped."
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Selects the first ComboBoxItem whose Tag matches case-insensitively, skipping items that are
    ''' not ComboBoxItem. If nothing matches, the current selection is left unchanged.
    ''' </summary>
    Private Sub SelectServiceStartupType(startupType As String)
        For i As Integer = 0 To ServiceStartupTypeComboBox.Items.Count - 1
            Dim comboBoxItem As ComboBoxItem = TryCast(ServiceStartupTypeComboBox.Items(i), ComboBoxItem)
            If comboBoxItem IsNot Nothing Then
                If String.Equals(If(comboBoxItem.Tag?.ToString(), String.Empty), startupType, StringComparison.OrdinalIgnoreCase) Then
                    ServiceStartupTypeComboBox.SelectedIndex = i
                    Return
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Any action other than Stop or Restart, including null or unknown text, maps to the start
    ''' command name.
    ''' </summary>
    Private Shared Function GetServiceActionReasonCommandName(action As String) As String
        If String.Equals(action, "Stop", StringComparison.OrdinalIgnoreCase) Then
            Return "device.service.stop"
        ElseIf String.Equals(action, "Restart", StringComparison.OrdinalIgnoreCase) Then
            Return "device.service.restart"
        End If

        Return "device.service.start"
    End Function

    ''' <summary>
    ''' Uses the same fallback as the command name, so unknown actions read as "Starting".
    ''' </summary>
    Private Shared Function FormatServiceActionProgress(action As String) As String
        If String.Equals(action, "Stop", StringComparison.OrdinalIgnoreCase) Then
            Return "Stopping"
        ElseIf String.Equals(action, "Restart", StringComparison.OrdinalIgnoreCase) Then
            Return "Restarting"
        End If

        Return "Starting"
    End Function

    ''' <summary>
    ''' Run New Task state is not refreshed here; it is recomputed only when the context menu opens.
    ''' </summary>
    Private Sub TaskListGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateTaskListDetails(TryCast(TaskListGrid.SelectedItem, DeviceProcessRow))
        UpdateTaskListKillMenuState()
    End Sub

    ''' <summary>
    ''' Type-ahead for the task list. Input is ignored when the grid lacks keyboard focus, when the
    ''' text is empty, or when its first character is a control character.
    ''' </summary>
    Private Sub TaskListGrid_TextInput(sender As Object, e As TextCompositionEventArgs)
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        If grid Is Nothing OrElse String.IsNullOrEmpty(e.Text) OrElse Not grid.IsKeyboardFocusWithin OrElse Char.IsControl(e.Text(0)) Then
            Return
        End If

        Dim now As DateTimeOffset = DateTimeOffset.UtcNow
        ' Keys typed within one second of the previous key extend the prefix, and a longer pause
        ' starts a new prefix. Typing "e" then "x" quickly searches "ex", while a two-second pause
        ' before "n" searches "n".
        If now - _taskListTypeSearchUtc > TimeSpan.FromSeconds(1) Then
            _taskListTypeSearchText = String.Empty
        End If

        _taskListTypeSearchUtc = now
        _taskListTypeSearchText &= e.Text

        ' The key is marked handled only on a match, so unmatched keystrokes still reach other
        ' handlers.
        If SelectMatchingTaskListProcess(_taskListTypeSearchText) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Walks TaskListGrid.Items in grid order and takes the first row whose name, user or PID
    ''' starts with the prefix. The existing selection is cleared first so only that row ends up
    ''' selected, then the grid scrolls to it and takes focus.
    ''' </summary>
    Private Function SelectMatchingTaskListProcess(prefix As String) As Boolean
        If TaskListGrid Is Nothing OrElse String.IsNullOrWhiteSpace(prefix) Then
            Return False
        End If

        For Each item As Object In TaskListGrid.Items
            Dim row As DeviceProcessRow = TryCast(item, DeviceProcessRow)
            If row IsNot Nothing AndAlso TaskListProcessMatchesPrefix(row, prefix) Then
                TaskListGrid.SelectedItems.Clear()
                TaskListGrid.SelectedItem = row
                TaskListGrid.ScrollIntoView(row)
                TaskListGrid.Focus()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The PID is compared as invariant-culture digits, so the prefix "12" matches PID 1234.
    ''' </summary>
    Private Shared Function TaskListProcessMatchesPrefix(row As DeviceProcessRow, prefix As String) As Boolean
        Return StartsWithText(row.ProcessName, prefix) _
            OrElse StartsWithText(row.UserName, prefix) _
            OrElse StartsWithText(row.ProcessId.ToString(CultureInfo.InvariantCulture), prefix)
    End Function

    ''' <summary>
    ''' Only the value is trimmed, not the prefix. A blank value or blank prefix never matches.
    ''' </summary>
    Private Shared Function StartsWithText(value As String, prefix As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso Not String.IsNullOrWhiteSpace(prefix) AndAlso value.Trim().StartsWith(prefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unlike the services grid, this grid allows several rows to be selected. Without Ctrl or
    ''' Shift, right-clicking an unselected row replaces the selection with it. With either key
    ''' held, the row is added, so Kill Task can target several rows.
    ''' </summary>
    Private Sub TaskListGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row IsNot Nothing AndAlso Not row.IsSelected Then
            If (Keyboard.Modifiers And (ModifierKeys.Control Or ModifierKeys.Shift)) = ModifierKeys.None Then
                TaskListGrid.SelectedItems.Clear()
                TaskListGrid.SelectedItem = row.Item
            End If
            row.IsSelected = True
        End If
    End Sub

    Private Sub TaskListGrid_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        UpdateTaskListKillMenuState()
        UpdateTaskListRunNewTaskMenuState()
    End Sub

    ''' <summary>
    ''' Both row lists and the selection are cleared before the response is inspected, so a null,
    ''' unavailable or failed snapshot never leaves old processes visible.
    ''' </summary>
    Private Sub ApplyTaskListResponse(response As DeviceProcessListResponseDto)
        _allTaskListRows.Clear()
        _taskListRows.Clear()
        TaskListGrid.SelectedItem = Nothing

        If response Is Nothing Then
            TaskListStatusText.Text = "No process snapshot was returned."
            TaskListEmptyText.Text = "No process snapshot was returned."
            TaskListEmptyText.Visibility = Visibility.Visible
            TaskListDetailsText.Text = "No process selected."
            Return
        End If

        If Not String.IsNullOrWhiteSpace(response.UnavailableReason) Then
            TaskListStatusText.Text = response.UnavailableReason
            TaskListEmptyText.Text = response.UnavailableReason
            TaskListEmptyText.Visibility = Visibility.Visible
            TaskListDetailsText.Text = response.UnavailableReason
            Return
        End If

        If Not response.Success Then
            ' The error message is preferred over the status message, with a generic fallback when
            ' both are blank. The details panel repeats the status text.
            Dim message As String = If(String.IsNullOrWhiteSpace(response.ErrorMessage), response.StatusMessage, response.ErrorMessage)
            TaskListStatusText.Text = If(String.IsNullOrWhiteSpace(message), "Process snapshot failed.", message)
            TaskListEmptyText.Text = "Process snapshot failed."
            TaskListEmptyText.Visibility = Visibility.Visible
            TaskListDetailsText.Text = TaskListStatusText.Text
            Return
        End If

        ' A null process list is treated as an empty list, which yields a successful snapshot with
        ' zero rows.
        For Each item As DeviceProcessDto In If(response.Processes, New List(Of DeviceProcessDto)())
            _allTaskListRows.Add(CreateTaskListRow(item))
        Next

        ' Reapplies the current search text, so an active search survives a refresh.
        ApplyTaskListFilter()

        ' When the filter leaves no rows, the details are reset explicitly because no selection
        ' will fill them.
        If _taskListRows.Count > 0 Then
            TaskListGrid.SelectedIndex = 0
        Else
            TaskListDetailsText.Text = "No process selected."
        End If

        ApplyDefaultGridSortIndicators()

        ' A CollectedAtUtc of MinValue is treated as missing and replaced by the current time. The
        ' value is converted to local time and shown in the culture's short "g" format, for
        ' example "Showing 3 of 120 process(es)".
        Dim collectedAt As DateTimeOffset = If(response.CollectedAtUtc = DateTimeOffset.MinValue, DateTimeOffset.Now, response.CollectedAtUtc)
        collectedAt = collectedAt.ToLocalTime()
        Dim collectedAtText As String = collectedAt.ToString("g", CultureInfo.CurrentCulture)
        TaskListStatusText.Text = $"Process snapshot loaded for {GetRemoteConsoleDeviceName()}. Showing {_taskListRows.Count} of {_allTaskListRows.Count} process(es). Collected {collectedAtText}."
    End Sub

    ''' <summary>
    ''' Rebuilds _taskListRows from _allTaskListRows on every call. A blank search keeps every row,
    ''' and null UI elements are tolerated.
    ''' </summary>
    Private Sub ApplyTaskListFilter()
        If _taskListRows Is Nothing Then
            Return
        End If

        Dim searchText As String = If(TaskListSearchTextBox?.Text, String.Empty).Trim()
        _taskListRows.Clear()

        For Each row As DeviceProcessRow In _allTaskListRows
            If String.IsNullOrWhiteSpace(searchText) OrElse ContainsTaskListSearchText(row, searchText) Then
                _taskListRows.Add(row)
            End If
        Next

        If TaskListEmptyText IsNot Nothing Then
            TaskListEmptyText.Visibility = If(_taskListRows.Count = 0, Visibility.Visible, Visibility.Collapsed)
            ' Distinguishes an empty snapshot from a search that matches nothing. The text is set
            ' even while the label is hidden.
            TaskListEmptyText.Text = If(_allTaskListRows.Count = 0, "No processes were returned.", "No processes match the current search.")
        End If

        If _taskListRows.Count = 0 AndAlso TaskListDetailsText IsNot Nothing Then
            TaskListDetailsText.Text = "No process selected."
        End If
    End Sub

    ''' <summary>
    ''' Accepts a null item. Missing values get these sort keys: a missing session sorts as -1,
    ''' before session 0. A missing working set and CPU time sort as 0, and StartedSortKey stays
    ''' nullable.
    ''' </summary>
    Private Shared Function CreateTaskListRow(item As DeviceProcessDto) As DeviceProcessRow
        ' The null-conditional reads lift each value to a nullable, so a null item yields Nothing
        ' for all of them.
        Dim startedAtUtc As DateTimeOffset? = item?.StartedAtUtc
        Dim totalProcessorTimeSeconds As Double? = item?.TotalProcessorTimeSeconds
        Dim sessionId As Integer? = item?.SessionId
        Dim workingSetBytes As Long? = item?.WorkingSetBytes
        Dim privateMemoryBytes As Long? = item?.PrivateMemoryBytes

        Return New DeviceProcessRow() With {
            .ProcessName = FormatValue(item?.ProcessName),
            .ProcessId = If(item Is Nothing, 0I, item.ProcessId),
            .UserName = FormatValue(item?.UserName),
            .SessionDisplay = If(sessionId.HasValue, sessionId.Value.ToString(CultureInfo.InvariantCulture), "-"),
            .SessionSortKey = If(sessionId.HasValue, sessionId.Value, -1),
            .WorkingSetDisplay = FormatBytes(workingSetBytes),
            .WorkingSetSortKey = If(workingSetBytes.HasValue, workingSetBytes.Value, 0L),
            .PrivateMemoryDisplay = FormatBytes(privateMemoryBytes),
            .CpuTimeDisplay = FormatCpuTime(totalProcessorTimeSeconds),
            .CpuTimeSortKey = If(totalProcessorTimeSeconds.HasValue, totalProcessorTimeSeconds.Value, 0R),
            .StartedDisplay = FormatDateTime(startedAtUtc, "-"),
            .StartedSortKey = startedAtUtc,
            .Path = FormatValue(item?.Path),
            .CommandLine = FormatValue(item?.CommandLine),
            .MainWindowTitle = FormatValue(item?.MainWindowTitle)
        }
    End Function

    ''' <summary>
    ''' The main window line is added only when the title is non-blank and not "-".
    ''' </summary>
    Private Sub UpdateTaskListDetails(row As DeviceProcessRow)
        If row Is Nothing Then
            TaskListDetailsText.Text = "Select a process to view details."
            Return
        End If

        Dim details As New StringBuilder()
        details.AppendLine($"Name: {row.ProcessName}")
        details.AppendLine($"PID: {row.ProcessId}")
        details.AppendLine($"User: {row.UserName}")
        details.AppendLine($"Session: {row.SessionDisplay}")
        details.AppendLine($"Path: {row.Path}")
        details.AppendLine($"Command line: {row.CommandLine}")
        details.AppendLine($"Started: {row.StartedDisplay}")
        details.AppendLine($"Memory: {row.WorkingSetDisplay}")
        details.AppendLine($"Private memory: {row.PrivateMemoryDisplay}")
        details.AppendLine($"CPU time: {row.CpuTimeDisplay}")

        If Not String.IsNullOrWhiteSpace(row.MainWindowTitle) AndAlso Not String.Equals(row.MainWindowTitle, "-", StringComparison.OrdinalIgnoreCase) Then
            details.AppendLine($"Main window: {row.MainWindowTitle}")
        End If

        TaskListDetailsText.Text = details.ToString().TrimEnd()
    End Sub

    ''' <summary>
    ''' Uses substring matching over five fields, unlike the prefix matching of type-ahead. The PID
    ''' is matched as invariant digits, so "23" finds PID 1234. A blank search returns False, which
    ''' ApplyTaskListFilter avoids by checking for blank first.
    ''' </summary>
    Private Shared Function ContainsTaskListSearchText(row As DeviceProcessRow, searchText As String) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(searchText) Then
            Return False
        End If

        Return ContainsText(row.ProcessName, searchText) _
            OrElse row.ProcessId.ToString(CultureInfo.InvariantCulture).IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse ContainsText(row.UserName, searchText) _
            OrElse ContainsText(row.Path, searchText) _
            OrElse ContainsText(row.CommandLine, searchText)
    End Function

    ''' <summary>
    ''' Kill Task is enabled only with permission and an allowed selection. For the tooltip,
    ''' "Permission denied." takes precedence over the selection's own reason.
    ''' </summary>
    Private Sub UpdateTaskListKillMenuState()
        Dim killMenuItem As MenuItem = GetTaskListKillTaskMenuItem()
        If killMenuItem Is Nothing Then
            Return
        End If

        Dim selection As TaskListKillSelection = GetTaskListKillSelection()
        Dim canExecute As Boolean = CanKillTask() AndAlso selection.IsAllowed
        killMenuItem.IsEnabled = canExecute
        killMenuItem.ToolTip = If(canExecute, Nothing, If(CanKillTask(), selection.DisabledReason, "Permission denied."))
    End Sub

    ''' <summary>
    ''' Treats the first context menu entry as the Kill Task item. It returns Nothing when the menu
    ''' is missing or empty, or when the first entry is not a MenuItem.
    ''' </summary>
    Private Function GetTaskListKillTaskMenuItem() As MenuItem
        If TaskListGrid?.ContextMenu Is Nothing OrElse TaskListGrid.ContextMenu.Items.Count = 0 Then
            Return Nothing
        End If

        Return TryCast(TaskListGrid.ContextMenu.Items(0), MenuItem)
    End Function

    ''' <summary>
    ''' Loading and cancellation also disable the item, but the tooltip only distinguishes missing
    ''' permission from everything else. Those cases therefore show the online-devices message.
    ''' </summary>
    Private Sub UpdateTaskListRunNewTaskMenuState()
        Dim runNewTaskMenuItem As MenuItem = GetTaskListRunNewTaskMenuItem()
        If runNewTaskMenuItem Is Nothing Then
            Return
        End If

        Dim canExecute As Boolean = CanStartProcess() AndAlso IsLiveState(_currentDeviceState) AndAlso Not _taskListLoading AndAlso Not _cancellation.IsCancellationRequested
        runNewTaskMenuItem.IsEnabled = canExecute
        runNewTaskMenuItem.ToolTip = If(canExecute, Nothing, If(CanStartProcess(), "Run New Task is available only for online connected devices.", "Permission denied."))
    End Sub

    ''' <summary>
    ''' Finds the item by its exact header text "Run New Task...", compared case-insensitively. A
    ''' non-string header never matches.
    ''' </summary>
    Private Function GetTaskListRunNewTaskMenuItem() As MenuItem
        If TaskListGrid?.ContextMenu Is Nothing Then
            Return Nothing
        End If

        For Each item As Object In TaskListGrid.ContextMenu.Items
            Dim menuItem As MenuItem = TryCast(item, MenuItem)
            If menuItem IsNot Nothing AndAlso String.Equals(TryCast(menuItem.Header, String), "Run New Task...", StringComparison.OrdinalIgnoreCase) Then
                Return menuItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' IsAllowed is set only after every check passes; each failing check returns with just
    ''' DisabledReason set. All selected rows must normalise to the same non-blank name, compared
    ''' case-insensitively. Two "chrome.exe" rows are allowed, but "chrome.exe" with "notepad.exe"
    ''' is not.
    ''' </summary>
    Private Function GetTaskListKillSelection() As TaskListKillSelection
        Dim selection As New TaskListKillSelection()

        If TaskListGrid Is Nothing Then
            selection.DisabledReason = "Task List is not available."
            Return selection
        End If

        selection.Rows = TaskListGrid.SelectedItems.OfType(Of DeviceProcessRow)().Where(Function(row) row IsNot Nothing).ToList()
        If selection.Rows.Count = 0 Then
            selection.DisabledReason = "Select a process to kill."
            Return selection
        End If

        Dim processNames As List(Of String) = selection.Rows.Select(Function(row) NormalizeTaskListProcessName(row.ProcessName)).ToList()
        If processNames.Any(Function(name) String.IsNullOrWhiteSpace(name)) Then
            selection.DisabledReason = "Processes with unknown names cannot be killed from Task List."
            Return selection
        End If

        Dim firstProcessName As String = processNames(0)
        If processNames.Any(Function(name) Not String.Equals(name, firstProcessName, StringComparison.OrdinalIgnoreCase)) Then
            selection.DisabledReason = "Kill Task is available for multiple selected rows only when every process name matches."
            Return selection
        End If

        ' The policy is evaluated once, on the first row's ProcessName as shown, not on its
        ' normalised form.
        selection.ProcessName = selection.Rows(0).ProcessName
        selection.PolicyDecision = _taskProcessKillPolicy.Evaluate(selection.ProcessName)
        If selection.PolicyDecision.IsBlocked Then
            selection.DisabledReason = If(String.IsNullOrWhiteSpace(selection.PolicyDecision.Message), $"{selection.ProcessName} is blocked by the Task List kill policy.", selection.PolicyDecision.Message)
            Return selection
        End If

        selection.IsAllowed = True
        Return selection
    End Function

End Class

End Namespace
