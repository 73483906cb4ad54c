' Drives several tabs of the device window: the event viewer filter controls, the audit log grid
' and its details pane, the hardware support links, and the enabled state of the package buttons.
' ApplyAuditLogResponse turns server DTOs into grid rows and selects the first row. That selection
' raises AuditLogGrid_SelectionChanged, which builds a text report and stores it in
' _auditLogDetailsRawText. RenderHighlightedDetailsText then redraws that stored text whenever
' either the report or the details search box changes. The package buttons are recomputed from
' permission checks combined with the selected row's status. Package-task notifications are
' marshalled to the UI thread and merged through the in-flight and pending flags.
Imports System.ComponentModel
Imports System.Text
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports Alverix.Studio.ViewModels

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Splits rawText into runs so that each case-insensitive match of searchText gets a
    ''' highlighted background and the text between matches stays plain. For example, the text
    ''' "Error: error" searched for "error" gives a highlighted "Error", a plain ": " and a
    ''' highlighted "error".
    ''' </summary>
    Private Shared Sub RenderHighlightedDetailsText(target As TextBlock,
                                                    rawText As String,
                                                    searchText As String)
        If target Is Nothing Then
            Return
        End If

        ' Clearing the runs first means a blank text leaves the block empty instead of still
        ' showing the previously rendered details.
        target.Inlines.Clear()

        Dim text = If(rawText, String.Empty)
        ' The search is trimmed, so a search made only of spaces falls through to plain rendering,
        ' and leading or trailing spaces typed in the box are ignored when matching.
        Dim search = If(searchText, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return
        End If

        If String.IsNullOrWhiteSpace(search) Then
            target.Inlines.Add(New Run(text))
            Return
        End If

        ' One brush instance is shared by every highlighted run created in this render.
        Dim highlightBrush = New SolidColorBrush(Color.FromRgb(&H6B, &H5E, &H22))
        Dim index = 0
        While index < text.Length
            ' Each scan starts at the end of the previous match, so matches never overlap: "aaa"
            ' searched for "aa" highlights only the first two characters.
            Dim matchIndex = text.IndexOf(search, index, StringComparison.OrdinalIgnoreCase)
            If matchIndex < 0 Then
                ' When no match remains, the rest of the text is emitted as one plain run and the
                ' loop ends.
                target.Inlines.Add(New Run(text.Substring(index)))
                Exit While
            End If

            ' This skips an empty plain run when a match begins exactly where the previous match
            ' ended.
            If matchIndex > index Then
                target.Inlines.Add(New Run(text.Substring(index, matchIndex - index)))
            End If

            target.Inlines.Add(New Run(text.Substring(matchIndex, search.Length)) With {
                .Background = highlightBrush
            })
            ' The search is non-blank at this point, so its length is at least one and index
            ' always advances, which guarantees the loop terminates.
            index = matchIndex + search.Length
        End While
    End Sub

    ''' <summary>
    ''' Returns gray when the key is not found or the resource is not a Brush, so the severity badge
    ''' always receives a brush.
    ''' </summary>
    Private Function TryGetBrushResource(resourceKey As String) As Brush
        Dim value = TryCast(TryFindResource(resourceKey), Brush)
        Return If(value, Brushes.Gray)
    End Function

    ''' <summary>
    ''' Switches all event viewer filter controls on or off together. Each control is checked for
    ''' Nothing, so a call made before the named elements exist does nothing.
    ''' </summary>
    Private Sub SetEventViewerControlsEnabled(isEnabled As Boolean)
        If EventViewerLogDropDownButton IsNot Nothing Then EventViewerLogDropDownButton.IsEnabled = isEnabled
        If EventViewerLevelComboBox IsNot Nothing Then EventViewerLevelComboBox.IsEnabled = isEnabled
        If EventViewerMaxComboBox IsNot Nothing Then EventViewerMaxComboBox.IsEnabled = isEnabled
        If EventViewerSearchTextBox IsNot Nothing Then EventViewerSearchTextBox.IsEnabled = isEnabled
        If EventViewerRefreshButton IsNot Nothing Then EventViewerRefreshButton.IsEnabled = isEnabled
    End Sub

    ''' <summary>
    ''' Falls back to the "Application" log when no log name has been chosen or the stored name is
    ''' blank.
    ''' </summary>
    Private Function GetSelectedEventLogName() As String
        If String.IsNullOrWhiteSpace(_selectedEventLogName) Then
            Return "Application"
        End If
        Return _selectedEventLogName
    End Function

    Private Function GetSelectedEventLevel() As String
        Return GetSelectedComboTag(EventViewerLevelComboBox, "All")
    End Function

    ''' <summary>
    ''' Parses the selected item's Tag and clamps the result to the range 1..500. A tag of "1000"
    ''' gives 500, "0" gives 1, and a missing or non-numeric tag gives 200.
    ''' </summary>
    Private Function GetSelectedEventMaxEvents() As Integer
        Dim value As Integer
        If Integer.TryParse(GetSelectedComboTag(EventViewerMaxComboBox, "200"), value) Then
            Return Math.Min(500, Math.Max(1, value))
        End If
        Return 200
    End Function

    ''' <summary>
    ''' Trims the box text and caps it at 200 characters. A missing search box gives an empty
    ''' string.
    ''' </summary>
    Private Function GetEventViewerSearchText() As String
        Dim raw = If(EventViewerSearchTextBox?.Text, String.Empty).Trim()
        If raw.Length > 200 Then
            Return raw.Substring(0, 200)
        End If
        Return raw
    End Function

    ''' <summary>
    ''' Rebuilds the audit grid from one query response. It clears the old rows and selection, adds
    ''' one row per event, picks an empty-state message or selects the first row, resets the sort
    ''' indicators and writes the status line.
    ''' </summary>
    Private Sub ApplyAuditLogResponse(response As AuditQueryResponseDto)
        _auditLogRows.Clear()
        AuditLogGrid.SelectedItem = Nothing

        ' A null response resets the details pane and badge explicitly, because no selection
        ' change will happen to update them.
        If response Is Nothing Then
            AuditLogStatusText.Text = "Device audit events were not returned."
            AuditLogEmptyText.Text = "No device audit events were returned."
            AuditLogEmptyText.Visibility = Visibility.Visible
            UpdateAuditLogDetailsSeverity(Nothing)
            SetAuditLogDetailsText("No audit event selected.")
            Return
        End If

        ' A response whose Events list is Nothing is treated the same as an empty list.
        For Each item In If(response.Events, New List(Of AuditEventDto)())
            _auditLogRows.Add(CreateAuditLogRow(item))
        Next

        If _auditLogRows.Count = 0 Then
            ' Which empty message appears depends on what the search box holds now, not on the
            ' search text that was sent with the query.
            AuditLogEmptyText.Text = If(String.IsNullOrWhiteSpace(GetAuditLogSearchText()),
                                        "No audit events were returned for this device.",
                                        "No device audit events matched the current search.")
            AuditLogEmptyText.Visibility = Visibility.Visible
            UpdateAuditLogDetailsSeverity(Nothing)
            SetAuditLogDetailsText("No audit event selected.")
        Else
            AuditLogEmptyText.Visibility = Visibility.Collapsed
            ' Selecting index 0 raises AuditLogGrid_SelectionChanged, which fills the details pane
            ' and the severity badge for the first row.
            AuditLogGrid.SelectedIndex = 0
        End If

        ApplyDefaultGridSortIndicators()

        Dim searchSuffix = If(String.IsNullOrWhiteSpace(GetAuditLogSearchText()), String.Empty, $" Search: ""{GetAuditLogSearchText()}"".")
        ' For example, HasMore with ReturnedCount 200 and TotalCount 950 gives " Showing first 200
        ' of 950.", while a complete result gives " Returned 200 event(s)."
        Dim countSuffix = If(response.HasMore,
                             $" Showing first {response.ReturnedCount} of {response.TotalCount}.",
                             $" Returned {response.ReturnedCount} event(s).")
        AuditLogStatusText.Text = $"Audit events loaded for {GetRemoteConsoleDeviceName()}.{countSuffix}{searchSuffix}"
    End Sub

    ''' <summary>
    ''' Flattens one audit DTO into a display row. Every string field falls back to empty rather
    ''' than Nothing, so a null item still produces a row with empty values and a MinValue sort key.
    ''' </summary>
    Private Shared Function CreateAuditLogRow(item As AuditEventDto) As DeviceAuditLogRow
        ' The sort key keeps the local-time DateTimeOffset, so the grid can sort events
        ' chronologically instead of by the culture-formatted Timestamp string.
        Dim timestampSortKey = If(item Is Nothing, DateTimeOffset.MinValue, item.TimestampUtc.ToLocalTime())
        Dim severity = NormalizeAuditSeverity(If(item?.Severity, String.Empty), If(item?.Result, String.Empty))
        Dim reason = If(item?.Reason, String.Empty)
        Dim reasonPreview = If(item?.ReasonPreview, String.Empty)
        ' When the server sends no preview, the full text is used instead. Either one is then
        ' passed through BuildEventMessagePreview.
        If String.IsNullOrWhiteSpace(reasonPreview) Then
            reasonPreview = reason
        End If
        Dim message = If(item?.Message, String.Empty)
        Dim messagePreview = If(item?.MessagePreview, String.Empty)
        If String.IsNullOrWhiteSpace(messagePreview) Then
            messagePreview = message
        End If

        Dim commandId = String.Empty
        ' The nullable CommandId is written in the hyphenated "D" Guid form. It stays empty when
        ' absent, so the details report leaves its line out.
        Dim nullableCommandId = If(item IsNot Nothing, item.CommandId, Nothing)
        If nullableCommandId IsNot Nothing Then
            commandId = nullableCommandId.Value.ToString("D")
        End If

        Dim sensitiveDataRedacted = String.Empty
        ' This value becomes text only when present. An empty string tells
        ' AuditLogGrid_SelectionChanged to omit the SensitiveDataRedacted line.
        Dim nullableSensitiveDataRedacted = If(item IsNot Nothing, item.SensitiveDataRedacted, Nothing)
        If nullableSensitiveDataRedacted IsNot Nothing Then
            sensitiveDataRedacted = nullableSensitiveDataRedacted.Value.ToString()
        End If

        Return New DeviceAuditLogRow With {
            .EventId = If(item Is Nothing, Guid.Empty, item.EventId),
            .Timestamp = If(item Is Nothing OrElse item.TimestampUtc = DateTimeOffset.MinValue,
                            "-",
                            timestampSortKey.ToString("g", Globalization.CultureInfo.CurrentCulture)),
            .TimestampSortKey = timestampSortKey,
            .EventType = If(item?.EventType, String.Empty),
            .Category = If(item?.Category, String.Empty),
            .Severity = severity,
            .SeverityGlyph = GetEventSeverityGlyph(severity),
            .Actor = GetAuditActorDisplay(item),
            .Source = GetAuditSourceDisplay(item),
            .Target = GetAuditTargetDisplay(item),
            .CommandName = If(item?.CommandName, String.Empty),
            .Result = If(item?.Result, String.Empty),
            .Reason = reason,
            .ReasonPreview = BuildEventMessagePreview(reasonPreview),
            .Message = message,
            .MessagePreview = BuildEventMessagePreview(messagePreview),
            .DetailsJson = If(item?.DetailsJson, String.Empty),
            .TaskId = If(item?.TaskId, String.Empty),
            .CommandId = commandId,
            .SensitiveDataRedacted = sensitiveDataRedacted
        }
    End Function

    ''' <summary>
    ''' Reduces any event to Error, Warning or Information. A recognised severity is recased, so
    ''' "WARNING" becomes "Warning". Otherwise a Failed, Rejected or Denied result is raised to
    ''' Warning. Everything else, such as severity "Critical" with result "Success", becomes
    ''' Information.
    ''' </summary>
    Private Shared Function NormalizeAuditSeverity(severity As String, result As String) As String
        If String.Equals(severity, "Error", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(severity, "Warning", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(severity, "Information", StringComparison.OrdinalIgnoreCase) Then
            ' Lower-casing before ToTitleCase gives one fixed capitalisation, so the later
            ' ordinal-ignore-case comparisons and the glyph lookup see a consistent label.
            Return Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(severity.ToLowerInvariant())
        End If

        If String.Equals(result, "Failed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(result, "Rejected", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(result, "Denied", StringComparison.OrdinalIgnoreCase) Then
            Return "Warning"
        End If

        Return "Information"
    End Function

    ''' <summary>
    ''' Returns the first non-blank value in this order: ActorUsername, ActorDisplayName, Actor,
    ''' then OperatorUsername. It returns "-" when all are blank and an empty string for a null
    ''' item.
    ''' </summary>
    Private Shared Function GetAuditActorDisplay(item As AuditEventDto) As String
        If item Is Nothing Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(item.ActorUsername) Then
            Return item.ActorUsername
        End If

        If Not String.IsNullOrWhiteSpace(item.ActorDisplayName) Then
            Return item.ActorDisplayName
        End If

        If Not String.IsNullOrWhiteSpace(item.Actor) Then
            Return item.Actor
        End If

        If Not String.IsNullOrWhiteSpace(item.OperatorUsername) Then
            Return item.OperatorUsername
        End If

        Return "-"
    End Function

    ''' <summary>
    ''' Combines the source name and IP as "name IP" when both are present. Otherwise it returns
    ''' whichever one is present, or an empty string when neither is.
    ''' </summary>
    Private Shared Function GetAuditSourceDisplay(item As AuditEventDto) As String
        If item Is Nothing Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(item.SourceIp) AndAlso
           Not String.IsNullOrWhiteSpace(item.Source) Then
            Return $"{item.Source} {item.SourceIp}"
        End If

        If Not String.IsNullOrWhiteSpace(item.Source) Then
            Return item.Source
        End If

        If Not String.IsNullOrWhiteSpace(item.SourceIp) Then
            Return item.SourceIp
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Prefers readable names over identifiers: TargetDeviceName, then TargetName, then the
    ''' TargetDeviceId Guid in "D" form, then the free-form TargetId. It returns "-" when none of
    ''' them is set.
    ''' </summary>
    Private Shared Function GetAuditTargetDisplay(item As AuditEventDto) As String
        If item Is Nothing Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(item.TargetDeviceName) Then
            Return item.TargetDeviceName
        End If

        If Not String.IsNullOrWhiteSpace(item.TargetName) Then
            Return item.TargetName
        End If

        If item.TargetDeviceId.HasValue Then
            Return item.TargetDeviceId.Value.ToString("D")
        End If

        If Not String.IsNullOrWhiteSpace(item.TargetId) Then
            Return item.TargetId
        End If

        Return "-"
    End Function

    ''' <summary>
    ''' Builds a plain-text report for the selected row. Fixed fields always appear, with a blank
    ''' Reason shown as "-". TaskId, CommandId and SensitiveDataRedacted appear only when non-blank.
    ''' The message follows after a blank line, and DetailsJson after another blank line when
    ''' present. With no selection, a prompt is shown instead.
    ''' </summary>
    Private Sub AuditLogGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim row = TryCast(AuditLogGrid.SelectedItem, DeviceAuditLogRow)
        If row Is Nothing Then
            UpdateAuditLogDetailsSeverity(Nothing)
            SetAuditLogDetailsText("Select an audit event to view details.")
            Return
        End If

        UpdateAuditLogDetailsSeverity(row)

        Dim sb = New StringBuilder()
        sb.AppendLine($"EventId: {row.EventId:D}")
        sb.AppendLine($"Timestamp: {row.Timestamp}")
        sb.AppendLine($"EventType: {row.EventType}")
        sb.AppendLine($"Category: {row.Category}")
        sb.AppendLine($"Severity: {row.Severity}")
        sb.AppendLine($"Actor: {row.Actor}")
        sb.AppendLine($"Source: {row.Source}")
        sb.AppendLine($"Target: {row.Target}")
        sb.AppendLine($"CommandName: {row.CommandName}")
        sb.AppendLine($"Result: {row.Result}")
        sb.AppendLine($"Reason: {If(String.IsNullOrWhiteSpace(row.Reason), "-", row.Reason)}")
        If Not String.IsNullOrWhiteSpace(row.TaskId) Then
            sb.AppendLine($"TaskId: {row.TaskId}")
        End If
        If Not String.IsNullOrWhiteSpace(row.CommandId) Then
            sb.AppendLine($"CommandId: {row.CommandId}")
        End If
        If Not String.IsNullOrWhiteSpace(row.SensitiveDataRedacted) Then
            sb.AppendLine($"SensitiveDataRedacted: {row.SensitiveDataRedacted}")
        End If
        sb.AppendLine()
        sb.AppendLine(If(String.IsNullOrWhiteSpace(row.Message), "No message text was returned.", row.Message))
        If Not String.IsNullOrWhiteSpace(row.DetailsJson) Then
            sb.AppendLine()
            sb.AppendLine("DetailsJson:")
            sb.AppendLine(row.DetailsJson)
        End If

        ' TrimEnd removes the newline left by the last AppendLine, so the rendered text ends
        ' without a trailing blank line.
        SetAuditLogDetailsText(sb.ToString().TrimEnd())
    End Sub

    ''' <summary>
    ''' Typing in the details search box re-renders the stored report rather than rebuilding it from
    ''' the row, so only the highlighting changes.
    ''' </summary>
    Private Sub AuditLogDetailsSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        RenderAuditLogDetailsText()
    End Sub

    ''' <summary>
    ''' The unhighlighted text is kept in _auditLogDetailsRawText as the only source for rendering.
    ''' The highlighted runs can then be rebuilt at any time without losing the original text.
    ''' </summary>
    Private Sub SetAuditLogDetailsText(text As String)
        _auditLogDetailsRawText = If(text, String.Empty)
        RenderAuditLogDetailsText()
    End Sub

    Private Sub RenderAuditLogDetailsText()
        RenderHighlightedDetailsText(AuditLogDetailsText,
                                     _auditLogDetailsRawText,
                                     If(AuditLogDetailsSearchTextBox?.Text, String.Empty))
    End Sub

    ''' <summary>
    ''' Returns without changes if any of the three header elements is missing. A null row gets the
    ''' neutral Info styling with an "i" glyph.
    ''' </summary>
    Private Sub UpdateAuditLogDetailsSeverity(row As DeviceAuditLogRow)
        If AuditLogDetailsHeaderText Is Nothing Then
            Return
        End If
        If AuditLogDetailsSeverityGlyph Is Nothing Then
            Return
        End If
        If AuditLogDetailsSeverityBadge Is Nothing Then
            Return
        End If

        If row Is Nothing Then
            AuditLogDetailsHeaderText.Text = "Selected audit event"
            AuditLogDetailsSeverityGlyph.Text = "i"
            AuditLogDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityInfoBackgroundBrush")
            AuditLogDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityInfoBrush")
            AuditLogDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityInfoBrush")
            Return
        End If

        ' The header text is built from Result rather than Severity, so a denied event reads
        ' "Denied audit event". An empty Result leaves only " audit event".
        AuditLogDetailsHeaderText.Text = $"{row.Result} audit event"
        AuditLogDetailsSeverityGlyph.Text = row.SeverityGlyph
        ' Severity has already been normalised to one of three labels, so the Else branch covers
        ' Information.
        If String.Equals(row.Severity, "Error", StringComparison.OrdinalIgnoreCase) Then
            AuditLogDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityErrorBackgroundBrush")
            AuditLogDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityErrorBrush")
            AuditLogDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityErrorBrush")
        ElseIf String.Equals(row.Severity, "Warning", StringComparison.OrdinalIgnoreCase) Then
            AuditLogDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityWarningBackgroundBrush")
            AuditLogDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityWarningBrush")
            AuditLogDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityWarningBrush")
        Else
            AuditLogDetailsSeverityBadge.Background = TryGetBrushResource("EventSeverityInfoBackgroundBrush")
            AuditLogDetailsSeverityBadge.BorderBrush = TryGetBrushResource("EventSeverityInfoBrush")
            AuditLogDetailsSeverityGlyph.Foreground = TryGetBrushResource("EventSeverityInfoBrush")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same parsing, 1..500 clamp and 200 fallback as the event viewer's max-events
    ''' selector, but reads the audit log combo box.
    ''' </summary>
    Private Function GetSelectedAuditLogMaxEvents() As Integer
        Dim value As Integer
        If Integer.TryParse(GetSelectedComboTag(AuditLogMaxComboBox, "200"), value) Then
            Return Math.Min(500, Math.Max(1, value))
        End If
        Return 200
    End Function

    ''' <summary>
    ''' Trims the search text and caps it at 200 characters. The same text feeds both the
    ''' empty-state message and the status suffix in ApplyAuditLogResponse.
    ''' </summary>
    Private Function GetAuditLogSearchText() As String
        Dim raw = If(AuditLogSearchTextBox?.Text, String.Empty).Trim()
        If raw.Length > 200 Then
            Return raw.Substring(0, 200)
        End If
        Return raw
    End Function

    ''' <summary>
    ''' Returns the fallback when the combo box is Nothing, nothing is selected, the selected item
    ''' is not a ComboBoxItem, or its Tag is not a non-blank string.
    ''' </summary>
    Private Shared Function GetSelectedComboTag(comboBox As ComboBox, fallback As String) As String
        Dim item = TryCast(comboBox?.SelectedItem, ComboBoxItem)
        Dim value = TryCast(item?.Tag, String)
        Return If(String.IsNullOrWhiteSpace(value), fallback, value)
    End Function

    ''' <summary>
    ''' Prepares the six hardware value boxes as possible links: each is made read-only, gets the
    ''' click handler and starts with no link styling. The Preview event tunnels, so the handler
    ''' runs before the TextBox's own mouse-up handling.
    ''' </summary>
    Private Sub AttachHardwareSupportLinkHandlers()
        Dim boxes As TextBox() = {
            SummaryManufacturerValue,
            SummaryModelValue,
            SummarySerialNumberValue,
            HardwareManufacturerValue,
            HardwareModelValue,
            HardwareSerialValue
        }
        For Each box In boxes
            If box Is Nothing Then
                Continue For
            End If

            box.IsReadOnly = True
            AddHandler box.PreviewMouseLeftButtonUp, AddressOf HardwareSupportLinkValue_Click
            ClearHardwareSupportLink(box)
        Next
    End Sub

    ''' <summary>
    ''' A box becomes a link only when IsSafeHttpUrl accepts the url. Any other value clears the
    ''' link styling instead. The url is stored in Tag, which is what HardwareSupportLinkValue_Click
    ''' reads back.
    ''' </summary>
    Private Sub ApplyHardwareSupportLink(box As TextBox, url As String)
        If box Is Nothing Then
            Return
        End If

        If Not IsSafeHttpUrl(url) Then
            ClearHardwareSupportLink(box)
            Return
        End If

        box.Tag = url
        box.Cursor = Cursors.Hand
        box.TextDecorations = TextDecorations.Underline
        box.Foreground = TryCast(FindResource("AccentBrush"), Brush)
        box.ToolTip = $"Open support page: {url}"
    End Sub

    Private Sub ClearAllHardwareSupportLinks()
        Dim boxes As TextBox() = {
            SummaryManufacturerValue,
            SummaryModelValue,
            SummarySerialNumberValue,
            HardwareManufacturerValue,
            HardwareModelValue,
            HardwareSerialValue
        }
        For Each box In boxes
            ClearHardwareSupportLink(box)
        Next
    End Sub

    ''' <summary>
    ''' ClearValue removes the local Foreground so the style or inherited colour applies again.
    ''' Setting a fixed colour here would override the theme.
    ''' </summary>
    Private Sub ClearHardwareSupportLink(box As TextBox)
        If box Is Nothing Then
            Return
        End If

        box.Tag = Nothing
        box.Cursor = Cursors.IBeam
        box.TextDecorations = Nothing
        box.ClearValue(Control.ForegroundProperty)
        box.ToolTip = Nothing
    End Sub

    ''' <summary>
    ''' A box without a link has a Nothing Tag, so clicking it does nothing. The url is checked
    ''' again before launching, so only an http or https address stored in Tag is opened.
    ''' </summary>
    Private Sub HardwareSupportLinkValue_Click(sender As Object, e As MouseButtonEventArgs)
        Dim box = TryCast(sender, TextBox)
        Dim url = TryCast(box?.Tag, String)
        If Not IsSafeHttpUrl(url) Then
            Return
        End If

        Try
            ' UseShellExecute makes the operating system open the address with its default handler
            ' instead of treating it as an executable path.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Launch failures appear in an error dialog instead of escaping the mouse event
            ' handler.
            Services.AlverixDialogService.ShowError(Me, "Hardware Support Links", $"Could not open support page. {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only absolute URIs whose scheme is http or https. Relative paths and schemes such as
    ''' "mailto:" or "file:" return False.
    ''' </summary>
    Private Shared Function IsSafeHttpUrl(value As String) As Boolean
        Dim parsedUri As Uri = Nothing
        If String.IsNullOrWhiteSpace(value) OrElse Not Uri.TryCreate(value, UriKind.Absolute, parsedUri) Then
            Return False
        End If

        Return String.Equals(parsedUri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(parsedUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Ignores null notifications and notifications for other devices. When called off the UI
    ''' thread, it posts the work to the dispatcher, because the refresh flags and the package UI
    ''' belong to that thread.
    ''' </summary>
    Public Sub RefreshDevicePackagesForPackageTask(changed As PackageTaskChangedAdminEventDto)
        If changed Is Nothing OrElse changed.DeviceId <> _deviceId Then
            Return
        End If

        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf QueueDevicePackageRefresh))
            Return
        End If

        QueueDevicePackageRefresh()
    End Sub

    ''' <summary>
    ''' Merges refresh requests: while a refresh is running, a further request only sets the pending
    ''' flag instead of starting a second refresh in parallel.
    ''' </summary>
    Private Sub QueueDevicePackageRefresh()
        If _devicePackageRefreshInFlight Then
            _devicePackageRefreshPending = True
            Return
        End If

        RefreshDevicePackagesAfterPackageTaskAsync()
    End Sub

    ''' <summary>
    ''' Gates Add, Apply and Preview each on its own permission string. The selection-dependent
    ''' buttons are then recomputed, and those also check permissions.
    ''' </summary>
    Private Sub ApplyPackageButtonPermissions()
        Dim canManagePolicy = HasAnyPermission("package.policy.manage")
        If PackagesAddButton IsNot Nothing Then
            PackagesAddButton.IsEnabled = canManagePolicy
        End If
        If PackagesApplyButton IsNot Nothing Then
            PackagesApplyButton.IsEnabled = HasAnyPermission("package.policy.enforce")
        End If
        If PackagesPreviewButton IsNot Nothing Then
            PackagesPreviewButton.IsEnabled = HasAnyPermission("package.policy.check")
        End If
        UpdateDevicePackageActionButtons()
        UpdatePackagePolicyActionButtons()
    End Sub

    ''' <summary>
    ''' Edit and Remove need manage permission plus a source assignment for the current selection.
    ''' Exclude needs manage permission and an inherited row that names a product. Copy diagnostics
    ''' needs only a selection. Retry and Reset follow the selected row's failure summary.
    ''' </summary>
    Private Sub UpdatePackagePolicyActionButtons()
        Dim canManage = HasAnyPermission("package.policy.manage")
        Dim selected = TryCast(PackagesStateGrid?.SelectedItem, DevicePackagePolicyRow)
        Dim canEditSelection = canManage AndAlso GetSelectedSourceAssignment() IsNot Nothing
        Dim canExcludeSelection = canManage AndAlso selected IsNot Nothing AndAlso selected.IsInherited AndAlso
                                  Not String.IsNullOrWhiteSpace(selected.Product)
        If PackagesEditButton IsNot Nothing Then
            PackagesEditButton.IsEnabled = canEditSelection
        End If
        If PackagesRemoveButton IsNot Nothing Then
            PackagesRemoveButton.IsEnabled = canEditSelection
        End If
        If PackagesExcludeButton IsNot Nothing Then
            PackagesExcludeButton.IsEnabled = canExcludeSelection
        End If
        If PackagesCopyDiagnosticsButton IsNot Nothing Then
            PackagesCopyDiagnosticsButton.IsEnabled = selected IsNot Nothing
        End If
        If PackagesRetryButton IsNot Nothing Then
            PackagesRetryButton.IsEnabled = CanRetryFailure(selected?.Raw?.FailureRetry)
        End If
        If PackagesResetFailureButton IsNot Nothing Then
            PackagesResetFailureButton.IsEnabled = CanResetFailure(selected?.Raw?.FailureRetry)
        End If
    End Sub

    ''' <summary>
    ''' The connection and sign-in check comes before the permission check. Being signed out opens a
    ''' dialog, while lacking permission only updates the status text.
    ''' </summary>
    Private Sub PackagesAddButton_Click(sender As Object, e As RoutedEventArgs)
        If _adminConnection Is Nothing OrElse Not _adminConnection.IsAuthenticated Then
            Services.AlverixDialogService.ShowInfo(Me, "Packages", "Connect and sign in to Alverix Server before managing package policies.")
            Return
        End If

        If Not HasAnyPermission("package.policy.manage") Then
            PackagesStatusText.Text = "You do not have permission to manage package policy."
            Return
        End If

        AddDevicePackagePolicyAsync()
    End Sub

    ''' <summary>
    ''' Permission is checked before selection, so a user without rights sees the status message
    ''' even when no row is selected.
    ''' </summary>
    Private Sub PackagesEditButton_Click(sender As Object, e As RoutedEventArgs)
        If Not HasAnyPermission("package.policy.manage") Then
            PackagesStatusText.Text = "You do not have permission to manage package policy."
            Return
        End If

        Dim assignment = GetSelectedSourceAssignment()
        If assignment Is Nothing Then
            Services.AlverixDialogService.ShowInfo(Me, "Packages", "Select a package policy row.")
            Return
        End If

        EditDevicePackagePolicyAsync(assignment)
    End Sub

    Private Sub DevicePackageGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateDevicePackageActionButtons()
    End Sub

    ''' <summary>
    ''' Install and Uninstall combine a permission with the selected row's state. Retry and Reset
    ''' depend on the row's failure summary through CanRetryFailure and CanResetFailure.
    ''' </summary>
    Private Sub UpdateDevicePackageActionButtons()
        Dim selectedPackage = TryCast(DevicePackageGrid?.SelectedItem, DevicePackageRowDto)
        Dim canInstall = HasAnyPermission("package.device.install")
        Dim canUninstall = HasAnyPermission("package.device.uninstall")

        If PackageInstallButton IsNot Nothing Then
            PackageInstallButton.IsEnabled = canInstall AndAlso CanInstallSelectedPackage(selectedPackage)
        End If

        If PackageUninstallButton IsNot Nothing Then
            PackageUninstallButton.IsEnabled = canUninstall AndAlso CanUninstallSelectedPackage(selectedPackage)
        End If
        If PackageRetryButton IsNot Nothing Then
            PackageRetryButton.IsEnabled = CanRetryFailure(selectedPackage?.FailureRetry)
        End If
        If PackageResetFailureButton IsNot Nothing Then
            PackageResetFailureButton.IsEnabled = CanResetFailure(selectedPackage?.FailureRetry)
        End If
    End Sub

    ''' <summary>
    ''' Returns "-" for a null summary, a blank status or "No failure". "Retry deferred" with a
    ''' NextRetryUtc value gets the local short time appended. Any other status is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function FormatFailureRetryStatus(summary As PackageFailureRetrySummaryDto) As String
        If summary Is Nothing OrElse String.IsNullOrWhiteSpace(summary.Status) OrElse
           String.Equals(summary.Status, "No failure", StringComparison.OrdinalIgnoreCase) Then
            Return "-"
        End If

        Dim status = summary.Status
        If String.Equals(status, "Retry deferred", StringComparison.OrdinalIgnoreCase) AndAlso
           summary.NextRetryUtc.HasValue Then
            Return $"Retry deferred until {summary.NextRetryUtc.Value.ToLocalTime():g}"
        End If

        Return status
    End Function

    ''' <summary>
    ''' Retry is allowed only when a summary exists, its RetryAllowed flag is set and the user holds
    ''' "package.retry". CanResetFailure follows the same pattern.
    ''' </summary>
    Private Function CanRetryFailure(summary As PackageFailureRetrySummaryDto) As Boolean
        Return summary IsNot Nothing AndAlso summary.RetryAllowed AndAlso HasAnyPermission("package.retry")
    End Function

    Private Function CanResetFailure(summary As PackageFailureRetrySummaryDto) As Boolean
        Return summary IsNot Nothing AndAlso summary.ResetAllowed AndAlso HasAnyPermission("package.failure.reset")
    End Function

    ''' <summary>
    ''' Install requires an approved version and no task in progress. It is then allowed when the
    ''' package is not installed, or its status is "Update available" or "Unknown". An installed row
    ''' with status "Installed" returns False.
    ''' </summary>
    Private Shared Function CanInstallSelectedPackage(row As DevicePackageRowDto) As Boolean
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.LatestApprovedVersion) OrElse IsPackageTaskInFlight(row.Status) Then
            Return False
        End If

        Return Not row.Installed OrElse
               String.Equals(row.Status, "Update available", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(row.Status, "Unknown", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsAlverixClientUpgradePackage(packageType As String) As Boolean
        Return String.Equals(packageType, "alverixClientUpgrade", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Uninstall is offered only for installed packages that have no install, uninstall or pending
    ''' task running.
    ''' </summary>
    Private Shared Function CanUninstallSelectedPackage(row As DevicePackageRowDto) As Boolean
        Return row IsNot Nothing AndAlso Not IsPackageTaskInFlight(row.Status) AndAlso row.Installed
    End Function

    Private Shared Function IsPackageTaskInFlight(status As String) As Boolean
        Return String.Equals(status, "Installing", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(status, "Uninstalling", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(status, "Pending", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub PackagesStateGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdatePackagePolicyActionButtons()
    End Sub

    ''' <summary>
    ''' A selected item tagged "Policy" shows the policy view and hides the actions view. Any other
    ''' tag, or no selection, does the reverse. Both button sets are then recomputed.
    ''' </summary>
    Private Sub DevicePackagesSectionList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selectedItem = TryCast(DevicePackagesSectionList?.SelectedItem, ListBoxItem)
        Dim isPolicySection = String.Equals(TryCast(selectedItem?.Tag, String), "Policy", StringComparison.OrdinalIgnoreCase)
        If DevicePackageActionsView IsNot Nothing Then
            DevicePackageActionsView.Visibility = If(isPolicySection, Visibility.Collapsed, Visibility.Visible)
        End If
        If DevicePackagePolicyView IsNot Nothing Then
            DevicePackagePolicyView.Visibility = If(isPolicySection, Visibility.Visible, Visibility.Collapsed)
        End If
        UpdateDevicePackageActionButtons()
        UpdatePackagePolicyActionButtons()
    End Sub

End Class
End Namespace
