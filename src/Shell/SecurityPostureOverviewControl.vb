' Builds a WPF security posture overview entirely in code: summary metric cards, three filter
' combo boxes with a search box, three read-only grids for categories, findings and devices, and a
' right-hand drilldown panel that can be collapsed. LoadAsync fetches the summary through the
' admin connection, fills the cards, then calls LoadTablesAsync, which runs the findings and
' devices searches with the current filter values; the category table is computed locally from the
' returned findings. Any filter change reloads the tables. Selecting a row in one grid clears the
' selection in the other two and requests a drilldown for that category, finding or device. If the
' server rejects the drilldown request as unknown, the panel is rebuilt from the ordinary
' searches. _isLoading blocks filter reloads during a full load, _isLoadingDrilldown allows one
' drilldown at a time, and _tablesLoadVersion discards stale table results.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    ''' <summary>
    ''' All UI is created in code rather than XAML. Every element that later code reads or changes
    ''' is kept in a field.
    ''' </summary>
    Public NotInheritable Class SecurityPostureOverviewControl
        Inherits UserControl

        ''' <summary>
        ''' Three-level card colouring. GetIssueMetricCardState picks a level, and
        ''' SetMetricCardState maps each level to a fill and border brush pair, with Good as the
        ''' fallback through Case Else.
        ''' </summary>
        Private Enum MetricCardState
            Good
            Warning
            Danger
        End Enum

        ''' <summary>
        ''' These card brushes are fixed colours, unlike the rest of the control, which follows
        ''' theme resource keys through SetResourceReference, so the cards do not change with the
        ''' theme. Each state uses one fill and one border brush, and AddMetricCard applies the two
        ''' text brushes.
        ''' </summary>
        Private Shared ReadOnly MetricGoodBrush As New SolidColorBrush(Color.FromRgb(221, 247, 226))
        Private Shared ReadOnly MetricWarningBrush As New SolidColorBrush(Color.FromRgb(255, 242, 204))
        Private Shared ReadOnly MetricDangerBrush As New SolidColorBrush(Color.FromRgb(255, 224, 224))
        Private Shared ReadOnly MetricGoodBorderBrush As New SolidColorBrush(Color.FromRgb(151, 213, 163))
        Private Shared ReadOnly MetricWarningBorderBrush As New SolidColorBrush(Color.FromRgb(232, 194, 92))
        Private Shared ReadOnly MetricDangerBorderBrush As New SolidColorBrush(Color.FromRgb(224, 133, 133))
        Private Shared ReadOnly MetricCardTextBrush As New SolidColorBrush(Color.FromRgb(29, 39, 54))
        Private Shared ReadOnly MetricCardSecondaryTextBrush As New SolidColorBrush(Color.FromRgb(86, 103, 125))

        ''' <summary>
        ''' Groups the three text blocks of one card (label, large value and optional subtext),
        ''' stacked in Root. Border starts as Nothing and is set by AddMetricCard, which wraps Root;
        ''' SetMetricCardState does nothing to a card whose Border is still Nothing.
        ''' </summary>
        Private NotInheritable Class MetricCard
            Public Sub New()
                Root = New StackPanel() With {.Margin = New Thickness(12)}
                LabelText = New TextBlock() With {.Foreground = Brushes.Gray, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap}
                ValueText = New TextBlock() With {.FontSize = 24, .FontWeight = FontWeights.SemiBold}
                Subtext = New TextBlock() With {.Foreground = Brushes.Gray, .FontSize = 11, .TextWrapping = TextWrapping.Wrap}
                Root.Children.Add(LabelText)
                Root.Children.Add(ValueText)
                Root.Children.Add(Subtext)
            End Sub

            Public ReadOnly Property Root As StackPanel
            Public ReadOnly Property LabelText As TextBlock
            Public ReadOnly Property ValueText As TextBlock
            Public ReadOnly Property Subtext As TextBlock
            Public Property Border As Border
        End Class

        ''' <summary>
        ''' Every server call goes through this connection and receives the token passed to the
        ''' constructor. Once that token is cancelled, LoadTablesAsync and LoadDrilldownAsync return
        ''' at their entry checks.
        ''' </summary>
        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _cancellationToken As CancellationToken
        ''' <summary>
        ''' These collections are bound as ItemsSource and are only cleared and refilled, never
        ''' replaced, so the grid bindings stay attached. Sort descriptions set on their default
        ''' views by ApplyDefaultSort also stay in force.
        ''' </summary>
        Private ReadOnly _categoryRows As New ObservableCollection(Of SecurityPostureCategoryRow)
        Private ReadOnly _findingRows As New ObservableCollection(Of SecurityPostureFindingRow)
        Private ReadOnly _deviceRows As New ObservableCollection(Of SecurityPostureDeviceRow)
        Private ReadOnly _drilldownFindingRows As New ObservableCollection(Of SecurityPostureFindingRow)
        Private ReadOnly _drilldownDeviceRows As New ObservableCollection(Of SecurityPostureDeviceRow)
        Private ReadOnly _drilldownDeviceFindingRows As New ObservableCollection(Of SecurityPostureFindingDetailRow)
        ''' <summary>
        ''' List positions follow the label order used in the constructor. ApplySummary and
        ''' ApplySummaryCardColours address cards by index, so reordering the labels requires
        ''' updating both methods.
        ''' </summary>
        Private ReadOnly _summaryCards As New List(Of MetricCard)
        Private ReadOnly _severityCards As New List(Of MetricCard)
        Private ReadOnly _emptyText As TextBlock
        Private ReadOnly _severityFilter As ComboBox
        Private ReadOnly _categoryFilter As ComboBox
        Private ReadOnly _statusFilter As ComboBox
        Private ReadOnly _searchBox As TextBox
        Private ReadOnly _categoryGrid As DataGrid
        Private ReadOnly _findingsGrid As DataGrid
        Private ReadOnly _devicesGrid As DataGrid
        ''' <summary>
        ''' These fields are assigned inside BuildDrilldownPanel rather than directly in the
        ''' constructor, and Visual Basic allows ReadOnly fields to be assigned only in a
        ''' constructor, so they cannot be ReadOnly.
        ''' </summary>
        Private _drilldownTitleText As TextBlock
        Private _drilldownMetaText As TextBlock
        Private _drilldownRecommendationText As TextBlock
        Private _drilldownEvidenceText As TextBlock
        Private _drilldownFindingsSection As Border
        Private _drilldownDevicesSection As Border
        Private _drilldownDeviceFindingsSection As Border
        Private _drilldownFindingsGrid As DataGrid
        Private _drilldownDevicesGrid As DataGrid
        Private _drilldownDeviceFindingsGrid As DataGrid
        Private _drilldownOpenDeviceButton As Button
        Private _drilldownScrollViewer As ScrollViewer
        Private ReadOnly _contentScrollViewer As ScrollViewer
        ''' <summary>
        ''' The root grid has three columns: main content, splitter and drilldown.
        ''' OpenDrilldownPanel and CloseDrilldownPanel change only the widths of the last two and
        ''' the visibility of the splitter and panel.
        ''' </summary>
        Private ReadOnly _mainColumn As ColumnDefinition
        Private ReadOnly _splitterColumn As ColumnDefinition
        Private ReadOnly _drilldownColumn As ColumnDefinition
        Private ReadOnly _drilldownSplitter As GridSplitter
        Private ReadOnly _drilldownPanel As Border
        ''' <summary>
        ''' _isLoading stays true for the whole of LoadAsync and makes filter-triggered table
        ''' reloads return at once. _isLoadingDrilldown lets only one drilldown request run at a
        ''' time; selection handlers check it before starting another.
        ''' </summary>
        Private _isLoading As Boolean
        Private _isLoadingDrilldown As Boolean
        ''' <summary>
        ''' Incremented at the start of each table load. A load whose captured version no longer
        ''' matches after its awaits drops its results. Example: two quick keystrokes start loads 5
        ''' and 6; if load 5 finishes last, it sees 6 and returns without touching the rows.
        ''' </summary>
        Private _tablesLoadVersion As Integer
        ''' <summary>
        ''' Exposed through HeaderStatusText and changed only by SetHeaderStatus, which also raises
        ''' HeaderStatusChanged.
        ''' </summary>
        Private _headerStatusText As String = "Not loaded"
        ''' <summary>
        ''' Target of the drilldown's Open Device button. It is set to the first affected-device row
        ''' of a drilldown, or to the selected row in the device fallback.
        ''' </summary>
        Private _selectedDrilldownDevice As SecurityPostureDeviceRow

        ''' <summary>
        ''' DeviceOpenRequested is raised only by OpenDevice, and only for a row with a non-empty
        ''' id. HeaderStatusChanged carries no data, so handlers read HeaderStatusText.
        ''' </summary>
        Public Event DeviceOpenRequested As EventHandler(Of SecurityPostureDeviceOpenRequestedEventArgs)
        Public Event HeaderStatusChanged As EventHandler

        Public ReadOnly Property HeaderStatusText As String
            Get
                Return _headerStatusText
            End Get
        End Property

        ''' <summary>
        ''' Builds the whole visual tree, wires the filter and grid handlers, and starts with the
        ''' drilldown closed. Nothing is fetched here, so the owner must call LoadAsync to fill the
        ''' control.
        ''' </summary>
        Public Sub New(adminConnection As StudioAdminConnection, cancellationToken As CancellationToken)
            _adminConnection = adminConnection
            _cancellationToken = cancellationToken

            Dim rootGrid As New Grid()
            _mainColumn = New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)}
            ' The splitter and drilldown columns start at zero width. MaxWidth 600 caps how far
            ' the splitter can widen the panel, while MinWidth is raised to 280 only while the
            ' panel is open.
            _splitterColumn = New ColumnDefinition() With {.Width = New GridLength(0)}
            _drilldownColumn = New ColumnDefinition() With {.Width = New GridLength(0), .MinWidth = 0, .MaxWidth = 600}
            rootGrid.ColumnDefinitions.Add(_mainColumn)
            rootGrid.ColumnDefinitions.Add(_splitterColumn)
            rootGrid.ColumnDefinitions.Add(_drilldownColumn)

            ' Rounded, themed frame around the scrolling main content. It has no column set, so it
            ' sits in root column 0.
            Dim gap As New Border() With {.BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(6)}
            gap.ClipToBounds = True
            gap.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            gap.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

            _contentScrollViewer = New ScrollViewer() With {
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            }
            ' Applied again in the Loaded handler, because before the control is part of a tree
            ' TryFindResource can only reach application-level resources, not those of the hosting
            ' window.
            ApplySecurityPostureScrollBarStyle(_contentScrollViewer)

            Dim stack As New StackPanel() With {.Margin = New Thickness(12)}
            _contentScrollViewer.Content = stack
            gap.Child = _contentScrollViewer
            rootGrid.Children.Add(gap)

            stack.Children.Add(CreateMetricGroupTitle("Devices"))
            ' Six cards in the label order Total, Critical, At risk, Attention, Healthy, Unknown.
            ' Index 5, the Unknown card, is the only one given a subtext.
            Dim summary As New UniformGrid() With {.Columns = 6, .Margin = New Thickness(0, 0, 0, 12)}
            For Each label In New String() {"Total", "Critical", "At risk", "Attention", "Healthy", "Unknown"}
                _summaryCards.Add(AddMetricCard(summary, label))
            Next
            _summaryCards(5).Subtext.Text = "Without recent posture data"
            stack.Children.Add(summary)

            stack.Children.Add(CreateMetricGroupTitle("Findings"))
            ' Four severity cards ordered Critical, High, Warning, Info, matching the indexes used
            ' by ApplySummary and ApplySummaryCardColours.
            Dim severitySummary As New UniformGrid() With {.Columns = 4, .Margin = New Thickness(0, 0, 0, 12)}
            For Each label In New String() {"Critical", "High", "Warning", "Info"}
                _severityCards.Add(AddMetricCard(severitySummary, label))
            Next
            stack.Children.Add(severitySummary)

            Dim filters As New Grid() With {.Margin = New Thickness(0, 0, 0, 12)}
            ' Eight columns in label and control pairs: auto-width labels at 0, 2, 4 and 6,
            ' fixed-width combos at 1, 3 and 5, and the search box in star column 7, which takes
            ' the remaining width.
            For Each columnWidth In New GridLength() {New GridLength(0, GridUnitType.Auto), New GridLength(130), New GridLength(0, GridUnitType.Auto), New GridLength(160), New GridLength(0, GridUnitType.Auto), New GridLength(170), New GridLength(0, GridUnitType.Auto), New GridLength(1, GridUnitType.Star)}
                filters.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = columnWidth})
            Next

            ' Each item's Tag holds the value sent in requests, which can differ from the shown
            ' text (At risk sends AtRisk). Every All item carries an empty string, which is what
            ' GetSelectedFilter returns for it.
            _severityFilter = CreateFilterCombo(New ComboBoxItem() {FilterItem("All", String.Empty), FilterItem("Critical", "Critical"), FilterItem("High", "High"), FilterItem("Warning", "Warning"), FilterItem("Info", "Info")})
            _categoryFilter = CreateFilterCombo(New ComboBoxItem() {FilterItem("All", String.Empty), FilterItem("Protection", "Protection"), FilterItem("Firewall", "Firewall"), FilterItem("Updates", "Updates"), FilterItem("Reboot", "Reboot"), FilterItem("Local security", "LocalSecurity"), FilterItem("Attack surface", "AttackSurface"), FilterItem("Alverix health", "AlverixHealth"), FilterItem("Unknown", "Unknown")})
            _statusFilter = CreateFilterCombo(New ComboBoxItem() {FilterItem("All", String.Empty), FilterItem("Critical", "Critical"), FilterItem("At risk", "AtRisk"), FilterItem("Attention needed", "AttentionNeeded"), FilterItem("Healthy", "Healthy"), FilterItem("Unknown", "Unknown")})

            _searchBox = New TextBox() With {.MinWidth = 180, .Height = 30, .VerticalContentAlignment = VerticalAlignment.Center, .Padding = New Thickness(8, 2, 8, 2)}
            _searchBox.SetResourceReference(Control.BackgroundProperty, "InputBackgroundBrush")
            _searchBox.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
            _searchBox.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")

            ' CreateFilterCombo sets SelectedIndex to 0 before these handlers are attached, so
            ' building the combos starts no load. Every later change, including each keystroke in
            ' the search box, starts a new table load, and superseded results are discarded
            ' through _tablesLoadVersion.
            AddHandler _severityFilter.SelectionChanged, Sub(sender As Object, e As SelectionChangedEventArgs) ReloadTablesFromFilters()
            AddHandler _categoryFilter.SelectionChanged, Sub(sender As Object, e As SelectionChangedEventArgs) ReloadTablesFromFilters()
            AddHandler _statusFilter.SelectionChanged, Sub(sender As Object, e As SelectionChangedEventArgs) ReloadTablesFromFilters()
            AddHandler _searchBox.TextChanged, Sub(sender As Object, e As TextChangedEventArgs) ReloadTablesFromFilters()

            AddFilter(filters, "Severity", _severityFilter, 0)
            AddFilter(filters, "Category", _categoryFilter, 2)
            AddFilter(filters, "Status", _statusFilter, 4)
            AddFilter(filters, "Search", _searchBox, 6)
            stack.Children.Add(filters)

            ' One message line is shared by the no-data, all-healthy and load-failure cases.
            ' ApplySummary and LoadAsync set both its text and its visibility.
            _emptyText = New TextBlock() With {.Text = String.Empty, .TextWrapping = TextWrapping.Wrap, .Visibility = Visibility.Collapsed, .Margin = New Thickness(0, 0, 0, 12)}
            _emptyText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            stack.Children.Add(_emptyText)

            ' The selection handlers on the three main grids drive the drilldown. Each handler
            ' clears the other two grids' selections before loading.
            _categoryGrid = CreateGrid(_categoryRows)
            AddHandler _categoryGrid.SelectionChanged, AddressOf CategoryGrid_SelectionChanged
            AddTextColumn(_categoryGrid, "Category", "CategoryDisplay", 180)
            AddNumberColumn(_categoryGrid, "Active findings", "ActiveFindingCount", 130)
            AddNumberColumn(_categoryGrid, "Affected devices", "AffectedDeviceCount", 140)
            AddTextColumn(_categoryGrid, "Worst severity", "WorstSeverityDisplay", 130)
            stack.Children.Add(CreateSection("Category summary", _categoryGrid))

            _findingsGrid = CreateGrid(_findingRows)
            AddHandler _findingsGrid.SelectionChanged, AddressOf FindingsGrid_SelectionChanged
            AddTextColumn(_findingsGrid, "Severity", "SeverityDisplay", 100)
            AddTextColumn(_findingsGrid, "Category", "CategoryDisplay", 130)
            AddTextColumn(_findingsGrid, "Finding", "Title", 250)
            AddNumberColumn(_findingsGrid, "Affected devices", "AffectedDeviceCount", 130)
            AddTextColumn(_findingsGrid, "Recommendation", "Recommendation", 420)
            stack.Children.Add(CreateSection("Top findings", _findingsGrid))

            _devicesGrid = CreateGrid(_deviceRows)
            ' A double-click raises DeviceOpenRequested for the selected device, while the
            ' SelectionChanged that precedes it opens that device's drilldown.
            AddHandler _devicesGrid.MouseDoubleClick, AddressOf DevicesGrid_MouseDoubleClick
            AddHandler _devicesGrid.SelectionChanged, AddressOf DevicesGrid_SelectionChanged
            AddTextColumn(_devicesGrid, "Device", "DeviceName", 200)
            AddTextColumn(_devicesGrid, "Posture status", "PostureStatusDisplay", 130)
            AddTextColumn(_devicesGrid, "Worst finding", "WorstFindingTitle", 280)
            AddNumberColumn(_devicesGrid, "Active findings", "ActiveFindingCount", 120)
            AddTextColumn(_devicesGrid, "Last posture scan", "LastPostureCollectedDisplay", 150)
            AddTextColumn(_devicesGrid, "Last seen", "LastSeenDisplay", 150)
            stack.Children.Add(CreateSection("Devices needing attention", _devicesGrid))

            ' PreviousAndNext makes dragging resize the main column and the drilldown column on
            ' either side of the splitter column.
            _drilldownSplitter = New GridSplitter() With {
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .VerticalAlignment = VerticalAlignment.Stretch,
                .ResizeDirection = GridResizeDirection.Columns,
                .ResizeBehavior = GridResizeBehavior.PreviousAndNext,
                .Visibility = Visibility.Collapsed
            }
            _drilldownSplitter.SetResourceReference(Control.BackgroundProperty, "BorderBrush")
            Grid.SetColumn(_drilldownSplitter, 1)
            rootGrid.Children.Add(_drilldownSplitter)

            ' CloseDrilldownPanel runs only after both the splitter and the panel fields are
            ' assigned, because it sets their Visibility.
            _drilldownPanel = BuildDrilldownPanel()
            Grid.SetColumn(_drilldownPanel, 2)
            rootGrid.Children.Add(_drilldownPanel)
            CloseDrilldownPanel()

            Content = rootGrid
            ' Theme-dependent scroll bar and grid styles are rebuilt once the control is loaded
            ' into a tree.
            AddHandler Loaded, AddressOf SecurityPostureOverviewControl_Loaded
        End Sub

        ''' <summary>
        ''' Fills the header status, all ten metric cards and the empty-state message from one
        ''' summary response. A Nothing summary only resets the header to Not loaded and leaves the
        ''' cards and message as they were.
        ''' </summary>
        Private Sub ApplySummary(summary As SecurityPostureSummaryResponseDto)
            If summary Is Nothing Then
                SetHeaderStatus("Not loaded")
                Return
            End If

            SetHeaderStatus($"Last generated: {FormatDateTime(summary.GeneratedUtc)}")

            ' Only the Total card carries a unit suffix, for example "42 devices". The other cards
            ' show the bare count formatted with the invariant culture.
            SetCard(_summaryCards(0), $"{summary.TotalDevices} devices")
            SetCard(_summaryCards(1), summary.CriticalDevices.ToString(CultureInfo.InvariantCulture))
            SetCard(_summaryCards(2), summary.AtRiskDevices.ToString(CultureInfo.InvariantCulture))
            SetCard(_summaryCards(3), summary.AttentionNeededDevices.ToString(CultureInfo.InvariantCulture))
            SetCard(_summaryCards(4), summary.HealthyDevices.ToString(CultureInfo.InvariantCulture))
            SetCard(_summaryCards(5), summary.UnknownDevices.ToString(CultureInfo.InvariantCulture))

            SetCard(_severityCards(0), summary.CriticalFindings.ToString(CultureInfo.InvariantCulture))
            SetCard(_severityCards(1), summary.HighFindings.ToString(CultureInfo.InvariantCulture))
            SetCard(_severityCards(2), summary.WarningFindings.ToString(CultureInfo.InvariantCulture))
            SetCard(_severityCards(3), summary.InfoFindings.ToString(CultureInfo.InvariantCulture))
            ApplySummaryCardColours(summary)

            ' DevicesWithPosture is checked first, so with no posture data the no-data message
            ' wins even though the finding total is zero as well. The message is hidden only when
            ' some findings are active.
            If summary.DevicesWithPosture = 0 Then
                _emptyText.Text = "No security posture data has been collected yet. Devices will appear here after supported Clients submit posture snapshots."
                _emptyText.Visibility = Visibility.Visible
            ElseIf summary.ActiveFindingsTotal = 0 Then
                _emptyText.Text = "All devices with recent posture data are currently healthy."
                _emptyText.Visibility = Visibility.Visible
            Else
                _emptyText.Visibility = Visibility.Collapsed
            End If
        End Sub

        ''' <summary>
        ''' Builds the category table locally from the filtered findings instead of asking the
        ''' server. Its counts therefore cover only the findings returned for the current filters,
        ''' which LoadTablesAsync requests with a limit of 50. Null entries are skipped, and a
        ''' Nothing list gives an empty table.
        ''' </summary>
        Private Sub ApplyFilteredCategorySummary(findings As IEnumerable(Of SecurityPostureFindingSummaryDto))
            _categoryRows.Clear()

            ' Categories are grouped after trimming and case-insensitively, so "Firewall" and "
            ' firewall " form one row shown with the spelling of the first finding in the group. A
            ' blank key becomes Unknown. AffectedDeviceCount sums the per-finding counts, so a
            ' device hit by two findings in one category counts twice. Example: Updates with
            ' Warning and Critical findings has worst severity Critical (sort 0), so it is listed
            ' before Firewall, whose worst is High (sort 1).
            Dim rows = (If(findings, Enumerable.Empty(Of SecurityPostureFindingSummaryDto)()) _
                .Where(Function(finding) finding IsNot Nothing) _
                .GroupBy(Function(finding) If(finding.Category, String.Empty).Trim(), StringComparer.OrdinalIgnoreCase) _
                .Select(Function(findingGroup) New SecurityPostureCategorySummaryDto() With {
                    .Category = If(String.IsNullOrWhiteSpace(findingGroup.Key), "Unknown", findingGroup.Key),
                    .ActiveFindingCount = findingGroup.Count(),
                    .AffectedDeviceCount = findingGroup.Sum(Function(finding) finding.AffectedDeviceCount),
                    .WorstSeverity = GetWorstSeverity(findingGroup.Select(Function(finding) finding.Severity))
                }) _
                .OrderBy(Function(row) GetSeveritySort(row.WorstSeverity)) _
                .ThenBy(Function(row) row.Category, StringComparer.OrdinalIgnoreCase))

            For Each row In rows
                _categoryRows.Add(New SecurityPostureCategoryRow(row))
            Next
        End Sub

        ''' <summary>
        ''' Builds the right-hand panel: a header row with title, meta line and close button, and a
        ''' scrolling body with recommendation, evidence, the Open Device button and three titled
        ''' grids that ApplyDrilldown shows or hides. It assigns every drilldown field, so it must
        ''' run before any drilldown method.
        ''' </summary>
        Private Function BuildDrilldownPanel() As Border
            Dim panel As New Border() With {.BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(6)}
            panel.ClipToBounds = True
            panel.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            panel.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

            Dim layout As New Grid()
            layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            layout.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

            Dim header As New Grid() With {.Margin = New Thickness(12, 12, 12, 8)}
            header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

            Dim titleStack As New StackPanel()
            _drilldownTitleText = New TextBlock() With {
                .Text = "Details",
                .FontSize = 16,
                .FontWeight = FontWeights.SemiBold,
                .TextWrapping = TextWrapping.Wrap
            }
            _drilldownTitleText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            _drilldownMetaText = New TextBlock() With {
                .Text = String.Empty,
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 2, 0, 0)
            }
            _drilldownMetaText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            titleStack.Children.Add(_drilldownTitleText)
            titleStack.Children.Add(_drilldownMetaText)
            header.Children.Add(titleStack)

            ' The style is looked up once, at construction. If the key is not found, TryCast
            ' yields Nothing and the button keeps its default style.
            Dim closeButton As New Button() With {
                .Content = "X",
                .Width = 28,
                .Height = 28,
                .Style = TryCast(TryFindResource("PanelIconButtonStyle"), Style),
                .ToolTip = "Close details"
            }
            ' Closing only collapses the panel. The rows and the selection in the main grid stay,
            ' so clicking the same selected row again raises no SelectionChanged and does not
            ' reopen the panel.
            AddHandler closeButton.Click, Sub(sender As Object, e As RoutedEventArgs) CloseDrilldownPanel()
            Grid.SetColumn(closeButton, 1)
            header.Children.Add(closeButton)
            layout.Children.Add(header)

            Dim scroller As New ScrollViewer() With {
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            }
            ApplySecurityPostureScrollBarStyle(scroller)
            ' Kept in a field so that DataGrid_PreviewMouseWheel can forward wheel events from the
            ' drilldown grids to this scroller instead of the main page.
            _drilldownScrollViewer = scroller
            Dim stack As New StackPanel() With {.Margin = New Thickness(12, 0, 12, 12)}

            _drilldownRecommendationText = New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)}
            _drilldownRecommendationText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            _drilldownEvidenceText = New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}
            _drilldownEvidenceText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            _drilldownOpenDeviceButton = New Button() With {
                .Content = "Open Device",
                .HorizontalAlignment = HorizontalAlignment.Left,
                .Margin = New Thickness(0, 0, 0, 12),
                .Visibility = Visibility.Collapsed
            }
            AddHandler _drilldownOpenDeviceButton.Click, AddressOf DrilldownOpenDeviceButton_Click
            stack.Children.Add(_drilldownRecommendationText)
            stack.Children.Add(_drilldownEvidenceText)
            stack.Children.Add(_drilldownOpenDeviceButton)

            ' The default sorts are set on each collection's default view, so they stay in force
            ' while ApplyDrilldown and the fallback clear and refill the rows.
            _drilldownFindingsGrid = CreateGrid(_drilldownFindingRows)
            AddTextColumn(_drilldownFindingsGrid, "Finding", "Title", 190)
            AddTextColumn(_drilldownFindingsGrid, "Severity", "SeverityDisplay", 85)
            AddNumberColumn(_drilldownFindingsGrid, "Devices", "AffectedDeviceCount", 80)
            ApplyDefaultSort(_drilldownFindingsGrid, "Title", ListSortDirection.Ascending)
            _drilldownFindingsSection = CreateSection("Findings", _drilldownFindingsGrid)
            stack.Children.Add(_drilldownFindingsSection)

            _drilldownDevicesGrid = CreateGrid(_drilldownDeviceRows)
            AddHandler _drilldownDevicesGrid.MouseDoubleClick, AddressOf DrilldownDevicesGrid_MouseDoubleClick
            AddTextColumn(_drilldownDevicesGrid, "Device", "DeviceName", 150)
            AddTextColumn(_drilldownDevicesGrid, "Worst finding", "WorstFindingTitle", 180)
            AddTextColumn(_drilldownDevicesGrid, "Last seen", "LastSeenDisplay", 120)
            ApplyDefaultSort(_drilldownDevicesGrid, "DeviceName", ListSortDirection.Ascending)
            _drilldownDevicesSection = CreateSection("Affected devices", _drilldownDevicesGrid)
            stack.Children.Add(_drilldownDevicesSection)

            _drilldownDeviceFindingsGrid = CreateGrid(_drilldownDeviceFindingRows)
            AddTextColumn(_drilldownDeviceFindingsGrid, "Severity", "SeverityDisplay", 85)
            AddTextColumn(_drilldownDeviceFindingsGrid, "Category", "CategoryDisplay", 120)
            AddTextColumn(_drilldownDeviceFindingsGrid, "Finding", "Title", 190)
            ' Sorts by the SeverityDisplay text, so the order is alphabetical by that text rather
            ' than the ranking from GetSeveritySort.
            ApplyDefaultSort(_drilldownDeviceFindingsGrid, "SeverityDisplay", ListSortDirection.Ascending)
            _drilldownDeviceFindingsSection = CreateSection("Device findings", _drilldownDeviceFindingsGrid)
            stack.Children.Add(_drilldownDeviceFindingsSection)

            scroller.Content = stack
            Grid.SetRow(scroller, 1)
            layout.Children.Add(scroller)

            panel.Child = layout
            Return panel
        End Function

        ''' <summary>
        ''' Loaded can fire more than once, for example when the control is moved to another parent.
        ''' Each time, styles and scroll bar resources are rebuilt from the resources resolvable at
        ''' that moment.
        ''' </summary>
        Private Sub SecurityPostureOverviewControl_Loaded(sender As Object, e As RoutedEventArgs)
            ApplySecurityPostureThemeStyles()
        End Sub

        ''' <summary>
        ''' Rebuilds header, row and cell styles and resets the resource references for every main
        ''' and drilldown grid, skipping any grid that is still Nothing.
        ''' </summary>
        Private Sub ApplySecurityPostureThemeStyles()
            ApplySecurityPostureScrollBarStyle(_contentScrollViewer)
            For Each themedGrid In New DataGrid() {_categoryGrid, _findingsGrid, _devicesGrid, _drilldownFindingsGrid, _drilldownDevicesGrid, _drilldownDeviceFindingsGrid}
                If themedGrid IsNot Nothing Then
                    ApplySecurityPostureScrollBarStyle(themedGrid)
                    ApplyGridDynamicResources(themedGrid)
                    themedGrid.ColumnHeaderStyle = CreateGridHeaderStyle()
                    themedGrid.RowStyle = CreateGridRowStyle()
                    themedGrid.CellStyle = CreateGridCellStyle()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Recognises a server without the drilldown request only by message text: either the
        ''' request name or the phrase "unknown admin request", compared case-insensitively. A
        ''' Nothing exception gives an empty message and so returns False.
        ''' </summary>
        Private Shared Function IsUnsupportedDrilldownError(ex As Exception) As Boolean
            Dim message = If(ex?.Message, String.Empty)
            Return message.IndexOf("SecurityPosture.Drilldown.Get", StringComparison.OrdinalIgnoreCase) >= 0 OrElse message.IndexOf("unknown admin request", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Copies a drilldown response into the panel. A Nothing response changes only the title
        ''' and meta lines; recommendation, evidence, rows and section visibility keep the previous
        ''' drilldown's values.
        ''' </summary>
        Private Sub ApplyDrilldown(response As SecurityPostureDrilldownResponseDto)
            If response Is Nothing Then
                _drilldownTitleText.Text = "No details"
                _drilldownMetaText.Text = "No matching posture data was returned."
                Return
            End If

            _drilldownTitleText.Text = DisplayText(response.Title)
            _drilldownMetaText.Text = BuildDrilldownMeta(response)
            _drilldownRecommendationText.Text = If(String.IsNullOrWhiteSpace(response.Recommendation), String.Empty, $"Recommendation: {response.Recommendation}")
            _drilldownEvidenceText.Text = If(String.IsNullOrWhiteSpace(response.SampleEvidence), String.Empty, $"Sample evidence: {response.SampleEvidence}")

            ' A Nothing list in the response is treated as empty, so its rows are cleared and
            ' nothing is added.
            _drilldownFindingRows.Clear()
            For Each finding In If(response.Findings, New List(Of SecurityPostureFindingSummaryDto))
                _drilldownFindingRows.Add(New SecurityPostureFindingRow(finding))
            Next

            _drilldownDeviceRows.Clear()
            For Each device In If(response.Devices, New List(Of SecurityPostureDeviceSearchResultDto))
                _drilldownDeviceRows.Add(New SecurityPostureDeviceRow(device))
            Next

            _drilldownDeviceFindingRows.Clear()
            For Each finding In If(response.DeviceFindings, New List(Of SecurityPostureFindingDto))
                _drilldownDeviceFindingRows.Add(New SecurityPostureFindingDetailRow(finding))
            Next

            ' Any empty list hides its section. The findings section is also hidden for a Finding
            ' context, device findings show only for a Device context, and Open Device shows only
            ' for a Device context with at least one device row. Example: a Category drilldown
            ' with 3 findings and 0 devices shows only the findings section.
            _drilldownFindingsSection.Visibility = If(_drilldownFindingRows.Count = 0 OrElse String.Equals(response.ContextKind, "Finding", StringComparison.OrdinalIgnoreCase), Visibility.Collapsed, Visibility.Visible)
            _drilldownDevicesSection.Visibility = If(_drilldownDeviceRows.Count = 0, Visibility.Collapsed, Visibility.Visible)
            _drilldownDeviceFindingsSection.Visibility = If(_drilldownDeviceFindingRows.Count = 0 OrElse Not String.Equals(response.ContextKind, "Device", StringComparison.OrdinalIgnoreCase), Visibility.Collapsed, Visibility.Visible)
            _drilldownOpenDeviceButton.Visibility = If(String.Equals(response.ContextKind, "Device", StringComparison.OrdinalIgnoreCase) AndAlso _drilldownDeviceRows.Count > 0, Visibility.Visible, Visibility.Collapsed)
            ' Open Device acts on the first device row, or on nothing when there are no device
            ' rows.
            _selectedDrilldownDevice = If(_drilldownDeviceRows.Count = 0, Nothing, _drilldownDeviceRows(0))
        End Sub

        ''' <summary>
        ''' Joins only the parts that are present with " | ": blank severity or category, and counts
        ''' of zero or less, are left out. Example: High, LocalSecurity, 3 findings and 5 devices
        ''' give "High | Local security | 3 active finding(s) | 5 affected device(s)". When nothing
        ''' is set the result is an empty string.
        ''' </summary>
        Private Shared Function BuildDrilldownMeta(response As SecurityPostureDrilldownResponseDto) As String
            Dim parts As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(response.Severity) Then
                parts.Add(DisplayStatusOrCategory(response.Severity))
            End If
            If Not String.IsNullOrWhiteSpace(response.Category) Then
                parts.Add(DisplayStatusOrCategory(response.Category))
            End If
            If response.ActiveFindingCount > 0 Then
                parts.Add($"{response.ActiveFindingCount} active finding(s)")
            End If
            If response.AffectedDeviceCount > 0 Then
                parts.Add($"{response.AffectedDeviceCount} affected device(s)")
            End If
            If response.LatestLastSeenUtc.HasValue Then
                parts.Add($"Latest last seen {FormatDateTime(response.LatestLastSeenUtc)}")
            End If
            Return String.Join(" | ", parts)
        End Function

        ''' <summary>
        ''' While the panel is already open, a user-dragged width of 280 or more is kept. After
        ''' CloseDrilldownPanel has zeroed the width, opening always restores 400. The 280 minimum
        ''' applies only while the panel is open.
        ''' </summary>
        Private Sub OpenDrilldownPanel()
            _splitterColumn.Width = New GridLength(5)
            If _drilldownColumn.Width.Value < 280 Then
                _drilldownColumn.Width = New GridLength(400)
            End If
            _drilldownColumn.MinWidth = 280
            _drilldownSplitter.Visibility = Visibility.Visible
            _drilldownPanel.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' MinWidth is zeroed before Width. A column's MinWidth takes precedence over its Width in
        ''' layout, so with MinWidth still at 280 the column could not collapse to 0.
        ''' </summary>
        Private Sub CloseDrilldownPanel()
            _splitterColumn.Width = New GridLength(0)
            _drilldownColumn.MinWidth = 0
            _drilldownColumn.Width = New GridLength(0)
            _drilldownSplitter.Visibility = Visibility.Collapsed
            _drilldownPanel.Visibility = Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' Both double-click handlers read the grid's SelectedItem rather than the clicked element.
        ''' A double-click on a header or an empty area therefore acts on whichever row is selected,
        ''' or does nothing when no row is.
        ''' </summary>
        Private Sub DevicesGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            OpenDevice(TryCast(_devicesGrid.SelectedItem, SecurityPostureDeviceRow))
        End Sub

        Private Sub DrilldownDevicesGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            OpenDevice(TryCast(_drilldownDevicesGrid.SelectedItem, SecurityPostureDeviceRow))
        End Sub

        Private Sub DrilldownOpenDeviceButton_Click(sender As Object, e As RoutedEventArgs)
            OpenDevice(_selectedDrilldownDevice)
        End Sub

        ''' <summary>
        ''' Ignores Nothing rows and rows with an empty device id, so DeviceOpenRequested is raised
        ''' only with a real id.
        ''' </summary>
        Private Sub OpenDevice(row As SecurityPostureDeviceRow)
            If row Is Nothing OrElse row.DeviceId = Guid.Empty Then
                Return
            End If
            RaiseEvent DeviceOpenRequested(Me, New SecurityPostureDeviceOpenRequestedEventArgs(row.DeviceId, row.DeviceName))
        End Sub

        Private Shared Function CreateMetricGroupTitle(title As String) As TextBlock
            Dim text As New TextBlock() With {.Text = title, .FontSize = 15, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 8)}
            text.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            Return text
        End Function

        ''' <summary>
        ''' Creates a card showing 0 with the fixed text brushes, wraps it in a rounded border,
        ''' colours it Good and adds the border to the panel. The caller keeps the returned card for
        ''' later updates by index.
        ''' </summary>
        Private Function AddMetricCard(parent As Panel, label As String) As MetricCard
            Dim card As New MetricCard()
            card.ValueText.Text = "0"
            card.LabelText.Text = label
            card.LabelText.Foreground = MetricCardSecondaryTextBrush
            card.ValueText.Foreground = MetricCardTextBrush
            card.Subtext.Foreground = MetricCardSecondaryTextBrush

            Dim border As New Border() With {.BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(6), .Margin = New Thickness(0, 0, 10, 10)}
            border.Child = card.Root
            card.Border = border
            SetMetricCardState(card, MetricCardState.Good)
            parent.Children.Add(border)
            Return card
        End Function

        ''' <summary>
        ''' A Nothing value shows 0 rather than clearing the card.
        ''' </summary>
        Private Shared Sub SetCard(card As MetricCard, value As String)
            card.ValueText.Text = If(value, "0")
        End Sub

        ''' <summary>
        ''' The Total and Healthy cards are always Good; every other card is rated against the total
        ''' device count. Finding counts are also divided by devices, so their ratio can exceed 1.
        ''' Example with 50 devices: 10 critical devices gives 0.2, which is not above the
        ''' threshold, so Warning; 11 gives 0.22, so Danger.
        ''' </summary>
        Private Sub ApplySummaryCardColours(summary As SecurityPostureSummaryResponseDto)
            If summary Is Nothing Then
                Return
            End If

            Dim totalDevices = Math.Max(0, If(summary Is Nothing, 0, summary.TotalDevices))
            SetMetricCardState(_summaryCards(0), MetricCardState.Good)
            SetMetricCardState(_summaryCards(1), GetIssueMetricCardState(summary.CriticalDevices, totalDevices))
            SetMetricCardState(_summaryCards(2), GetIssueMetricCardState(summary.AtRiskDevices, totalDevices))
            SetMetricCardState(_summaryCards(3), GetIssueMetricCardState(summary.AttentionNeededDevices, totalDevices))
            SetMetricCardState(_summaryCards(4), MetricCardState.Good)
            SetMetricCardState(_summaryCards(5), GetIssueMetricCardState(summary.UnknownDevices, totalDevices))
            SetMetricCardState(_severityCards(0), GetIssueMetricCardState(summary.CriticalFindings, totalDevices))
            SetMetricCardState(_severityCards(1), GetIssueMetricCardState(summary.HighFindings, totalDevices))
            SetMetricCardState(_severityCards(2), GetIssueMetricCardState(summary.WarningFindings, totalDevices))
            SetMetricCardState(_severityCards(3), GetIssueMetricCardState(summary.InfoFindings, totalDevices))
        End Sub

        ''' <summary>
        ''' Counts of zero or less are Good. A count above 20 percent of the devices is Danger, and
        ''' any other positive count is Warning. When totalDevices is 0 the ratio is never computed,
        ''' so every positive count is Warning.
        ''' </summary>
        Private Shared Function GetIssueMetricCardState(value As Integer, totalDevices As Integer) As MetricCardState
            If value <= 0 Then
                Return MetricCardState.Good
            End If
            If totalDevices > 0 AndAlso value / CDbl(totalDevices) > 0.2 Then
                Return MetricCardState.Danger
            End If
            Return MetricCardState.Warning
        End Function

        ''' <summary>
        ''' A Nothing card, or a card without a border, is ignored. Any state other than Warning and
        ''' Danger gets the Good colours.
        ''' </summary>
        Private Shared Sub SetMetricCardState(card As MetricCard, state As MetricCardState)
            If card Is Nothing OrElse card.Border Is Nothing Then
                Return
            End If
            Select Case state
                Case MetricCardState.Warning
                    card.Border.Background = MetricWarningBrush
                    card.Border.BorderBrush = MetricWarningBorderBrush
                Case MetricCardState.Danger
                    card.Border.Background = MetricDangerBrush
                    card.Border.BorderBrush = MetricDangerBorderBrush
                Case Else
                    card.Border.Background = MetricGoodBrush
                    card.Border.BorderBrush = MetricGoodBorderBrush
            End Select
        End Sub

        ''' <summary>
        ''' Wraps a titled child in a transparent border with an 18-unit bottom gap. The drilldown
        ''' code toggles this border's Visibility to hide the title and grid together.
        ''' </summary>
        Private Function CreateSection(title As String, child As UIElement) As Border
            Dim stack As New StackPanel()
            Dim label As New TextBlock() With {
                .Text = title,
                .FontWeight = FontWeights.SemiBold,
                .FontSize = 15,
                .Margin = New Thickness(0, 0, 0, 8)
            }
            label.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            stack.Children.Add(label)
            stack.Children.Add(child)
            Return New Border() With {
                .Background = Brushes.Transparent,
                .Padding = New Thickness(0),
                .Margin = New Thickness(0, 0, 0, 18),
                .Child = stack
            }
        End Function

        ''' <summary>
        ''' Every grid is read-only, uses single full-row selection, has manually defined sortable
        ''' columns and is at least 120 high. AlternationCount 2 feeds the AlternationIndex trigger
        ''' in CreateGridRowStyle. The wheel handler makes the surrounding page scroll when the
        ''' pointer is over the grid.
        ''' </summary>
        Private Function CreateGrid(itemsSource As IEnumerable) As DataGrid
            Dim grid As New DataGrid() With {
                .ItemsSource = itemsSource,
                .AutoGenerateColumns = False,
                .CanUserResizeColumns = True,
                .CanUserSortColumns = True,
                .IsReadOnly = True,
                .HeadersVisibility = DataGridHeadersVisibility.Column,
                .GridLinesVisibility = DataGridGridLinesVisibility.None,
                .VerticalGridLinesBrush = Brushes.Transparent,
                .SelectionMode = DataGridSelectionMode.Single,
                .SelectionUnit = DataGridSelectionUnit.FullRow,
                .MinHeight = 120,
                .AlternationCount = 2
            }
            ApplySecurityPostureScrollBarStyle(grid)
            ApplyGridDynamicResources(grid)
            grid.ColumnHeaderStyle = CreateGridHeaderStyle()
            grid.RowStyle = CreateGridRowStyle()
            grid.CellStyle = CreateGridCellStyle()
            AddHandler grid.PreviewMouseWheel, AddressOf DataGrid_PreviewMouseWheel
            Return grid
        End Function

        ''' <summary>
        ''' SetResourceReference links these properties to resource keys, so replacing the theme
        ''' resources recolours the grids without rebuilding them.
        ''' </summary>
        Private Shared Sub ApplyGridDynamicResources(grid As DataGrid)
            grid.SetResourceReference(Control.BackgroundProperty, "GridBackgroundBrush")
            grid.SetResourceReference(Control.BorderBrushProperty, "GridBorderBrush")
            grid.SetResourceReference(Control.ForegroundProperty, "GridRowForegroundBrush")
            grid.SetResourceReference(DataGrid.RowBackgroundProperty, "GridRowBackgroundBrush")
            grid.SetResourceReference(DataGrid.AlternatingRowBackgroundProperty, "GridAlternatingRowBackgroundBrush")
            grid.SetResourceReference(DataGrid.HorizontalGridLinesBrushProperty, "GridBorderBrush")
            grid.SetResourceReference(DataGrid.VerticalGridLinesBrushProperty, "GridBorderBrush")
        End Sub

        ''' <summary>
        ''' Marks the matching column header with the direction and clears all other headers, then
        ''' sorts the grid's default collection view by that member. The column match ignores case,
        ''' but the SortDescription uses the path exactly as given. Returns without doing anything
        ''' for a Nothing grid or a blank path.
        ''' </summary>
        Private Shared Sub ApplyDefaultSort(grid As DataGrid, sortMemberPath As String, direction As ListSortDirection)
            If grid Is Nothing OrElse String.IsNullOrWhiteSpace(sortMemberPath) Then
                Return
            End If

            For Each column As DataGridColumn In grid.Columns
                If String.Equals(column.SortMemberPath, sortMemberPath, StringComparison.OrdinalIgnoreCase) Then
                    column.SortDirection = direction
                Else
                    column.SortDirection = Nothing
                End If
            Next

            ' For a plain ItemsSource collection the DataGrid displays this default view, so the
            ' sort applies to the grid and survives Clear and Add on the collection.
            Dim view = CollectionViewSource.GetDefaultView(grid.ItemsSource)
            If view IsNot Nothing Then
                view.SortDescriptions.Clear()
                view.SortDescriptions.Add(New SortDescription(sortMemberPath, direction))
                view.Refresh()
            End If
        End Sub

        ''' <summary>
        ''' Using a DynamicResourceExtension as a Setter value makes the style resolve the key when
        ''' the style is applied, so theme changes flow through these styles.
        ''' </summary>
        Private Shared Function DynamicResource(resourceKey As String) As DynamicResourceExtension
            Return New DynamicResourceExtension(resourceKey)
        End Function

        ''' <summary>
        ''' The triggers are added in the order alternating, hover, selected. When several are true,
        ''' the later trigger wins, so selection colours override hover, and hover overrides the
        ''' alternating background.
        ''' </summary>
        Private Function CreateGridRowStyle() As Style
            Dim style As New Style(GetType(DataGridRow))
            style.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridRowBackgroundBrush")))
            style.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("GridRowForegroundBrush")))
            style.Setters.Add(New Setter(Control.BorderBrushProperty, DynamicResource("GridBorderBrush")))
            style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0, 0, 0, 1)))

            Dim alternatingTrigger As New Trigger() With {.Property = ItemsControl.AlternationIndexProperty, .Value = 1}
            alternatingTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridAlternatingRowBackgroundBrush")))
            style.Triggers.Add(alternatingTrigger)

            Dim hoverTrigger As New Trigger() With {.Property = UIElement.IsMouseOverProperty, .Value = True}
            hoverTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridRowHoverBackgroundBrush")))
            style.Triggers.Add(hoverTrigger)

            Dim selectedTrigger As New Trigger() With {.Property = DataGridRow.IsSelectedProperty, .Value = True}
            selectedTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridSelectedRowBackgroundBrush")))
            selectedTrigger.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("GridSelectedRowForegroundBrush")))
            style.Triggers.Add(selectedTrigger)

            Return style
        End Function

        ''' <summary>
        ''' Cells take Background and Foreground from their row, repeat the row's hover and selected
        ''' states through data triggers on the ancestor row, and add their own hover and selected
        ''' triggers. The whole row is therefore coloured the same whether the pointer is on the row
        ''' or on a single cell. The custom template replaces the default cell template with a plain
        ''' border and presenter.
        ''' </summary>
        Private Function CreateGridCellStyle() As Style
            Dim style As New Style(GetType(DataGridCell))
            style.Setters.Add(New Setter(Control.BackgroundProperty, New Binding("Background") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridRow), 1)}))
            style.Setters.Add(New Setter(Control.ForegroundProperty, New Binding("Foreground") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridRow), 1)}))
            style.Setters.Add(New Setter(Control.BorderBrushProperty, Brushes.Transparent))
            style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0)))
            style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch))
            style.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
            style.Setters.Add(New Setter(Control.TemplateProperty, CreateGridCellTemplate()))

            Dim hoverRowTrigger As New DataTrigger() With {
                .Binding = New Binding("IsMouseOver") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridRow), 1)},
                .Value = True
            }
            hoverRowTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridRowHoverBackgroundBrush")))
            style.Triggers.Add(hoverRowTrigger)

            Dim hoverCellTrigger As New Trigger() With {.Property = UIElement.IsMouseOverProperty, .Value = True}
            hoverCellTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridRowHoverBackgroundBrush")))
            style.Triggers.Add(hoverCellTrigger)

            Dim selectedRowTrigger As New DataTrigger() With {
                .Binding = New Binding("IsSelected") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridRow), 1)},
                .Value = True
            }
            selectedRowTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridSelectedRowBackgroundBrush")))
            selectedRowTrigger.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("GridSelectedRowForegroundBrush")))
            style.Triggers.Add(selectedRowTrigger)

            Dim selectedCellTrigger As New Trigger() With {.Property = DataGridCell.IsSelectedProperty, .Value = True}
            selectedCellTrigger.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridSelectedRowBackgroundBrush")))
            selectedCellTrigger.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("GridSelectedRowForegroundBrush")))
            style.Triggers.Add(selectedCellTrigger)

            Return style
        End Function

        ''' <summary>
        ''' The border takes its brushes and thickness from the cell through TemplatedParent
        ''' bindings, so the cell style's setters and triggers decide what is drawn. Content is
        ''' centred vertically.
        ''' </summary>
        Private Shared Function CreateGridCellTemplate() As ControlTemplate
            Dim borderFactory As New FrameworkElementFactory(GetType(Border))
            borderFactory.Name = "CellBorder"
            borderFactory.SetBinding(Border.BackgroundProperty, New Binding("Background") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            borderFactory.SetBinding(Border.BorderBrushProperty, New Binding("BorderBrush") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            borderFactory.SetBinding(Border.BorderThicknessProperty, New Binding("BorderThickness") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})

            Dim presenterFactory As New FrameworkElementFactory(GetType(ContentPresenter))
            presenterFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            borderFactory.AppendChild(presenterFactory)

            Return New ControlTemplate(GetType(DataGridCell)) With {.VisualTree = borderFactory}
        End Function

        ''' <summary>
        ''' The custom template replaces the built-in header visuals with the SortGlyph text and two
        ''' transparent resize thumbs. Column separators are collapsed, and the header is fixed at
        ''' 34 high.
        ''' </summary>
        Private Function CreateGridHeaderStyle() As Style
            Dim style As New Style(GetType(DataGridColumnHeader))
            style.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("GridHeaderBackgroundBrush")))
            style.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("GridHeaderForegroundBrush")))
            style.Setters.Add(New Setter(Control.BorderBrushProperty, DynamicResource("GridBorderBrush")))
            style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0, 0, 1, 1)))
            style.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(10, 0, 10, 0)))
            style.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
            style.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Left))
            style.Setters.Add(New Setter(DataGridColumnHeader.SeparatorVisibilityProperty, Visibility.Collapsed))
            style.Setters.Add(New Setter(FrameworkElement.HeightProperty, 34.0R))
            style.Setters.Add(New Setter(Control.TemplateProperty, CreateGridHeaderTemplate()))
            Return style
        End Function

        ''' <summary>
        ''' A grid holds the bordered content, with the sort glyph docked on the right, and two
        ''' resize thumbs laid over it. The thumbs use the names PART_LeftHeaderGripper and
        ''' PART_RightHeaderGripper, which DataGridColumnHeader looks up in its template, so column
        ''' resizing keeps working.
        ''' </summary>
        Private Shared Function CreateGridHeaderTemplate() As ControlTemplate
            Dim gridFactory As New FrameworkElementFactory(GetType(Grid))
            gridFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
            gridFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch)

            Dim borderFactory As New FrameworkElementFactory(GetType(Border))
            borderFactory.Name = "HeaderBorder"
            borderFactory.SetBinding(Border.BackgroundProperty, New Binding("Background") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            borderFactory.SetBinding(Border.BorderBrushProperty, New Binding("BorderBrush") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            borderFactory.SetBinding(Border.BorderThicknessProperty, New Binding("BorderThickness") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            borderFactory.SetBinding(Border.PaddingProperty, New Binding("Padding") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})

            Dim contentDockPanel As New FrameworkElementFactory(GetType(DockPanel))
            contentDockPanel.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
            contentDockPanel.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch)
            contentDockPanel.SetValue(DockPanel.LastChildFillProperty, True)

            ' Collapsed by default. The template triggers show it only while the column's
            ' SortDirection is Ascending or Descending, which ApplyDefaultSort or a user click
            ' sets.
            Dim sortGlyph As New FrameworkElementFactory(GetType(TextBlock))
            sortGlyph.Name = "SortGlyph"
            sortGlyph.SetValue(DockPanel.DockProperty, Dock.Right)
            sortGlyph.SetValue(TextBlock.TextProperty, "▲")
            sortGlyph.SetValue(TextBlock.FontSizeProperty, 10.0R)
            sortGlyph.SetValue(FrameworkElement.MarginProperty, New Thickness(8, 0, 0, 0))
            sortGlyph.SetValue(UIElement.VisibilityProperty, Visibility.Collapsed)
            sortGlyph.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            sortGlyph.SetBinding(TextBlock.ForegroundProperty, New Binding("Foreground") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            contentDockPanel.AppendChild(sortGlyph)

            Dim presenter As New FrameworkElementFactory(GetType(ContentPresenter))
            presenter.SetBinding(FrameworkElement.HorizontalAlignmentProperty, New Binding("HorizontalContentAlignment") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            presenter.SetBinding(FrameworkElement.VerticalAlignmentProperty, New Binding("VerticalContentAlignment") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            presenter.SetBinding(TextElement.ForegroundProperty, New Binding("Foreground") With {.RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)})
            contentDockPanel.AppendChild(presenter)

            borderFactory.AppendChild(contentDockPanel)
            gridFactory.AppendChild(borderFactory)

            Dim leftGripper = CreateGridHeaderResizeGripper("PART_LeftHeaderGripper", HorizontalAlignment.Left)
            gridFactory.AppendChild(leftGripper)

            Dim rightGripper = CreateGridHeaderResizeGripper("PART_RightHeaderGripper", HorizontalAlignment.Right)
            gridFactory.AppendChild(rightGripper)

            ' The triggers target the glyph by the name SortGlyph, so that name must match the
            ' factory's Name.
            Dim template As New ControlTemplate(GetType(DataGridColumnHeader)) With {.VisualTree = gridFactory}

            Dim ascendingTrigger As New Trigger() With {.Property = DataGridColumnHeader.SortDirectionProperty, .Value = ListSortDirection.Ascending}
            ascendingTrigger.Setters.Add(New Setter(TextBlock.TextProperty, "▲", "SortGlyph"))
            ascendingTrigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible, "SortGlyph"))
            template.Triggers.Add(ascendingTrigger)

            Dim descendingTrigger As New Trigger() With {.Property = DataGridColumnHeader.SortDirectionProperty, .Value = ListSortDirection.Descending}
            descendingTrigger.Setters.Add(New Setter(TextBlock.TextProperty, "▼", "SortGlyph"))
            descendingTrigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible, "SortGlyph"))
            template.Triggers.Add(descendingTrigger)

            Return template
        End Function

        ''' <summary>
        ''' Seven-unit thumbs with a horizontal resize cursor. Their template is an empty
        ''' transparent border, so they are invisible but still receive mouse input.
        ''' </summary>
        Private Shared Function CreateGridHeaderResizeGripper(name As String, alignment As HorizontalAlignment) As FrameworkElementFactory
            Dim thumbFactory As New FrameworkElementFactory(GetType(Thumb)) With {.Name = name}
            thumbFactory.SetValue(FrameworkElement.WidthProperty, 7.0R)
            thumbFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, alignment)
            thumbFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch)
            thumbFactory.SetValue(Control.BackgroundProperty, Brushes.Transparent)
            thumbFactory.SetValue(Control.TemplateProperty, CreateGridHeaderResizeGripperTemplate())
            thumbFactory.SetValue(FrameworkElement.CursorProperty, Cursors.SizeWE)
            Return thumbFactory
        End Function

        Private Shared Function CreateGridHeaderResizeGripperTemplate() As ControlTemplate
            Dim borderFactory As New FrameworkElementFactory(GetType(Border))
            borderFactory.SetValue(Border.BackgroundProperty, Brushes.Transparent)
            Return New ControlTemplate(GetType(Thumb)) With {.VisualTree = borderFactory}
        End Function

        ''' <summary>
        ''' Stores the resolved style under the ScrollBar type key in the element's own resources,
        ''' so scroll bars inside the element use it implicitly. If neither resource is found, an
        ''' earlier local entry is removed so the inherited default applies again.
        ''' </summary>
        Private Sub ApplySecurityPostureScrollBarStyle(element As FrameworkElement)
            Dim style As Style = CreateSecurityPostureScrollBarStyle()
            If style Is Nothing Then
                element.Resources.Remove(GetType(ScrollBar))
            Else
                element.Resources(GetType(ScrollBar)) = style
            End If
        End Sub

        ''' <summary>
        ''' Prefers DeviceGridScrollBarStyle and otherwise falls back to any implicit ScrollBar
        ''' style in reach. TryFindResource searches upward from this control, so the result depends
        ''' on whether the control is already in a tree.
        ''' </summary>
        Private Function CreateSecurityPostureScrollBarStyle() As Style
            Return If(TryCast(TryFindResource("DeviceGridScrollBarStyle"), Style), TryCast(TryFindResource(GetType(ScrollBar)), Style))
        End Function

        ''' <summary>
        ''' When _contentScrollViewer is Nothing the event is left unhandled, and the grid scrolls
        ''' itself.
        ''' </summary>
        Private Sub DataGrid_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
            If _contentScrollViewer Is Nothing Then
                Return
            End If

            ' Otherwise the grid's own ScrollViewer would consume the wheel. Marking the event
            ' handled and raising MouseWheel again on the outer viewer scrolls the page or side
            ' panel that holds the grid, even when the pointer is over a grid.
            e.Handled = True
            ' Wheel events from the three drilldown grids go to the drilldown scroller; those from
            ' every other grid go to the main content scroller. The forwarded event keeps the
            ' original device, timestamp and delta.
            Dim target As ScrollViewer = If(sender Is _drilldownFindingsGrid OrElse sender Is _drilldownDevicesGrid OrElse sender Is _drilldownDeviceFindingsGrid, _drilldownScrollViewer, _contentScrollViewer)
            Dim forwarded As New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
                .RoutedEvent = MouseWheelEvent,
                .Source = sender
            }
            target.RaiseEvent(forwarded)
        End Sub

        ''' <summary>
        ''' The column binds and sorts on the same property path. MinWidth is capped at 90, so a
        ''' narrower column uses its own width as its minimum. Example: width 85 gives MinWidth 85;
        ''' width 250 gives MinWidth 90.
        ''' </summary>
        Private Sub AddTextColumn(grid As DataGrid, header As String, bindingPath As String, width As Double)
            Dim columns = grid.Columns
            Dim column As New DataGridTextColumn() With {
                .Header = header,
                .Binding = New Binding(bindingPath),
                .SortMemberPath = bindingPath,
                .CanUserSort = True,
                .Width = New DataGridLength(width),
                .MinWidth = Math.Min(width, 90)
            }
            column.ElementStyle = CreateTextElementStyle(HorizontalAlignment.Left)
            columns.Add(column)
        End Sub

        ''' <summary>
        ''' Same as AddTextColumn, but the text is centred and the MinWidth cap is 70. Example:
        ''' width 80 gives MinWidth 70.
        ''' </summary>
        Private Sub AddNumberColumn(grid As DataGrid, header As String, bindingPath As String, width As Double)
            Dim columns = grid.Columns
            Dim column As New DataGridTextColumn() With {
                .Header = header,
                .Binding = New Binding(bindingPath),
                .SortMemberPath = bindingPath,
                .CanUserSort = True,
                .Width = New DataGridLength(width),
                .MinWidth = Math.Min(width, 70)
            }
            column.ElementStyle = CreateTextElementStyle(HorizontalAlignment.Center)
            columns.Add(column)
        End Sub

        ''' <summary>
        ''' The cell text takes its Foreground from the enclosing cell, so selection and hover
        ''' foregrounds reach it. NoWrap keeps rows on a single line, and the padding supplies
        ''' spacing that the plain cell template does not provide.
        ''' </summary>
        Private Function CreateTextElementStyle(alignment As HorizontalAlignment) As Style
            Dim style As New Style(GetType(TextBlock))
            style.Setters.Add(New Setter(TextBlock.ForegroundProperty, New Binding("Foreground") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridCell), 1)}))
            style.Setters.Add(New Setter(TextBlock.TextWrappingProperty, TextWrapping.NoWrap))
            style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
            style.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, alignment))
            style.Setters.Add(New Setter(TextBlock.PaddingProperty, New Thickness(10, 6, 10, 6)))
            Return style
        End Function

        ''' <summary>
        ''' SelectedIndex 0 selects the first item, which every caller makes the All entry, before
        ''' any handler is attached.
        ''' </summary>
        Private Function CreateFilterCombo(items As IEnumerable(Of ComboBoxItem)) As ComboBox
            Dim combo As New ComboBox() With {.Height = 30, .Margin = New Thickness(0, 0, 10, 0)}
            combo.SetResourceReference(Control.BackgroundProperty, "ComboBoxBackgroundBrush")
            combo.SetResourceReference(Control.ForegroundProperty, "ComboBoxForegroundBrush")
            combo.SetResourceReference(Control.BorderBrushProperty, "ComboBoxBorderBrush")
            For Each item In items
                combo.Items.Add(item)
            Next
            combo.SelectedIndex = 0
            Return combo
        End Function

        Private Shared Function FilterItem(text As String, value As String) As ComboBoxItem
            Dim item As New ComboBoxItem() With {.Content = text, .Tag = value}
            item.SetResourceReference(Control.ForegroundProperty, "ComboBoxForegroundBrush")
            Return item
        End Function

        ''' <summary>
        ''' Places the label in the given column and the control in the next one. Callers pass even
        ''' columns, so each pair lines up with an auto-width label column followed by a sized
        ''' control column.
        ''' </summary>
        Private Sub AddFilter(grid As Grid, label As String, control As Control, column As Integer)
            Dim text As New TextBlock() With {.Text = label, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 8, 0)}
            text.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            Grid.SetColumn(text, column)
            grid.Children.Add(text)
            Grid.SetColumn(control, column + 1)
            grid.Children.Add(control)
        End Sub

        ''' <summary>
        ''' Returns the selected item's Tag. Returns an empty string when nothing is selected or the
        ''' Tag is not a string.
        ''' </summary>
        Private Shared Function GetSelectedFilter(combo As ComboBox) As String
            Dim item = TryCast(combo.SelectedItem, ComboBoxItem)
            Return If(TryCast(item?.Tag, String), String.Empty)
        End Function

        ''' <summary>
        ''' Blank values are replaced with "Not loaded", so HeaderStatusText is never empty. The
        ''' event is raised even when the text does not change.
        ''' </summary>
        Private Sub SetHeaderStatus(value As String)
            _headerStatusText = If(String.IsNullOrWhiteSpace(value), "Not loaded", value)
            RaiseEvent HeaderStatusChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Resolves a brush by key, falling back to Transparent when the key is missing or does not
        ''' hold a Brush.
        ''' </summary>
        Private Function GetBrush(resourceKey As String) As Brush
            Return If(TryCast(TryFindResource(resourceKey), Brush), Brushes.Transparent)
        End Function

        ''' <summary>
        ''' Turns a compound token into display text. Five tokens have fixed spellings. Any other
        ''' token gets a space before each capital that does not follow whitespace, and then only
        ''' its first character stays upper case. Example: TwoWords becomes "Two Words" and then
        ''' "Two words". Blank input gives an empty string.
        ''' </summary>
        Friend Shared Function DisplayStatusOrCategory(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If
            Dim normalized = value.Trim()
            Select Case normalized.ToUpperInvariant()
                Case "ATTENTIONNEEDED"
                    Return "Attention needed"
                Case "ATRISK"
                    Return "At risk"
                Case "ATTACKSURFACE"
                    Return "Attack surface"
                Case "LOCALSECURITY"
                    Return "Local security"
                Case "ALVERIXHEALTH"
                    Return "Alverix health"
                Case Else
                    Dim builder As New StringBuilder()
                    For i = 0 To normalized.Length - 1
                        Dim current = normalized(i)
                        If i > 0 AndAlso Char.IsUpper(current) AndAlso Not Char.IsWhiteSpace(normalized(i - 1)) Then
                            builder.Append(" "c)
                        End If
                        builder.Append(current)
                    Next
                    Dim result = builder.ToString()
                    ' Lower-casing uses the current culture. A result of one character or none is
                    ' returned unchanged.
                    Return If(result.Length <= 1, result, Char.ToUpper(result(0), CultureInfo.CurrentCulture) & result.Substring(1).ToLower(CultureInfo.CurrentCulture))
            End Select
        End Function

        ''' <summary>
        ''' Blank values are shown as a dash; other values are trimmed.
        ''' </summary>
        Private Shared Function DisplayText(value As String) As String
            Return If(String.IsNullOrWhiteSpace(value), "-", value.Trim())
        End Function

        ''' <summary>
        ''' The value with the lowest GetSeveritySort rank wins. OrderBy is stable, so among equal
        ''' ranks (Info and Information) the first in input order is returned with its own spelling.
        ''' Unrecognised values rank 4 and are returned only when no known severity is present. A
        ''' blank result becomes an empty string.
        ''' </summary>
        Private Shared Function GetWorstSeverity(values As IEnumerable(Of String)) As String
            Dim worst = (If(values, Enumerable.Empty(Of String)()) _
                .OrderBy(Function(value) GetSeveritySort(value)) _
                .FirstOrDefault())
            Return If(String.IsNullOrWhiteSpace(worst), String.Empty, worst)
        End Function

        ''' <summary>
        ''' Ranks Critical 0, High 1, Warning 2, Info or Information 3, and anything else, including
        ''' Nothing, 4. Comparisons ignore case but not surrounding spaces, so " High" ranks 4.
        ''' </summary>
        Private Shared Function GetSeveritySort(severity As String) As Integer
            If String.Equals(severity, "Critical", StringComparison.OrdinalIgnoreCase) Then
                Return 0
            End If
            If String.Equals(severity, "High", StringComparison.OrdinalIgnoreCase) Then
                Return 1
            End If
            If String.Equals(severity, "Warning", StringComparison.OrdinalIgnoreCase) Then
                Return 2
            End If
            If String.Equals(severity, "Info", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(severity, "Information", StringComparison.OrdinalIgnoreCase) Then
                Return 3
            End If
            Return 4
        End Function

        ''' <summary>
        ''' A missing value shows as a dash. Otherwise the value is converted to local time and
        ''' shown with the current culture's short date and time pattern, "g".
        ''' </summary>
        Private Shared Function FormatDateTime(value As DateTimeOffset?) As String
            If Not value.HasValue Then
                Return "-"
            End If
            Return value.Value.ToLocalTime().ToString("g", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' A second call while a load is running returns at once without waiting for it. The
        ''' summary is loaded first, then the tables with allowDuringSummaryLoad set: _isLoading is
        ''' still True at that point and would otherwise make LoadTablesAsync return immediately.
        ''' </summary>
        Public Async Function LoadAsync() As Task
            If _isLoading Then
                Return
            End If
            _isLoading = True
            SetHeaderStatus("Loading...")
            ' Cancellation is rethrown to the caller. Any other failure is shown in the header and
            ' the empty-state line and closes the drilldown. Finally clears _isLoading on every
            ' path, including cancellation.
            Try
                Dim summary = Await _adminConnection.GetSecurityPostureSummaryAsync(_cancellationToken)
                ApplySummary(summary)
                Await LoadTablesAsync(True)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                SetHeaderStatus("Load failed")
                _emptyText.Text = "Security posture data could not be loaded."
                _emptyText.Visibility = Visibility.Visible
                CloseDrilldownPanel()
            Finally
                _isLoading = False
            End Try
        End Function

        ''' <summary>
        ''' Reads the current filters, then runs the findings search (limit 50) and the devices
        ''' search (limit 100) one after the other, and refills the category, finding and device
        ''' rows. Exceptions from either search propagate to the caller and leave the rows as they
        ''' were.
        ''' </summary>
        Private Async Function LoadTablesAsync(Optional allowDuringSummaryLoad As Boolean = False) As Task
            ' AndAlso binds tighter than OrElse, so this reads (_isLoading AndAlso Not
            ' allowDuringSummaryLoad) OrElse cancelled. A cancelled token always returns, while a
            ' running summary load blocks only calls that did not opt in.
            If _isLoading AndAlso Not allowDuringSummaryLoad OrElse _cancellationToken.IsCancellationRequested Then
                Return
            End If
            _tablesLoadVersion += 1
            Dim loadVersion = _tablesLoadVersion
            Dim severity = GetSelectedFilter(_severityFilter)
            Dim category = GetSelectedFilter(_categoryFilter)
            Dim status = GetSelectedFilter(_statusFilter)
            ' The same trimmed text is sent by the drilldown requests, so the tables and the
            ' drilldown filter on identical search text.
            Dim textSearch = If(_searchBox.Text, String.Empty).Trim()
            Dim findingsResponse = Await _adminConnection.SearchSecurityPostureFindingsAsync(New SecurityPostureFindingsSearchRequestDto() With {
                .Severity = severity,
                .Category = category,
                .TextSearch = textSearch,
                .Limit = 50
            }, _cancellationToken)
            ' The findings request carries no status. Status applies only to the devices search,
            ' and unknown devices are requested only when the Unknown status is selected.
            Dim includeUnknownDevices = String.Equals(status, "Unknown", StringComparison.OrdinalIgnoreCase)
            Dim devicesResponse = Await _adminConnection.SearchSecurityPostureDevicesAsync(New SecurityPostureDevicesSearchRequestDto() With {
                .Severity = severity,
                .Category = category,
                .Status = status,
                .TextSearch = textSearch,
                .IncludeUnknownDevices = includeUnknownDevices,
                .Limit = 100
            }, _cancellationToken)
            ' A newer LoadTablesAsync started during one of the awaits, so these results belong to
            ' filter values that are no longer current.
            If loadVersion <> _tablesLoadVersion Then
                Return
            End If

            ' The category rows come from the same findings list that fills the findings grid, so
            ' the two tables always describe the same set.
            ApplyFilteredCategorySummary(findingsResponse?.Findings)

            ' Clearing a collection drops the grid's selection. The resulting SelectionChanged
            ' finds no selected row and returns, so the drilldown keeps its last content.
            _findingRows.Clear()
            For Each finding In If(findingsResponse?.Findings, New List(Of SecurityPostureFindingSummaryDto))
                _findingRows.Add(New SecurityPostureFindingRow(finding))
            Next

            _deviceRows.Clear()
            For Each device In If(devicesResponse?.Devices, New List(Of SecurityPostureDeviceSearchResultDto))
                _deviceRows.Add(New SecurityPostureDeviceRow(device))
            Next
        End Function

        ''' <summary>
        ''' Async Sub so it can be used from event lambdas. An exception escaping an Async Sub would
        ''' be raised on the dispatcher, so this Try catches every failure of a filter-driven load.
        ''' Cancellation is swallowed silently; other errors only update the header.
        ''' </summary>
        Private Async Sub ReloadTablesFromFilters()
            Try
                Await LoadTablesAsync(False)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                SetHeaderStatus("Load failed")
            End Try
        End Sub

        ''' <summary>
        ''' Ignores deselection, and ignores selections made while another drilldown is loading. The
        ''' request carries the current severity, status and search text, but its category comes
        ''' from the selected row, not the category combo.
        ''' </summary>
        Private Async Sub CategoryGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedCategory = TryCast(_categoryGrid.SelectedItem, SecurityPostureCategoryRow)
            If selectedCategory Is Nothing OrElse _isLoadingDrilldown Then
                Return
            End If
            ' Clearing the other grids raises their SelectionChanged with no selected item, so
            ' those handlers return before loading anything.
            _findingsGrid.SelectedItem = Nothing
            _devicesGrid.SelectedItem = Nothing
            Await LoadDrilldownAsync(New SecurityPostureDrilldownGetRequestDto() With {
                .ContextKind = "Category",
                .Category = selectedCategory.Category,
                .Severity = GetSelectedFilter(_severityFilter),
                .Status = GetSelectedFilter(_statusFilter),
                .TextSearch = If(_searchBox.Text, String.Empty).Trim()
            })
        End Sub

        Private Async Sub FindingsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedFinding = TryCast(_findingsGrid.SelectedItem, SecurityPostureFindingRow)
            If selectedFinding Is Nothing OrElse _isLoadingDrilldown Then
                Return
            End If
            _categoryGrid.SelectedItem = Nothing
            _devicesGrid.SelectedItem = Nothing
            ' The finding context sends the row's key and category. The severity sent is the
            ' combo's value, not the finding's own severity.
            Await LoadDrilldownAsync(New SecurityPostureDrilldownGetRequestDto() With {
                .ContextKind = "Finding",
                .FindingKey = selectedFinding.FindingKey,
                .Category = selectedFinding.Category,
                .Severity = GetSelectedFilter(_severityFilter),
                .Status = GetSelectedFilter(_statusFilter),
                .TextSearch = If(_searchBox.Text, String.Empty).Trim()
            })
        End Sub

        Private Async Sub DevicesGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedDevice = TryCast(_devicesGrid.SelectedItem, SecurityPostureDeviceRow)
            If selectedDevice Is Nothing OrElse _isLoadingDrilldown Then
                Return
            End If
            _categoryGrid.SelectedItem = Nothing
            _findingsGrid.SelectedItem = Nothing
            ' The device context sends only the device id together with the combo and search
            ' values; no category is included.
            Await LoadDrilldownAsync(New SecurityPostureDrilldownGetRequestDto() With {
                .ContextKind = "Device",
                .DeviceId = selectedDevice.DeviceId,
                .Severity = GetSelectedFilter(_severityFilter),
                .Status = GetSelectedFilter(_statusFilter),
                .TextSearch = If(_searchBox.Text, String.Empty).Trim()
            })
        End Sub

        ''' <summary>
        ''' Opens the panel and shows "Loading..." before the request, then applies the response. An
        ''' unsupported-request error switches to LoadFallbackDrilldownAsync. Any other error shows
        ''' its message in the meta line and blanks the recommendation and evidence, leaving earlier
        ''' rows in the grids. Cancellation returns quietly; the Return inside Catch still runs
        ''' Finally.
        ''' </summary>
        Private Async Function LoadDrilldownAsync(request As SecurityPostureDrilldownGetRequestDto) As Task
            If _isLoadingDrilldown OrElse _cancellationToken.IsCancellationRequested Then
                Return
            End If
            _isLoadingDrilldown = True
            OpenDrilldownPanel()
            _drilldownTitleText.Text = "Loading..."
            _drilldownMetaText.Text = String.Empty
            ' Visual Basic does not allow Await inside a Catch block, so the decision to fall back
            ' is carried out of the Try in this flag.
            Dim useFallback = False

            Try
                Dim drilldown = Await _adminConnection.GetSecurityPostureDrilldownAsync(request, _cancellationToken)
                ApplyDrilldown(drilldown)
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
                If IsUnsupportedDrilldownError(ex) Then
                    useFallback = True
                Else
                    _drilldownTitleText.Text = "Details could not be loaded"
                    _drilldownMetaText.Text = ex.Message
                    _drilldownRecommendationText.Text = String.Empty
                    _drilldownEvidenceText.Text = String.Empty
                End If
            Finally
                _isLoadingDrilldown = False
            End Try

            ' The fallback is awaited outside the Try, after _isLoadingDrilldown has been cleared.
            ' Its exceptions are handled by its own Catch, and selection handlers are not
            ' held back while it runs.
            If useFallback Then
                Try
                    Await LoadFallbackDrilldownAsync(request)
                Catch ex As OperationCanceledException
                Catch ex As Exception
                    _drilldownTitleText.Text = "Details could not be loaded"
                    _drilldownMetaText.Text = ex.Message
                End Try
            End If
        End Function

        ''' <summary>
        ''' Rebuilds the panel from the ordinary findings and devices searches when the server lacks
        ''' the drilldown request. A row still selected in the matching grid overrides the request:
        ''' a finding row supplies its category and severity, and a category row supplies its
        ''' category. A selected device row needs no search; the panel shows just that row and
        ''' returns.
        ''' </summary>
        Private Async Function LoadFallbackDrilldownAsync(request As SecurityPostureDrilldownGetRequestDto) As Task
            ' Request fields that are Nothing become empty strings, the same value the All filter
            ' items send.
            Dim category = If(request.Category, String.Empty)
            Dim severity = If(request.Severity, String.Empty)
            Dim status = If(request.Status, String.Empty)
            Dim textSearch = If(request.TextSearch, String.Empty)
            ' The grids are read again here, so the fallback follows the row that is selected now.
            ' If no matching row is selected, the request's own values are used and the title
            ' keeps whatever LoadDrilldownAsync last set.
            If String.Equals(request.ContextKind, "Finding", StringComparison.OrdinalIgnoreCase) Then
                Dim findingRow = TryCast(_findingsGrid.SelectedItem, SecurityPostureFindingRow)
                If findingRow IsNot Nothing Then
                    category = findingRow.Category
                    severity = findingRow.Severity
                    _drilldownTitleText.Text = findingRow.Title
                    _drilldownRecommendationText.Text = If(String.IsNullOrWhiteSpace(findingRow.Recommendation), String.Empty, $"Recommendation: {findingRow.Recommendation}")
                End If
            ElseIf String.Equals(request.ContextKind, "Category", StringComparison.OrdinalIgnoreCase) Then
                Dim categoryRow = TryCast(_categoryGrid.SelectedItem, SecurityPostureCategoryRow)
                If categoryRow IsNot Nothing Then
                    category = categoryRow.Category
                    _drilldownTitleText.Text = categoryRow.CategoryDisplay
                    _drilldownRecommendationText.Text = String.Empty
                End If
            ElseIf String.Equals(request.ContextKind, "Device", StringComparison.OrdinalIgnoreCase) Then
                Dim deviceRow = TryCast(_devicesGrid.SelectedItem, SecurityPostureDeviceRow)
                If deviceRow IsNot Nothing Then
                    _drilldownTitleText.Text = deviceRow.DeviceName
                    _drilldownMetaText.Text = $"{deviceRow.PostureStatusDisplay} | {deviceRow.ActiveFindingCount} active finding(s)"
                    _selectedDrilldownDevice = deviceRow
                    _drilldownDeviceRows.Clear()
                    _drilldownDeviceRows.Add(deviceRow)
                    _drilldownFindingRows.Clear()
                    _drilldownDeviceFindingRows.Clear()
                    _drilldownFindingsSection.Visibility = Visibility.Collapsed
                    _drilldownDevicesSection.Visibility = Visibility.Visible
                    _drilldownDeviceFindingsSection.Visibility = Visibility.Collapsed
                    _drilldownOpenDeviceButton.Visibility = Visibility.Visible
                    Return
                End If
            End If

            ' Same limits as the main tables, but unknown devices are never included. The category
            ' comes from the context, not from the category combo.
            Dim findingsResponse = Await _adminConnection.SearchSecurityPostureFindingsAsync(New SecurityPostureFindingsSearchRequestDto() With {
                .Severity = severity,
                .Category = category,
                .TextSearch = textSearch,
                .Limit = 50
            }, _cancellationToken)
            Dim devicesResponse = Await _adminConnection.SearchSecurityPostureDevicesAsync(New SecurityPostureDevicesSearchRequestDto() With {
                .Severity = severity,
                .Category = category,
                .Status = status,
                .TextSearch = textSearch,
                .IncludeUnknownDevices = False,
                .Limit = 100
            }, _cancellationToken)

            ' Joins the display forms of severity and category with a space; Trim removes the
            ' stray space when either is empty. Example: empty severity and AttackSurface give
            ' "Attack surface".
            _drilldownMetaText.Text = $"{DisplayStatusOrCategory(severity)} {DisplayStatusOrCategory(category)}".Trim()
            _drilldownEvidenceText.Text = String.Empty
            _drilldownFindingRows.Clear()
            For Each finding In If(findingsResponse?.Findings, New List(Of SecurityPostureFindingSummaryDto))
                _drilldownFindingRows.Add(New SecurityPostureFindingRow(finding))
            Next

            _drilldownDeviceRows.Clear()
            For Each device In If(devicesResponse?.Devices, New List(Of SecurityPostureDeviceSearchResultDto))
                _drilldownDeviceRows.Add(New SecurityPostureDeviceRow(device))
            Next
            _drilldownDeviceFindingRows.Clear()
            ' Same section rules as ApplyDrilldown, except that device findings and Open Device
            ' always stay hidden, because the searches return no per-device findings.
            _drilldownFindingsSection.Visibility = If(_drilldownFindingRows.Count = 0 OrElse String.Equals(request.ContextKind, "Finding", StringComparison.OrdinalIgnoreCase), Visibility.Collapsed, Visibility.Visible)
            _drilldownDevicesSection.Visibility = If(_drilldownDeviceRows.Count = 0, Visibility.Collapsed, Visibility.Visible)
            _drilldownDeviceFindingsSection.Visibility = Visibility.Collapsed
            _drilldownOpenDeviceButton.Visibility = Visibility.Collapsed
            ' As in ApplyDrilldown, the first device row becomes the Open Device target, but the
            ' button stays hidden here.
            _selectedDrilldownDevice = If(_drilldownDeviceRows.Count = 0, Nothing, _drilldownDeviceRows(0))
        End Function
    End Class
End Namespace
