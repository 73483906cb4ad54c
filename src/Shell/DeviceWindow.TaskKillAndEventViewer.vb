Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' A lone "-" counts as no name, and null becomes empty.
    ''' </summary>
    Private Shared Function NormalizeTaskListProcessName(processName As String) As String
        Dim value As String = If(processName, String.Empty).Trim()
        If String.Equals(value, "-", StringComparison.OrdinalIgnoreCase) Then
            Return String.Empty
        End If

        Return value
    End Function

    ''' <summary>
    ''' One row names its process and PID. Several rows show a count and the PID list.
    ''' </summary>
    Private Function ConfirmTaskListKill(selection As TaskListKillSelection) As Boolean
        Dim builder As New StringBuilder()
        Dim deviceName As String = GetRemoteConsoleDeviceName()

        If selection.Rows.Count = 1 Then
            Dim row As DeviceProcessRow = selection.Rows(0)
            builder.AppendLine($"Kill {row.ProcessName} (PID {row.ProcessId}) on {deviceName}?")
        Else
            builder.AppendLine($"Kill {selection.Rows.Count} selected {selection.ProcessName} processes on {deviceName}?")
            builder.AppendLine($"Selected PIDs: {FormatTaskListKillPids(selection.Rows.Select(Function(row) row.ProcessId))}")
        End If

        builder.AppendLine()
        builder.AppendLine("This forcefully terminates the selected process and unsaved work may be lost.")

        ' A Warn policy adds the policy message, or a default line when the message is blank.
        If selection.PolicyDecision.Action = TaskProcessKillPolicyAction.Warn Then
            builder.AppendLine()
            builder.AppendLine("Policy warning:")
            builder.AppendLine(If(String.IsNullOrWhiteSpace(selection.PolicyDecision.Message), "This process is warning-listed by the Task List kill policy.", selection.PolicyDecision.Message))
        End If

        ' Warn-listed processes use the danger dialog. All other kills use the plain confirmation.
        If selection.PolicyDecision.Action = TaskProcessKillPolicyAction.Warn Then
            Return AlverixDialogService.ConfirmDanger(Me, "Kill Task", builder.ToString().TrimEnd())
        End If

        Return AlverixDialogService.Confirm(Me, "Kill Task", builder.ToString().TrimEnd())
    End Function

    ''' <summary>
    ''' Non-positive and repeated IDs are dropped, and at most 12 are listed. For example, 15
    ''' distinct IDs give the first 12 followed by ", and 3 more". Null input gives an empty string.
    ''' </summary>
    Private Shared Function FormatTaskListKillPids(processIds As IEnumerable(Of Integer)) As String
        Dim ids = If(processIds, Enumerable.Empty(Of Integer)()).
            Where(Function(processId) processId > 0).
            Distinct().
            ToList()

        If ids.Count <= 12 Then
            Return String.Join(", ", ids)
        End If

        Return $"{String.Join(", ", ids.Take(12))}, and {ids.Count - 12} more"
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: no response, unavailable reason, full success, partial success,
    ''' then failure. Null entries in Results are ignored. Returns the text it shows.
    ''' </summary>
    Private Function ApplyTaskListKillResponse(response As DeviceProcessKillResponseDto) As String
        If response Is Nothing Then
            TaskListStatusText.Text = "Kill Task did not return a result."
            Return TaskListStatusText.Text
        End If

        If Not String.IsNullOrWhiteSpace(response.UnavailableReason) Then
            TaskListStatusText.Text = response.UnavailableReason
            Return TaskListStatusText.Text
        End If

        Dim results = If(response.Results, New List(Of DeviceProcessKillResultDto)())
        Dim failures = results.Where(Function(item) item IsNot Nothing AndAlso Not item.Success).ToList()

        ' Full success needs at least one kill and no failed entries. Zero successes always ends
        ' in the failure branch.
        If response.SucceededCount > 0 AndAlso failures.Count = 0 Then
            TaskListStatusText.Text = $"Kill Task succeeded for {response.SucceededCount} process(es)."
            Return TaskListStatusText.Text
        End If

        If response.SucceededCount > 0 Then
            TaskListStatusText.Text = $"Kill Task partially succeeded: {response.SucceededCount} killed, {failures.Count} failed. {FormatTaskListKillFailures(failures)}"
            Return TaskListStatusText.Text
        End If

        ' The failure detail prefers ErrorMessage, then StatusMessage, then the per-PID failure
        ' list. That list may also be empty.
        Dim message As String = If(String.IsNullOrWhiteSpace(response.ErrorMessage), response.StatusMessage, response.ErrorMessage)
        TaskListStatusText.Text = $"Kill Task failed. {If(String.IsNullOrWhiteSpace(message), FormatTaskListKillFailures(failures), message)}"
        Return TaskListStatusText.Text
    End Function

    ''' <summary>
    ''' At most five failures are listed, with no count of the rest. Each shows its ErrorMessage, or
    ''' its Status when that is blank.
    ''' </summary>
    Private Shared Function FormatTaskListKillFailures(failedResults As IEnumerable(Of DeviceProcessKillResultDto)) As String
        Dim failures = (If(failedResults, Enumerable.Empty(Of DeviceProcessKillResultDto)())).
            Where(Function(item) item IsNot Nothing).
            Take(5).
            Select(Function(item) $"PID {item.ProcessId}: {If(String.IsNullOrWhiteSpace(item.ErrorMessage), item.Status, item.ErrorMessage)}").
            ToList()

        If failures.Count = 0 Then
            Return String.Empty
        End If

        Return String.Join("; ", failures)
    End Function

    ''' <summary>
    ''' Always asks through the danger dialog, whichever account is chosen. The prompt and the note
    ''' below key on the exact, untrimmed value "LoggedInUser"; every other value gets the SYSTEM
    ''' wording.
    ''' </summary>
    Private Function ConfirmRunNewTask(commandText As String, arguments As String, workingDirectory As String, runAs As String) As Boolean
        Dim runAsLabel As String = GetProcessStartRunAsLabel(runAs)
        Dim builder As New StringBuilder()

        If String.Equals(runAs, "LoggedInUser", StringComparison.OrdinalIgnoreCase) Then
            builder.AppendLine($"Run this task as the logged-in user on {GetRemoteConsoleDeviceName()}?")
        Else
            builder.AppendLine($"Run this task as SYSTEM on {GetRemoteConsoleDeviceName()}?")
        End If

        builder.AppendLine()
        builder.AppendLine($"Command: {commandText}")
        If Not String.IsNullOrWhiteSpace(arguments) Then
            builder.AppendLine($"Arguments: {arguments}")
        End If
        If Not String.IsNullOrWhiteSpace(workingDirectory) Then
            builder.AppendLine($"Working directory: {workingDirectory}")
        End If
        builder.AppendLine()
        If String.Equals(runAs, "LoggedInUser", StringComparison.OrdinalIgnoreCase) Then
            builder.AppendLine("Logged-in user tasks require the Alverix Agent to be running in the user session.")
        Else
            builder.AppendLine("SYSTEM tasks may run without a visible desktop window and may have elevated local privileges.")
        End If

        Return AlverixDialogService.ConfirmDanger(Me, $"Run New Task - {runAsLabel}", builder.ToString().TrimEnd())
    End Function

    ''' <summary>
    ''' Only a trimmed, case-insensitive "LoggedInUser" or "USER" gives the logged-in user label.
    ''' Any other value, including null or blank, is labelled SYSTEM.
    ''' </summary>
    Private Shared Function GetProcessStartRunAsLabel(runAs As String) As String
        If String.Equals((If(runAs, String.Empty)).Trim(), "LoggedInUser", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals((If(runAs, String.Empty)).Trim(), "USER", StringComparison.OrdinalIgnoreCase) Then
            Return "Logged-in user"
        End If

        Return "SYSTEM"
    End Function

    ''' <summary>
    ''' The value is in seconds. Null, zero or negative shows "-". For example, 90061 gives "1d
    ''' 01:01:01" and 3725 gives "01:02:05".
    ''' </summary>
    Private Shared Function FormatCpuTime(value As Double?) As String
        If Not value.HasValue OrElse value.Value <= 0 Then
            Return "-"
        End If

        Dim span As TimeSpan = TimeSpan.FromSeconds(value.Value)
        If span.TotalDays >= 1 Then
            Return $"{CInt(Math.Floor(span.TotalDays))}d {span.Hours:00}:{span.Minutes:00}:{span.Seconds:00}"
        End If

        Return $"{CInt(Math.Floor(span.TotalHours)):00}:{span.Minutes:00}:{span.Seconds:00}"
    End Function

    ''' <summary>
    ''' Before the catalog has loaded there is nothing to filter, so typing leaves the tree alone.
    ''' </summary>
    Private Sub EventViewerLogFilterTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _eventLogCatalogLoaded Then
            BuildEventLogTree(GetFilteredEventLogCatalog())
        End If
    End Sub

    Private Sub BuildFallbackEventLogTree()
        _eventLogCatalogLogs = New List(Of DeviceEventLogDto) From {
            New DeviceEventLogDto With {.LogName = "Application", .DisplayName = "Application", .FolderPath = "Windows Logs"},
            New DeviceEventLogDto With {.LogName = "Security", .DisplayName = "Security", .FolderPath = "Windows Logs"},
            New DeviceEventLogDto With {.LogName = "System", .DisplayName = "System", .FolderPath = "Windows Logs"}
        }
        BuildEventLogTree(GetFilteredEventLogCatalog())
        ' The flag is set after the first build. Filter text typed before this point still
        ' applies, because the catalog reads the current box text.
        _eventLogCatalogLoaded = True
    End Sub

    ''' <summary>
    ''' A blank filter returns the stored list itself. Otherwise a log matches when its LogName,
    ''' DisplayName or FolderPath contains the text, ignoring case.
    ''' </summary>
    Private Function GetFilteredEventLogCatalog() As IEnumerable(Of DeviceEventLogDto)
        Dim filterText As String = (If(EventViewerLogFilterTextBox?.Text, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(filterText) Then
            Return _eventLogCatalogLogs
        End If

        Return _eventLogCatalogLogs.Where(Function(log) ContainsEventLogFilterText(log.LogName, filterText) OrElse
                                                      ContainsEventLogFilterText(log.DisplayName, filterText) OrElse
                                                      ContainsEventLogFilterText(log.FolderPath, filterText)).ToList()
    End Function

    ''' <summary>
    ''' Null or whitespace fields never match.
    ''' </summary>
    Private Shared Function ContainsEventLogFilterText(value As String, filterText As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso value.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Both top-level folders are created and expanded before any log is added, so they always
    ''' appear first, even when the filter leaves them empty.
    ''' </summary>
    Private Sub BuildEventLogTree(logs As IEnumerable(Of DeviceEventLogDto))
        _eventLogTreeRows.Clear()
        GetOrCreateEventLogFolder(_eventLogTreeRows, "Windows Logs").IsExpanded = True
        GetOrCreateEventLogFolder(_eventLogTreeRows, "Applications and Services Logs").IsExpanded = True

        Dim catalogLogs As List(Of DeviceEventLogDto) = (If(logs, Enumerable.Empty(Of DeviceEventLogDto)())).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.LogName)).
            ToList()

        ' Application is put back at the front whenever it is missing, even when the filter text
        ' excludes it, so the tree always has at least one log.
        If Not catalogLogs.Any(Function(item) String.Equals(item.LogName, "Application", StringComparison.OrdinalIgnoreCase)) Then
            catalogLogs.Insert(0, New DeviceEventLogDto With {
                .LogName = "Application",
                .DisplayName = "Application",
                .FolderPath = "Windows Logs"
            })
        End If

        For Each item In catalogLogs
            AddEventLogTreeItem(item)
        Next

        EventViewerSelectedLogText.Text = _selectedEventLogDisplayName
    End Sub

    ''' <summary>
    ''' A blank FolderPath goes under "Applications and Services Logs". Paths split on "/" or "\"
    ''' and drop empty segments, so "Microsoft/Windows//PowerShell" nests three folders deep.
    ''' </summary>
    Private Sub AddEventLogTreeItem(logItem As DeviceEventLogDto)
        Dim folderPath As String = (If(logItem.FolderPath, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(folderPath) Then
            folderPath = "Applications and Services Logs"
        End If

        Dim currentItems = _eventLogTreeRows
        For Each segment In folderPath.Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim folder = GetOrCreateEventLogFolder(currentItems, segment.Trim())
            If String.Equals(folder.DisplayName, "Windows Logs", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(folder.DisplayName, "Applications and Services Logs", StringComparison.OrdinalIgnoreCase) Then
                folder.IsExpanded = True
            End If

            currentItems = folder.Children
        Next

        Dim logName As String = If(String.IsNullOrWhiteSpace(logItem.DisplayName), logItem.LogName, logItem.DisplayName.Trim())
        ' Duplicates are detected by LogName, case-insensitively, within the same folder. The
        ' first entry keeps its display name.
        If Not currentItems.Any(Function(item) String.Equals(item.LogName, logItem.LogName, StringComparison.OrdinalIgnoreCase)) Then
            currentItems.Add(New EventLogTreeNode With {
                .DisplayName = logName,
                .LogName = logItem.LogName.Trim()
            })
        End If
    End Sub

    ''' <summary>
    ''' Matching is by DisplayName, case-insensitive, so the first casing seen wins. A blank name
    ''' becomes "Other".
    ''' </summary>
    Private Shared Function GetOrCreateEventLogFolder(collection As ObservableCollection(Of EventLogTreeNode), displayName As String) As EventLogTreeNode
        Dim folderName As String = (If(displayName, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(folderName) Then
            folderName = "Other"
        End If

        Dim existing = collection.FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                                      String.Equals(item.DisplayName, folderName, StringComparison.OrdinalIgnoreCase))
        If existing IsNot Nothing Then
            Return existing
        End If

        Dim folder = New EventLogTreeNode With {.DisplayName = folderName}
        collection.Add(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Rows and selection are cleared first, so every early return leaves an empty grid rather than
    ''' stale events.
    ''' </summary>
    Private Sub ApplyEventViewerResponse(response As DeviceEventsQueryResponseDto)
        _eventViewerRows.Clear()
        EventViewerGrid.SelectedItem = Nothing

        If response Is Nothing Then
            EventViewerStatusText.Text = "Event data was not returned."
            EventViewerEmptyText.Text = "No event data was returned."
            EventViewerEmptyText.Visibility = Visibility.Visible
            UpdateEventViewerDetailsSeverity(Nothing)
            SetEventViewerDetailsText("No event selected.")
            Return
        End If

        If Not String.IsNullOrWhiteSpace(response.UnavailableReason) Then
            EventViewerStatusText.Text = response.UnavailableReason
            EventViewerEmptyText.Text = response.UnavailableReason
            EventViewerEmptyText.Visibility = Visibility.Visible
            UpdateEventViewerDetailsSeverity(Nothing)
            SetEventViewerDetailsText(response.UnavailableReason)
            Return
        End If

        If Not response.Success Then
            Dim errorMessage As String = If(String.IsNullOrWhiteSpace(response.ErrorMessage), response.StatusMessage, response.ErrorMessage)
            EventViewerStatusText.Text = If(String.IsNullOrWhiteSpace(errorMessage), "Event query failed.", errorMessage)
            EventViewerEmptyText.Text = "Event query failed."
            EventViewerEmptyText.Visibility = Visibility.Visible
            UpdateEventViewerDetailsSeverity(Nothing)
            SetEventViewerDetailsText(EventViewerStatusText.Text)
            Return
        End If

        For Each item In If(response.Events, New List(Of DeviceEventRecordDto)())
            _eventViewerRows.Add(CreateEventViewerRow(item))
        Next

        ' The empty-grid message depends on whether the response carried search text.
        If _eventViewerRows.Count = 0 Then
            EventViewerEmptyText.Text = If(String.IsNullOrWhiteSpace(response.SearchText), "No matching events were returned.", "No events matched the current filter and search.")
            EventViewerEmptyText.Visibility = Visibility.Visible
            UpdateEventViewerDetailsSeverity(Nothing)
            SetEventViewerDetailsText("No event selected.")
        Else
            EventViewerEmptyText.Visibility = Visibility.Collapsed
            ' Selecting the first row raises SelectionChanged, which fills the details pane.
            EventViewerGrid.SelectedIndex = 0
        End If

        ApplyDefaultGridSortIndicators()
        ' MinValue is treated as an unset collection time, so the status shows the current local
        ' time instead.
        Dim collectedAtUtc As DateTimeOffset = If(response.CollectedAtUtc = DateTimeOffset.MinValue, DateTimeOffset.Now, response.CollectedAtUtc)
        collectedAtUtc = collectedAtUtc.ToLocalTime()
        Dim collected As String = collectedAtUtc.ToString("g", CultureInfo.CurrentCulture)
        Dim searchSummary As String = If(String.IsNullOrWhiteSpace(response.SearchText), String.Empty, $" Search: ""{response.SearchText}"".")
        EventViewerStatusText.Text = $"{response.LogName} events loaded for {GetRemoteConsoleDeviceName()}. Returned {_eventViewerRows.Count} event(s). Collected {collected}.{searchSummary}"
    End Sub

    ''' <summary>
    ''' Accepts a null record. Text fields become "-" or empty, and EventId becomes 0.
    ''' </summary>
    Private Shared Function CreateEventViewerRow(item As DeviceEventRecordDto) As DeviceEventViewerRow
        Dim timeCreated As DateTimeOffset? = Nothing
        If item IsNot Nothing AndAlso item.TimeCreatedUtc.HasValue Then
            timeCreated = item.TimeCreatedUtc.Value.ToLocalTime()
        End If

        Dim message As String = (If(item?.Message, String.Empty)).Trim()
        Dim severity As String = GetEventSeverity(If(item IsNot Nothing, item.Level, Nothing), If(item?.LevelDisplayName, String.Empty))

        Return New DeviceEventViewerRow With {
            .RecordId = If(item IsNot Nothing, item.RecordId, Nothing),
            .Timestamp = If(timeCreated.HasValue, timeCreated.Value.ToString("g", CultureInfo.CurrentCulture), "-"),
            .TimestampSortKey = timeCreated,
            .Level = If(String.IsNullOrWhiteSpace(item?.LevelDisplayName), "-", item.LevelDisplayName),
            .Severity = severity,
            .SeverityGlyph = GetEventSeverityGlyph(severity),
            .ProviderName = If(item?.ProviderName, String.Empty),
            .EventId = If(item Is Nothing, 0UI, item.EventId),
            .TaskCategory = If(String.IsNullOrWhiteSpace(item?.TaskDisplayName), "-", item.TaskDisplayName),
            .MessagePreview = BuildEventMessagePreview(message),
            .Message = message,
            .LogName = If(item?.LogName, String.Empty),
            .MachineName = If(item?.MachineName, String.Empty)
        }
    End Function

    ''' <summary>
    ''' A numeric level 1–4 decides first: 1 and 2 are Error, 3 Warning, 4 Information. Other
    ''' values, such as 0 or 5, fall back to the display name; for example level 0 named
    ''' "Information" gives Information. Anything unmatched is Neutral.
    ''' </summary>
    Private Shared Function GetEventSeverity(level As Integer?, levelDisplayName As String) As String
        If level.HasValue Then
            Select Case level.Value
                Case 1, 2
                    Return "Error"
                Case 3
                    Return "Warning"
                Case 4
                    Return "Information"
            End Select
        End If

        If String.Equals(levelDisplayName, "Critical", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(levelDisplayName, "Error", StringComparison.OrdinalIgnoreCase) Then
            Return "Error"
        End If

        If String.Equals(levelDisplayName, "Warning", StringComparison.OrdinalIgnoreCase) Then
            Return "Warning"
        End If

        If String.Equals(levelDisplayName, "Information", StringComparison.OrdinalIgnoreCase) Then
            Return "Information"
        End If

        Return "Neutral"
    End Function

    ''' <summary>
    ''' Error and Warning share the same glyph and differ only by brush. Neutral shows "i", like
    ''' Information.
    ''' </summary>
    Private Shared Function GetEventSeverityGlyph(severity As String) As String
        If String.Equals(severity, "Error", StringComparison.OrdinalIgnoreCase) Then
            Return "!"
        End If

        If String.Equals(severity, "Warning", StringComparison.OrdinalIgnoreCase) Then
            Return "!"
        End If

        Return "i"
    End Function

    ''' <summary>
    ''' Line breaks become spaces so the preview fits one grid row. Text over 180 characters is cut
    ''' to 180 plus "...", at most 183 characters.
    ''' </summary>
    Private Shared Function BuildEventMessagePreview(message As String) As String
        Dim value As String = (If(message, String.Empty)).Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Trim()
        If value.Length <= 180 Then
            Return value
        End If

        Return value.Substring(0, 180) & "..."
    End Function

    ''' <summary>
    ''' Record ID and Machine lines appear only when present. IDs use the invariant culture, so they
    ''' never get group separators.
    ''' </summary>
    Private Sub EventViewerGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim row As DeviceEventViewerRow = TryCast(EventViewerGrid.SelectedItem, DeviceEventViewerRow)
        If row Is Nothing Then
            UpdateEventViewerDetailsSeverity(Nothing)
            SetEventViewerDetailsText("Select an event to view details.")
            Return
        End If

        UpdateEventViewerDetailsSeverity(row)
        Dim builder As New StringBuilder()
        builder.AppendLine($"Timestamp: {row.Timestamp}")
        builder.AppendLine($"Log: {row.LogName}")
        builder.AppendLine($"Level: {row.Level}")
        builder.AppendLine($"Source: {row.ProviderName}")
        builder.AppendLine($"Event ID: {row.EventId.ToString(CultureInfo.InvariantCulture)}")
        builder.AppendLine($"Task Category: {row.TaskCategory}")
        If row.RecordId.HasValue Then
            builder.AppendLine($"Record ID: {row.RecordId.Value.ToString(CultureInfo.InvariantCulture)}")
        End If
        If Not String.IsNullOrWhiteSpace(row.MachineName) Then
            builder.AppendLine($"Machine: {row.MachineName}")
        End If
        builder.AppendLine()
        builder.AppendLine(If(String.IsNullOrWhiteSpace(row.Message), "No message text was returned.", row.Message))
        SetEventViewerDetailsText(builder.ToString().TrimEnd())
    End Sub

    Private Sub EventViewerDetailsSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        RenderEventViewerDetailsText()
    End Sub

    ''' <summary>
    ''' The raw text is kept so a change to the search box can re-highlight it without rebuilding
    ''' the details.
    ''' </summary>
    Private Sub SetEventViewerDetailsText(text As String)
        _eventViewerDetailsRawText = If(text, String.Empty)
        RenderEventViewerDetailsText()
    End Sub

    Private Sub RenderEventViewerDetailsText()
        RenderHighlightedDetailsText(EventViewerDetailsText, _eventViewerDetailsRawText, EventViewerDetailsSearchTextBox?.Text)
    End Sub

    ''' <summary>
    ''' Returns quietly until all three badge controls exist. A null row resets the badge to the
    ''' info style, which Neutral events also use.
    ''' </summary>
    Private Sub UpdateEventViewerDetailsSeverity(row As DeviceEventViewerRow)
        If EventViewerDetailsHeaderText Is Nothing OrElse
           EventViewerDetailsSeverityGlyph Is Nothing OrElse
           EventViewerDetailsSeverityBadge Is Nothing Then
            Return
        End If

        If row Is Nothing Then
            EventViewerDetailsHeaderText.Text = "Selected event"
            EventViewerDetailsSeverityGlyph.Text = "i"
            EventViewerDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityInfoBackgroundBrush")
            EventViewerDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityInfoBrush")
            EventViewerDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityInfoBrush")
            Return
        End If

        EventViewerDetailsHeaderText.Text = $"{row.Level} event"
        EventViewerDetailsSeverityGlyph.Text = row.SeverityGlyph

        If String.Equals(row.Severity, "Error", StringComparison.OrdinalIgnoreCase) Then
            EventViewerDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityErrorBackgroundBrush")
            EventViewerDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityErrorBrush")
            EventViewerDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityErrorBrush")
        ElseIf String.Equals(row.Severity, "Warning", StringComparison.OrdinalIgnoreCase) Then
            EventViewerDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityWarningBackgroundBrush")
            EventViewerDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityWarningBrush")
            EventViewerDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityWarningBrush")
        Else
            EventViewerDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityInfoBackgroundBrush")
            EventViewerDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityInfoBrush")
            EventViewerDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityInfoBrush")
        End If
    End Sub

End Class
End Namespace
