' Builds a WPF panel that searches a security audit log through an admin connection, lists
' matching events page by page in a read-only grid, shows the full record of the selected event
' below a splitter, and exports the matches for the current filters to a CSV file. Every search,
' page, detail lookup and export first gets the current connection and a cancellation token from
' the delegates passed to the constructor. None of them goes beyond a status or details message
' unless that connection reports it is authenticated. The filter controls feed BuildRequest, whose
' request goes to LoadAsync. LoadAsync keeps a paging offset and a generation counter, so More
' appends the next page and a newer search discards an older reply. Selecting a row starts a
' second call that fetches that event in full and formats it as name-value lines.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin
Imports Microsoft.Win32

Namespace Shell
    ''' <summary>
    ''' Grid subclass laid out in four rows: filter bar, results grid, splitter and details box. All
    ''' state lives in fields changed from UI event handlers, and the awaits resume on the
    ''' dispatcher thread, so loads never touch the controls from a background thread.
    ''' </summary>
    Friend NotInheritable Class SecurityAuditPanel
        Inherits Grid

        ''' <summary>
        ''' Page size used when the Limit box gives no positive integer. It equals the Limit box's
        ''' first entry, so the default request asks for 100 rows.
        ''' </summary>
        Private Const DefaultPageSize As Integer = 100

        ''' <summary>
        ''' Used only as the owner of the save dialog during CSV export.
        ''' </summary>
        Private ReadOnly _owner As Window
        ''' <summary>
        ''' Invoked on every operation rather than once, so the panel always uses whichever
        ''' connection is current. A Nothing result is handled the same way as a signed-out
        ''' connection.
        ''' </summary>
        Private ReadOnly _connectionProvider As Func(Of StudioAdminConnection)
        ''' <summary>
        ''' Invoked fresh for each request. An OperationCanceledException from any call is swallowed
        ''' without changing the status text.
        ''' </summary>
        Private ReadOnly _cancellationTokenProvider As Func(Of CancellationToken)
        ''' <summary>
        ''' Bound as the grid's ItemsSource. A reset load clears it and More appends to it, so it
        ''' holds every page fetched since the last reset.
        ''' </summary>
        Private ReadOnly _rows As New ObservableCollection(Of SecurityAuditRow)()
        Private ReadOnly _grid As DataGrid
        Private ReadOnly _statusText As TextBlock
        Private ReadOnly _detailsText As TextBox

        Private _loadMoreButton As Button
        Private _timeRangeComboBox As ComboBox
        Private _resultComboBox As ComboBox
        Private _limitComboBox As ComboBox
        Private _searchTextBox As TextBox
        Private _actorTextBox As TextBox
        Private _eventTypeTextBox As TextBox
        Private _categoryTextBox As TextBox
        Private _targetTextBox As TextBox
        ''' <summary>
        ''' Set by EnsureLoadedAsync before its first load starts, so a second call made while that
        ''' load is still running returns at once instead of starting another.
        ''' </summary>
        Private _loadedOnce As Boolean
        ''' <summary>
        ''' Count of rows already fetched for the current query, sent as the offset of the next
        ''' load. A reset load sets it to 0 and each reply adds its ReturnedCount, so two pages of
        ''' 100 leave it at 200.
        ''' </summary>
        Private _offset As Integer
        ''' <summary>
        ''' Incremented at the start of every load. A reply whose captured value no longer matches
        ''' is dropped, so only the newest request's page reaches the grid.
        ''' </summary>
        Private _loadGeneration As Integer
        Private _lastPageSize As Integer = DefaultPageSize

        Public Sub New(owner As Window,
                       connectionProvider As Func(Of StudioAdminConnection),
                       cancellationTokenProvider As Func(Of CancellationToken))
            _owner = owner
            _connectionProvider = connectionProvider
            _cancellationTokenProvider = cancellationTokenProvider

            ' Row 0 sizes to the filter bar. Row 1 takes all spare height for the grid, never
            ' below 180. Row 2 is the 8-pixel splitter track. Row 3 starts at 170 pixels for
            ' details, with an 80-pixel floor.
            RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star), .MinHeight = 180})
            RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(8)})
            RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(170), .MinHeight = 80})

            ' Created before CreateFilterPanel runs, because that method docks this same instance
            ' into the filter bar.
            _statusText = New TextBlock() With {
                .Margin = New Thickness(0, 6, 0, 0),
                .TextWrapping = TextWrapping.Wrap
            }
            ' SetResourceReference looks the brush up by key dynamically, so the text follows
            ' later changes to the theme resources.
            _statusText.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")

            Dim filterPanel = CreateFilterPanel()
            Grid.SetRow(filterPanel, 0)
            Children.Add(filterPanel)

            _grid = CreateAuditGrid()
            ' Both selection change and double click fetch the selected event's full details.
            ' Double click fetches again even when the selection has not changed.
            AddHandler _grid.SelectionChanged, AddressOf AuditGrid_SelectionChanged
            AddHandler _grid.MouseDoubleClick, AddressOf AuditGrid_MouseDoubleClick

            Dim gridPane = CreatePane(_grid, New Thickness(0))
            Grid.SetRow(gridPane, 1)
            Children.Add(gridPane)

            ' PreviousAndNext resizes the rows on either side of the splitter, rows 1 and 3, so
            ' dragging moves height between the grid and the details box.
            Dim splitter As New GridSplitter() With {
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .VerticalAlignment = VerticalAlignment.Stretch,
                .ResizeBehavior = GridResizeBehavior.PreviousAndNext,
                .ResizeDirection = GridResizeDirection.Rows,
                .Cursor = Cursors.SizeNS
            }
            splitter.SetResourceReference(FrameworkElement.StyleProperty, "HorizontalSplitterGripStyle")
            Grid.SetRow(splitter, 2)
            Children.Add(splitter)

            ' Read-only but still selectable, so users can copy text from a formatted event. It
            ' holds placeholder or error text until a detail fetch succeeds.
            _detailsText = New TextBox() With {
                .IsReadOnly = True,
                .AcceptsReturn = True,
                .TextWrapping = TextWrapping.Wrap,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                .Padding = New Thickness(10),
                .Text = "Select an audit event to view details."
            }
            _detailsText.SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")
            _detailsText.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
            Dim detailPane = CreatePane(_detailsText, New Thickness(0))
            Grid.SetRow(detailPane, 3)
            Children.Add(detailPane)
        End Sub

        Private Function CreateFilterPanel() As FrameworkElement
            ' Docking order matters here. The action buttons are added first and docked right, so
            ' they take the full panel height. The filters and status share the rest of the width.
            ' LastChildFill is off, so the status text keeps its natural height at the bottom.
            Dim panel As New DockPanel() With {.LastChildFill = False}
            panel.Margin = New Thickness(0, 0, 0, 10)

            Dim actionsPanel As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(8, 0, 0, 0)
            }

            Dim searchButton = CreateButton("Search", AddressOf SearchButton_Click)
            Dim clearButton = CreateButton("Clear", AddressOf ClearButton_Click)
            Dim copyEventIdButton = CreateButton("Copy EventId", AddressOf CopyEventIdButton_Click)
            Dim exportButton = CreateButton("Export CSV", AddressOf ExportCsvButton_Click)
            ' Kept in a field because LoadAsync enables it only when a reply reports more rows. It
            ' starts disabled because nothing has been loaded yet.
            _loadMoreButton = CreateButton("More", AddressOf LoadMoreButton_Click)
            _loadMoreButton.IsEnabled = False

            actionsPanel.Children.Add(searchButton)
            actionsPanel.Children.Add(clearButton)
            actionsPanel.Children.Add(copyEventIdButton)
            actionsPanel.Children.Add(exportButton)
            actionsPanel.Children.Add(_loadMoreButton)
            DockPanel.SetDock(actionsPanel, Dock.Right)
            panel.Children.Add(actionsPanel)

            ' Four columns by two rows gives exactly eight cells, one for each of the eight
            ' WrapFilter calls below.
            Dim filters As New UniformGrid() With {
                .Columns = 4,
                .Rows = 2
            }

            ' Each entry shows its label and stores its value in Tag for BuildRequest. For
            ' example, Last 7 days yields 7d, which becomes a start time seven days before now.
            _timeRangeComboBox = CreateComboBox(
                ("Last 24 hours", "24h"),
                ("Last 7 days", "7d"),
                ("Last 30 days", "30d"),
                ("All", "all"))
            _timeRangeComboBox.SelectedIndex = 0
            ' The first entry's empty Tag means no result filter is applied.
            _resultComboBox = CreateComboBox(
                ("Any result", ""),
                ("Accepted", "Accepted"),
                ("Completed", "Completed"),
                ("Failed", "Failed"),
                ("Rejected", "Rejected"),
                ("Blocked", "Blocked"))
            ' 100 is listed first so that index 0, the default that Clear restores, matches
            ' DefaultPageSize.
            _limitComboBox = CreateComboBox(("100", "100"), ("50", "50"), ("250", "250"), ("500", "500"))
            _limitComboBox.SelectedIndex = 0
            _searchTextBox = CreateTextBox("Search")
            _actorTextBox = CreateTextBox("Actor")
            _eventTypeTextBox = CreateTextBox("Event type")
            _categoryTextBox = CreateTextBox("Category")
            _targetTextBox = CreateTextBox("Target")

            filters.Children.Add(WrapFilter("Time", _timeRangeComboBox))
            filters.Children.Add(WrapFilter("Result", _resultComboBox))
            filters.Children.Add(WrapFilter("Limit", _limitComboBox))
            filters.Children.Add(WrapFilter("Search", _searchTextBox))
            filters.Children.Add(WrapFilter("Actor", _actorTextBox))
            filters.Children.Add(WrapFilter("Event", _eventTypeTextBox))
            filters.Children.Add(WrapFilter("Category", _categoryTextBox))
            filters.Children.Add(WrapFilter("Target", _targetTextBox))

            DockPanel.SetDock(filters, Dock.Top)
            panel.Children.Add(filters)
            DockPanel.SetDock(_statusText, Dock.Bottom)
            panel.Children.Add(_statusText)

            ' Only the five text boxes react to Enter. Changing a combo box has no effect until
            ' Search, Enter or Clear runs a new load.
            AddHandler _searchTextBox.KeyDown, AddressOf FilterTextBox_KeyDown
            AddHandler _actorTextBox.KeyDown, AddressOf FilterTextBox_KeyDown
            AddHandler _eventTypeTextBox.KeyDown, AddressOf FilterTextBox_KeyDown
            AddHandler _categoryTextBox.KeyDown, AddressOf FilterTextBox_KeyDown
            AddHandler _targetTextBox.KeyDown, AddressOf FilterTextBox_KeyDown

            Return panel
        End Function

        Private Function CreateAuditGrid() As DataGrid
            ' Bound to _rows, so additions and clears show at once. Single selection lets the
            ' details view and Copy EventId act on exactly one row.
            Dim dataGrid As New DataGrid() With {
                .AutoGenerateColumns = False,
                .CanUserAddRows = False,
                .IsReadOnly = True,
                .ItemsSource = _rows,
                .SelectionMode = DataGridSelectionMode.Single
            }
            dataGrid.SetResourceReference(Control.BackgroundProperty, "GridBackgroundBrush")

            ' Each binding path names a property of SecurityAuditRow, not of the DTO, so the
            ' columns show that class's fallback text.
            AddTextColumn(dataGrid, "Timestamp", "TimestampText", 150)
            AddTextColumn(dataGrid, "Actor", "ActorText", 140)
            AddTextColumn(dataGrid, "Event", "EventType", 170)
            AddTextColumn(dataGrid, "Category", "Category", 95)
            AddTextColumn(dataGrid, "Target", "TargetText", 180)
            AddTextColumn(dataGrid, "Command", "CommandName", 160)
            AddTextColumn(dataGrid, "Result", "Result", 95)
            AddTextColumn(dataGrid, "Reason", "ReasonPreview", 240)
            AddTextColumn(dataGrid, "Message", "MessagePreview", 300)
            ' Collapsed by default. Copy EventId still reads the id from the selected row.
            AddTextColumn(dataGrid, "EventId", "EventId", 230, visibleByDefault:=False)
            Return dataGrid
        End Function

        Private Shared Sub AddTextColumn(dataGrid As DataGrid, header As String, bindingPath As String, width As Double, Optional visibleByDefault As Boolean = True)
            ' A new Style for each column. Cells are centred vertically and long text is cut with
            ' an ellipsis, so the full text appears only in the details box.
            Dim style As New Style(GetType(TextBlock))
            style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
            style.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            style.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(10, 0, 4, 0)))

            dataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = header,
                .Binding = New Binding(bindingPath),
                .ElementStyle = style,
                .Width = New DataGridLength(width),
                .Visibility = If(visibleByDefault, Visibility.Visible, Visibility.Collapsed)
            })
        End Sub

        ''' <summary>
        ''' Wraps the grid or the details box in a rounded, bordered frame. ClipToBounds keeps the
        ''' child from drawing outside the border's bounds.
        ''' </summary>
        Private Function CreatePane(content As UIElement, margin As Thickness) As Border
            Dim border As New Border() With {
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(6),
                .ClipToBounds = True,
                .Child = content,
                .Margin = margin
            }
            border.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            border.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            Return border
        End Function

        Private Shared Function CreateTextBox(toolTip As String) As TextBox
            Return New TextBox() With {
                .Margin = New Thickness(0, 2, 8, 4),
                .MinWidth = 110,
                .ToolTip = toolTip
            }
        End Function

        Private Shared Function CreateButton(text As String, handler As RoutedEventHandler) As Button
            Dim button As New Button() With {
                .Content = text,
                .Margin = New Thickness(4, 0, 0, 0),
                .MinWidth = 78,
                .Height = 30
            }
            AddHandler button.Click, handler
            Return button
        End Function

        ''' <summary>
        ''' Takes label/value tuples and makes each a ComboBoxItem whose Tag holds the value that
        ''' SelectedValue reads later. Index 0 is selected, so every combo box starts on its first
        ''' entry.
        ''' </summary>
        Private Shared Function CreateComboBox(ParamArray items() As (Label As String, Value As String)) As ComboBox
            Dim comboBox As New ComboBox() With {
                .Margin = New Thickness(0, 2, 8, 4),
                .MinWidth = 110
            }

            For Each item In items
                comboBox.Items.Add(New ComboBoxItem() With {
                    .Content = item.Label,
                    .Tag = item.Value
                })
            Next

            comboBox.SelectedIndex = 0
            Return comboBox
        End Function

        ''' <summary>
        ''' Stacks a small caption above the control, so each UniformGrid cell holds one labelled
        ''' filter.
        ''' </summary>
        Private Shared Function WrapFilter(labelText As String, control As Control) As FrameworkElement
            Dim panel As New StackPanel() With {.Margin = New Thickness(0, 0, 4, 0)}
            Dim label As New TextBlock() With {
                .Text = labelText,
                .FontSize = 11
            }
            label.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")
            panel.Children.Add(label)
            panel.Children.Add(control)
            Return panel
        End Function

        ''' <summary>
        ''' Copies the selected row's hyphenated event id. Does nothing when no row is selected.
        ''' </summary>
        Private Sub CopyEventIdButton_Click(sender As Object, e As RoutedEventArgs)
            Dim row = TryCast(_grid.SelectedItem, SecurityAuditRow)
            If row IsNot Nothing Then
                Clipboard.SetText(row.EventId)
            End If
        End Sub

        ''' <summary>
        ''' Turns the current filter controls into a query. Text box contents are passed unchanged,
        ''' including empty or whitespace text. Limit falls back to DefaultPageSize unless the
        ''' selection parses to a positive integer. Offset is left for the caller to set.
        ''' </summary>
        Private Function BuildRequest() As AuditQueryRequestDto
            Dim request As New AuditQueryRequestDto() With {
                .Actor = _actorTextBox.Text,
                .EventType = _eventTypeTextBox.Text,
                .Category = _categoryTextBox.Text,
                .Target = _targetTextBox.Text,
                .Result = SelectedValue(_resultComboBox),
                .SearchText = _searchTextBox.Text,
                .Limit = ParseInteger(SelectedValue(_limitComboBox), DefaultPageSize)
            }

            ' Only 24h, 7d and 30d set FromUtc, each to that span before the current UTC time.
            ' All, or any other value, leaves FromUtc as the request object was created. Example:
            ' 7d at 12:00 UTC sends 12:00 UTC seven days earlier.
            Select Case SelectedValue(_timeRangeComboBox)
                Case "24h"
                    request.FromUtc = DateTimeOffset.UtcNow.AddDays(-1)
                Case "7d"
                    request.FromUtc = DateTimeOffset.UtcNow.AddDays(-7)
                Case "30d"
                    request.FromUtc = DateTimeOffset.UtcNow.AddDays(-30)
            End Select

            Return request
        End Function

        ''' <summary>
        ''' Returns quietly if _statusText is Nothing. The constructor assigns it before building
        ''' the filter bar.
        ''' </summary>
        Private Sub SetStatus(value As String)
            If _statusText IsNot Nothing Then
                _statusText.Text = value
            End If
        End Sub

        ''' <summary>
        ''' Returns the selected item's Tag as text. Returns an empty string when nothing is
        ''' selected, the item is not a ComboBoxItem, or the Tag is Nothing.
        ''' </summary>
        Private Shared Function SelectedValue(comboBox As ComboBox) As String
            Dim item = TryCast(comboBox.SelectedItem, ComboBoxItem)
            Return If(item?.Tag?.ToString(), String.Empty)
        End Function

        ''' <summary>
        ''' Accepts only positive integers, parsed with the current culture. "250" gives 250, while
        ''' "0", "-5", "abc" or an empty string give the fallback.
        ''' </summary>
        Private Shared Function ParseInteger(value As String, fallback As Integer) As Integer
            Dim parsed As Integer
            If Integer.TryParse(value, parsed) AndAlso parsed > 0 Then Return parsed
            Return fallback
        End Function

        ''' <summary>
        ''' Writes every field of a full audit event as one name: value line, in a fixed order.
        ''' Guids use the hyphenated D format and counts use invariant digits. A nullable field
        ''' without a value gets an empty value, so every name still appears when data is missing.
        ''' </summary>
        Private Shared Function FormatDetails(auditEvent As AuditEventDto) As String
            Dim builder As New StringBuilder()
            AppendLine(builder, "EventId", auditEvent.EventId.ToString("D"))
            ' Converting to UTC before the round-trip O format makes the offset always +00:00. For
            ' example, 14:00 at +02:00 prints as 12:00 with +00:00.
            AppendLine(builder, "TimestampUtc", auditEvent.TimestampUtc.ToUniversalTime().ToString("O", CultureInfo.InvariantCulture))
            AppendLine(builder, "EventType", auditEvent.EventType)
            AppendLine(builder, "Category", auditEvent.Category)
            AppendLine(builder, "Severity", auditEvent.Severity)
            AppendLine(builder, "Actor", auditEvent.Actor)
            AppendLine(builder, "ActorUsername", auditEvent.ActorUsername)
            AppendLine(builder, "ActorDisplayName", auditEvent.ActorDisplayName)
            AppendLine(builder, "ActorUserId", auditEvent.ActorUserId)
            AppendLine(builder, "ActorSessionId", If(auditEvent.ActorSessionId.HasValue, auditEvent.ActorSessionId.Value.ToString("D"), String.Empty))
            AppendLine(builder, "Source", auditEvent.Source)
            AppendLine(builder, "SourceIp", auditEvent.SourceIp)
            AppendLine(builder, "Authenticated", If(auditEvent.Authenticated.HasValue, auditEvent.Authenticated.Value.ToString(), String.Empty))
            AppendLine(builder, "AuthMode", auditEvent.AuthMode)
            AppendLine(builder, "WindowsIdentity", auditEvent.WindowsIdentity)
            AppendLine(builder, "OperatorUsername", auditEvent.OperatorUsername)
            AppendLine(builder, "TargetType", auditEvent.TargetType)
            AppendLine(builder, "TargetId", auditEvent.TargetId)
            AppendLine(builder, "TargetName", auditEvent.TargetName)
            AppendLine(builder, "TargetDeviceId", If(auditEvent.TargetDeviceId.HasValue, auditEvent.TargetDeviceId.Value.ToString("D"), String.Empty))
            AppendLine(builder, "TargetDeviceName", auditEvent.TargetDeviceName)
            AppendLine(builder, "TargetGroupId", auditEvent.TargetGroupId)
            AppendLine(builder, "TargetGroupName", auditEvent.TargetGroupName)
            AppendLine(builder, "TaskId", auditEvent.TaskId)
            AppendLine(builder, "CommandId", If(auditEvent.CommandId.HasValue, auditEvent.CommandId.Value.ToString("D"), String.Empty))
            AppendLine(builder, "CommandName", auditEvent.CommandName)
            AppendLine(builder, "SanitisedCommand", auditEvent.SanitisedCommand)
            AppendLine(builder, "Action", auditEvent.Action)
            AppendLine(builder, "Result", auditEvent.Result)
            AppendLine(builder, "Reason", auditEvent.Reason)
            AppendLine(builder, "Message", auditEvent.Message)
            AppendLine(builder, "SentCount", If(auditEvent.SentCount.HasValue, auditEvent.SentCount.Value.ToString(CultureInfo.InvariantCulture), String.Empty))
            AppendLine(builder, "SkippedCount", If(auditEvent.SkippedCount.HasValue, auditEvent.SkippedCount.Value.ToString(CultureInfo.InvariantCulture), String.Empty))
            AppendLine(builder, "FailedCount", If(auditEvent.FailedCount.HasValue, auditEvent.FailedCount.Value.ToString(CultureInfo.InvariantCulture), String.Empty))
            AppendLine(builder, "SensitiveDataRedacted", If(auditEvent.SensitiveDataRedacted.HasValue, auditEvent.SensitiveDataRedacted.Value.ToString(), String.Empty))
            AppendLine(builder, "DetailsJson", auditEvent.DetailsJson)
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' A Nothing value still writes the name and colon with nothing after them, such as
        ''' "Reason: " on its own line.
        ''' </summary>
        Private Shared Sub AppendLine(builder As StringBuilder, name As String, value As String)
            builder.Append(name)
            builder.Append(": ")
            builder.AppendLine(If(value, String.Empty))
        End Sub

        ''' <summary>
        ''' Read-only wrapper that the grid binds to. Each property is computed from the wrapped DTO
        ''' when read, and the class raises no change notifications.
        ''' </summary>
        Private NotInheritable Class SecurityAuditRow
            Public Sub New(auditEvent As AuditEventDto)
                [Event] = auditEvent
            End Sub

            Public ReadOnly Property [Event] As AuditEventDto

            Public ReadOnly Property TimestampText As String
                Get
                    ' Converts the UTC timestamp to the machine's local time zone and formats it
                    ' with the current culture's short date and time pattern (g). The same event
                    ' can therefore display differently on different machines.
                    Return [Event].TimestampUtc.ToLocalTime().DateTime.ToString("g", CultureInfo.CurrentCulture)
                End Get
            End Property

            Public ReadOnly Property ActorText As String
                Get
                    ' Falls back from username to actor to operator username, skipping blank
                    ' values. If all three are blank, the operator username is returned as it is,
                    ' possibly Nothing.
                    If Not String.IsNullOrWhiteSpace([Event].ActorUsername) Then Return [Event].ActorUsername
                    If Not String.IsNullOrWhiteSpace([Event].Actor) Then Return [Event].Actor
                    Return [Event].OperatorUsername
                End Get
            End Property

            Public ReadOnly Property EventType As String
                Get
                    Return [Event].EventType
                End Get
            End Property

            Public ReadOnly Property Category As String
                Get
                    Return [Event].Category
                End Get
            End Property

            Public ReadOnly Property TargetText As String
                Get
                    ' Picks the first non-blank of target name, device name and group name. If all
                    ' are blank it returns the raw target id.
                    If Not String.IsNullOrWhiteSpace([Event].TargetName) Then Return [Event].TargetName
                    If Not String.IsNullOrWhiteSpace([Event].TargetDeviceName) Then Return [Event].TargetDeviceName
                    If Not String.IsNullOrWhiteSpace([Event].TargetGroupName) Then Return [Event].TargetGroupName
                    Return [Event].TargetId
                End Get
            End Property

            Public ReadOnly Property CommandName As String
                Get
                    Return [Event].CommandName
                End Get
            End Property

            Public ReadOnly Property Result As String
                Get
                    Return [Event].Result
                End Get
            End Property

            Public ReadOnly Property ReasonPreview As String
                Get
                    ' Prefers the DTO's preview text and uses the full reason only when the
                    ' preview is blank. MessagePreview below follows the same rule.
                    Return If(Not String.IsNullOrWhiteSpace([Event].ReasonPreview), [Event].ReasonPreview, [Event].Reason)
                End Get
            End Property

            Public ReadOnly Property MessagePreview As String
                Get
                    Return If(Not String.IsNullOrWhiteSpace([Event].MessagePreview), [Event].MessagePreview, [Event].Message)
                End Get
            End Property

            Public ReadOnly Property EventId As String
                Get
                    ' The D format gives the 36-character hyphenated form, the same text that
                    ' FormatDetails prints and Copy EventId copies.
                    Return [Event].EventId.ToString("D")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Entry point for first display. The flag is set before the await, so later calls never
        ''' reload, even if the first load failed or was cancelled.
        ''' </summary>
        Public Async Function EnsureLoadedAsync() As Task
            If _loadedOnce Then Return
            _loadedOnce = True
            Await LoadAsync(reset:=True)
        End Function

        ''' <summary>
        ''' Starts a new search from offset 0 with the current filters, replacing the grid contents.
        ''' </summary>
        Private Async Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
            Await LoadAsync(reset:=True)
        End Sub

        ''' <summary>
        ''' Restores the first entry of each combo box (last 24 hours, any result, limit 100) and
        ''' empties the text boxes, so the reload uses the default filters.
        ''' </summary>
        Private Async Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
            _timeRangeComboBox.SelectedIndex = 0
            _resultComboBox.SelectedIndex = 0
            _limitComboBox.SelectedIndex = 0
            _searchTextBox.Clear()
            _actorTextBox.Clear()
            _eventTypeTextBox.Clear()
            _categoryTextBox.Clear()
            _targetTextBox.Clear()
            Await LoadAsync(reset:=True)
        End Sub

        ''' <summary>
        ''' Appends the next page starting at _offset. The filters are read again here, so edits
        ''' made before pressing More change the query for later pages without clearing earlier
        ''' rows.
        ''' </summary>
        Private Async Sub LoadMoreButton_Click(sender As Object, e As RoutedEventArgs)
            Await LoadAsync(reset:=False)
        End Sub

        Private Async Sub ExportCsvButton_Click(sender As Object, e As RoutedEventArgs)
            Dim dialog As New SaveFileDialog() With {
                .Title = "Export Audit Search Results",
                .Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*",
                .FileName = $"alverix-audit-{DateTime.Now:yyyyMMdd-HHmmss}.csv",
                .DefaultExt = ".csv",
                .AddExtension = True,
                .OverwritePrompt = True
            }

            ' ShowDialog returns Nothing or False on cancel. Both end the export before any
            ' request is sent.
            If Not dialog.ShowDialog(_owner).GetValueOrDefault(False) Then Return

            Try
                ' The connection is checked only after the user has chosen a file.
                Dim connection = _connectionProvider.Invoke()
                If connection Is Nothing OrElse Not connection.IsAuthenticated Then
                    SetStatus("Connect and sign in to export audit events.")
                    Return
                End If

                SetStatus("Exporting audit events...")
                ' Reuses the on-screen filters but caps the export at 5000 rows and forces Offset
                ' to 0. The file therefore starts at the first match, no matter how many pages the
                ' grid has loaded.
                Dim request As New AuditExportCsvRequestDto() With {
                    .Query = BuildRequest(),
                    .MaxRows = 5000
                }
                request.Query.Offset = 0
                Dim response = Await connection.ExportAuditCsvAsync(request, _cancellationTokenProvider.Invoke())
                If response Is Nothing OrElse Not response.Success Then
                    SetStatus(If(response?.Message, "Audit export failed."))
                    Return
                End If

                ' Overwrites the chosen file, which the dialog has already confirmed, writing
                ' UTF-8 with a byte order mark. If the reply carried no CSV text, an empty file is
                ' written.
                File.WriteAllText(dialog.FileName, If(response.CsvContent, String.Empty), New UTF8Encoding(True))
                ' Example: 5000 rows returned out of 12000 matches adds the cap note to the
                ' status. An export that was not truncated adds nothing.
                Dim truncatedText = If(response.Truncated,
                    $" Export was capped at {response.RowCount} of {response.TotalMatchingCount} matching row(s).",
                    String.Empty)
                SetStatus($"Exported {response.RowCount} audit row(s) to {dialog.FileName}.{truncatedText}")
            Catch ex As StudioAdminRequestException When ex.IsAuthorizationDenied
                SetStatus("Permission denied. Audit export requires export permission.")
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
                SetStatus($"CSV export failed: {ex.Message}")
            End Try
        End Sub

        Private Async Sub FilterTextBox_KeyDown(sender As Object, e As KeyEventArgs)
            ' Marking Enter as handled stops the rest of the event route from processing it before
            ' the new search runs.
            If e.Key <> Key.Enter Then Return
            e.Handled = True
            Await LoadAsync(reset:=True)
        End Sub

        Private Async Sub AuditGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            Await LoadSelectedDetailsAsync()
        End Sub

        Private Async Sub AuditGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Await LoadSelectedDetailsAsync()
        End Sub

        ''' <summary>
        ''' Shared by the first load, Search, Clear, Enter and More. A reset clears the rows and
        ''' offset before the request, and any other load appends the reply. More stays disabled
        ''' while a request is in flight and is enabled again only when a successful reply reports
        ''' HasMore.
        ''' </summary>
        Private Async Function LoadAsync(reset As Boolean) As Task
            Dim connection = _connectionProvider.Invoke()
            ' Without an authenticated connection, the grid and details are cleared. _offset is
            ' not reset here.
            If connection Is Nothing OrElse Not connection.IsAuthenticated Then
                _rows.Clear()
                _detailsText.Text = "Connect and sign in to view audit events."
                SetStatus("Connect and sign in to view audit events.")
                Return
            End If

            ' Clearing the rows also clears the grid selection. The resulting SelectionChanged
            ' finds no row and does nothing.
            If reset Then
                _offset = 0
                _rows.Clear()
            End If

            Dim request = BuildRequest()
            request.Offset = _offset
            _lastPageSize = request.Limit
            ' The generation is captured right after the increment. If another load starts while
            ' this one is awaiting, the counter moves on and this reply fails the check below.
            _loadGeneration += 1
            Dim generation = _loadGeneration

            Try
                SetStatus("Loading audit events...")
                _loadMoreButton.IsEnabled = False
                Dim response = Await connection.QueryAuditAsync(request, _cancellationTokenProvider.Invoke())
                ' A newer load has started since this request was sent, so its page is discarded.
                If generation <> _loadGeneration Then Return
                ' A reply with no Events list adds no rows but still updates the offset and
                ' status.
                For Each auditEvent In If(response.Events, New List(Of AuditEventDto)())
                    _rows.Add(New SecurityAuditRow(auditEvent))
                Next

                ' Advances by the count the reply returned, not by the requested limit. With limit
                ' 100, a reply of 37 rows moves _offset from 200 to 237, so the next More starts
                ' at 237.
                _offset += response.ReturnedCount
                _loadMoreButton.IsEnabled = response.HasMore
                ' TotalCount comes from the reply, so the status reads, for example, Showing 200
                ' of 1532 audit event(s).
                SetStatus($"Showing {_rows.Count} of {response.TotalCount} audit event(s).")
                If _rows.Count = 0 Then
                    _detailsText.Text = "No audit events match the current filters."
                ElseIf _grid.SelectedItem Is Nothing Then
                    _grid.SelectedIndex = 0
                End If
            Catch ex As StudioAdminRequestException When ex.IsAuthorizationDenied
                SetStatus("Permission denied.")
                _detailsText.Text = "Permission denied."
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
                SetStatus($"Audit load failed: {ex.Message}")
                _detailsText.Text = If(Not String.IsNullOrWhiteSpace(ex.Message), ex.Message, "Audit load failed.")
            End Try
        End Function

        ''' <summary>
        ''' Fetches the selected event again by id rather than formatting the row's own DTO. Runs on
        ''' every selection change and double click. With no selection or no authenticated
        ''' connection, the details text stays as it was.
        ''' </summary>
        Private Async Function LoadSelectedDetailsAsync() As Task
            Dim row = TryCast(_grid.SelectedItem, SecurityAuditRow)
            If row Is Nothing Then Return
            Dim connection = _connectionProvider.Invoke()
            If connection Is Nothing OrElse Not connection.IsAuthenticated Then Return

            Try
                Dim response = Await connection.GetAuditEventAsync(row.Event.EventId, _cancellationTokenProvider.Invoke())
                ' If the reply is missing, unsuccessful or has no event, the details box shows the
                ' reply's message, or a not-found text when there is none.
                If response Is Nothing OrElse Not response.Success OrElse response.Event Is Nothing Then
                    _detailsText.Text = If(response?.Message, "Audit event was not found.")
                    Return
                End If

                _detailsText.Text = FormatDetails(response.Event)
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
                ' Errors appear only in the details box. The status line keeps its current text.
                _detailsText.Text = If(Not String.IsNullOrWhiteSpace(ex.Message), ex.Message, "Audit event detail failed.")
            End Try
        End Function
    End Class
End Namespace
