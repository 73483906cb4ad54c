' Handles sorting, filtering, search debouncing and exposure-lookup criteria for the inventory
' overview's aggregate grid and its details drawer. Sort helpers mark one grid column with a sort
' glyph and replace the collection view's sort descriptions inside DeferRefresh, so the view
' refreshes once per change. Exposure date presets and the manual date inputs share the
' _suppressExposureRangeChange flag, so changes the code makes itself do not trigger the other
' handler. Search boxes only restart a debounce timer for the active section, while the drawer's
' device search rebuilds its visible rows at once from the full device list.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Friend Class InventoryOverviewControl
    Inherits UserControl

    ''' <summary>
    ''' Sorts the aggregate view ascending by a raw binding path and puts the glyph on the column
    ''' whose SortMemberPath matches it. _currentSortColumnKey is left unchanged. If no column
    ''' matches, the view is still sorted but no glyph is shown. If ItemsSource is Nothing,
    ''' GetDefaultView returns Nothing, so only the glyphs change.
    ''' </summary>
    Private Sub SetAggregateSort(bindingPath As String)
        For Each column As DataGridColumn In _aggregateGrid.Columns
            column.SortDirection = Nothing
        Next

        Dim sortColumn = _aggregateGrid.Columns.FirstOrDefault(Function(column) String.Equals(column.SortMemberPath, bindingPath, StringComparison.OrdinalIgnoreCase))
        If sortColumn IsNot Nothing Then
            sortColumn.SortDirection = ListSortDirection.Ascending
        End If

        Dim view = CollectionViewSource.GetDefaultView(_aggregateGrid.ItemsSource)
        If view Is Nothing Then
            Return
        End If

        Using view.DeferRefresh()
            view.SortDescriptions.Clear()
            view.SortDescriptions.Add(New SortDescription(bindingPath, ListSortDirection.Ascending))
        End Using
    End Sub

    ''' <summary>
    ''' Changes, exposure and hardware sections sort newest or largest first on a fixed key. Any
    ''' other section falls through to an ascending sort on the software column.
    ''' </summary>
    Private Sub ApplyDefaultAggregateSort()
        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            ApplyAggregateSort("Date", ListSortDirection.Descending)
            Return
        End If

        If String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
            ApplyAggregateSort("ExposureStart", ListSortDirection.Descending)
            Return
        End If

        If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            ApplyAggregateSort("Devices", ListSortDirection.Descending)
            Return
        End If

        ApplyAggregateSort(SectionSoftware, ListSortDirection.Ascending)
        ' In product-versions mode the single-key sort just applied is replaced by software, then
        ' Version. Rows for the same product then list their versions in order, while the glyph
        ' stays on the software column.
        If IsSoftwareProductVersionsMode() Then
            Dim view = CollectionViewSource.GetDefaultView(_aggregateGrid.ItemsSource)
            If view IsNot Nothing Then
                Using view.DeferRefresh()
                    view.SortDescriptions.Clear()
                    view.SortDescriptions.Add(New SortDescription(SectionSoftware, ListSortDirection.Ascending))
                    view.SortDescriptions.Add(New SortDescription("Version", ListSortDirection.Ascending))
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves columnKey against the column specs, not the grid columns. An unknown key, or a spec
    ''' with a blank SortPath, returns before any state changes, so the previous sort and glyphs
    ''' stay in place.
    ''' </summary>
    Private Sub ApplyAggregateSort(columnKey As String, direction As ListSortDirection)
        Dim column = _aggregateColumnSpecs.FirstOrDefault(Function(candidate) String.Equals(candidate.Key, columnKey, StringComparison.OrdinalIgnoreCase))
        If column Is Nothing OrElse String.IsNullOrWhiteSpace(column.SortPath) Then
            Return
        End If

        _currentSortColumnKey = column.Key
        _currentSortDirection = direction
        ' Grid columns are matched to specs through the column-to-spec dictionary. A column with
        ' no spec always has its glyph cleared, because spec stays Nothing.
        For Each gridColumn As DataGridColumn In _aggregateGrid.Columns
            Dim spec As InventoryColumnSpec = Nothing
            _aggregateColumnSpecByColumn.TryGetValue(gridColumn, spec)
            gridColumn.SortDirection = If(spec IsNot Nothing AndAlso String.Equals(spec.Key, column.Key, StringComparison.OrdinalIgnoreCase),
                                          New ListSortDirection?(direction),
                                          Nothing)
        Next

        Dim view = CollectionViewSource.GetDefaultView(_aggregateGrid.ItemsSource)
        If view IsNot Nothing Then
            Using view.DeferRefresh()
                view.SortDescriptions.Clear()
                view.SortDescriptions.Add(New SortDescription(column.SortPath, direction))
            End Using
            ' Re-sorting can move or hide the selected row, so the selection is restored after the
            ' deferred refresh has finished.
            PreserveAggregateSelectionAfterViewChange()
        End If
    End Sub

    ''' <summary>
    ''' Details-grid counterpart of SetAggregateSort: ascending on bindingPath, with the glyph found
    ''' by SortMemberPath and no recorded sort state.
    ''' </summary>
    Private Sub SetDetailsSort(bindingPath As String)
        For Each column As DataGridColumn In _detailsGrid.Columns
            column.SortDirection = Nothing
        Next

        Dim sortColumn = _detailsGrid.Columns.FirstOrDefault(Function(column) String.Equals(column.SortMemberPath, bindingPath, StringComparison.OrdinalIgnoreCase))
        If sortColumn IsNot Nothing Then
            sortColumn.SortDirection = ListSortDirection.Ascending
        End If

        Dim view = CollectionViewSource.GetDefaultView(_detailsGrid.ItemsSource)
        If view Is Nothing Then
            Return
        End If

        Using view.DeferRefresh()
            view.SortDescriptions.Clear()
            view.SortDescriptions.Add(New SortDescription(bindingPath, ListSortDirection.Ascending))
        End Using
    End Sub

    ''' <summary>
    ''' Builds the section list's item template in code: a rounded Root border holding a grid with a
    ''' 3-pixel Accent bar and the content. Triggers set properties on those named parts.
    ''' </summary>
    Private Shared Function CreateSectionItemStyle() As Style
        Dim itemStyle As New Style(GetType(ListBoxItem))
        itemStyle.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch))
        itemStyle.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("SecondaryTextBrush")))
        itemStyle.Setters.Add(New Setter(Control.BackgroundProperty, Brushes.Transparent))
        itemStyle.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(6, 2, 6, 2)))
        itemStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0)))
        itemStyle.Setters.Add(New Setter(FrameworkElement.FocusVisualStyleProperty, Nothing))
        itemStyle.Setters.Add(New Setter(FrameworkElement.CursorProperty, Input.Cursors.Hand))

        Dim template As New ControlTemplate(GetType(ListBoxItem))
        Dim root As New FrameworkElementFactory(GetType(Border))
        root.Name = "Root"
        root.SetValue(Border.CornerRadiusProperty, New CornerRadius(4))
        root.SetValue(Border.BackgroundProperty, Brushes.Transparent)

        Dim content As New FrameworkElementFactory(GetType(Grid))
        content.SetValue(FrameworkElement.MinHeightProperty, 34.0)

        Dim accent As New FrameworkElementFactory(GetType(Border))
        accent.Name = "Accent"
        accent.SetValue(FrameworkElement.WidthProperty, 3.0)
        accent.SetValue(Border.CornerRadiusProperty, New CornerRadius(2))
        accent.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left)
        ' Hidden until the selected trigger shows it. The presenter's 13-unit left margin keeps
        ' text clear of the bar, which shares the same grid cell.
        accent.SetValue(UIElement.VisibilityProperty, Visibility.Hidden)
        accent.SetResourceReference(Border.BackgroundProperty, "AccentBrush")
        content.AppendChild(accent)

        Dim presenter As New FrameworkElementFactory(GetType(ContentPresenter))
        presenter.SetValue(FrameworkElement.MarginProperty, New Thickness(13, 8, 10, 8))
        presenter.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        content.AppendChild(presenter)
        root.AppendChild(content)
        template.VisualTree = root

        Dim selectedTrigger As New Trigger With {.Property = ListBoxItem.IsSelectedProperty, .Value = True}
        selectedTrigger.Setters.Add(New Setter(Border.BackgroundProperty, DynamicResource("PanelAltBackgroundBrush"), "Root"))
        selectedTrigger.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("PrimaryTextBrush")))
        selectedTrigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible, "Accent"))
        selectedTrigger.Setters.Add(New Setter(Control.FontWeightProperty, FontWeights.SemiBold))
        template.Triggers.Add(selectedTrigger)

        ' Added after the selected trigger, so when an item is both selected and hovered, this
        ' later trigger's Root background takes precedence.
        Dim hoverTrigger As New Trigger With {.Property = UIElement.IsMouseOverProperty, .Value = True}
        hoverTrigger.Setters.Add(New Setter(Border.BackgroundProperty, DynamicResource("DeviceQuietButtonHoverBrush"), "Root"))
        template.Triggers.Add(hoverTrigger)

        Dim disabledTrigger As New Trigger With {.Property = UIElement.IsEnabledProperty, .Value = False}
        disabledTrigger.Setters.Add(New Setter(UIElement.OpacityProperty, 0.5))
        disabledTrigger.Setters.Add(New Setter(FrameworkElement.CursorProperty, Input.Cursors.Arrow))
        template.Triggers.Add(disabledTrigger)

        itemStyle.Setters.Add(New Setter(Control.TemplateProperty, template))
        Return itemStyle
    End Function

    ''' <summary>
    ''' Wraps a key in a DynamicResourceExtension so setters resolve the brush when applied and
    ''' follow later changes to the resource.
    ''' </summary>
    Private Shared Function DynamicResource(resourceKey As String) As DynamicResourceExtension
        Return New DynamicResourceExtension(resourceKey)
    End Function

    ''' <summary>
    ''' The toolbar is rebuilt rather than updated in place, so the new expanded state shows up in
    ''' freshly created controls.
    ''' </summary>
    Private Sub ExposureCriteriaHeader_Click(sender As Object, e As RoutedEventArgs)
        _isExposureCriteriaExpanded = Not _isExposureCriteriaExpanded
        _toolbarHost.Content = CreateExposureToolbar()
    End Sub

    ''' <summary>
    ''' Resets the criteria to defaults and discards earlier results. The range preset is applied
    ''' explicitly after choosing index 1, so the date inputs match the selection whether or not a
    ''' selection handler ran.
    ''' </summary>
    Private Sub ClearExposure_Click(sender As Object, e As RoutedEventArgs)
        _exposureSoftwareBox.Text = String.Empty
        _exposurePublisherBox.Text = String.Empty
        _exposureVersionBox.Text = String.Empty
        _exposureVersionModeBox.SelectedIndex = 0
        _exposureGroupBox.Text = String.Empty
        _exposureRangeBox.SelectedIndex = 1
        ApplyExposurePresetRange()
        _exposureIncludeCurrentBox.IsChecked = True
        _exposureIncludeRemovedBox.IsChecked = True
        _exposureRows.Clear()
        _selectedExposureRow = Nothing
        ShowDetailsPlaceholder()
        _statusText.Text = "Exposure results: 0"
    End Sub

    Private Sub SoftwareSearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If String.Equals(_activeSection, SectionSoftware, StringComparison.OrdinalIgnoreCase) Then
            RestartTimer(_softwareSearchDebounceTimer)
        End If
    End Sub

    Private Sub HardwareSearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            RestartTimer(_hardwareSearchDebounceTimer)
        End If
    End Sub

    Private Sub ChangesSearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            RestartTimer(_changesSearchDebounceTimer)
        End If
    End Sub

    ''' <summary>
    ''' Stop followed by Start restarts the full interval, so Tick fires only after input has paused
    ''' for one whole interval.
    ''' </summary>
    Private Shared Sub RestartTimer(timer As DispatcherTimer)
        timer.Stop()
        timer.Start()
    End Sub

    ''' <summary>
    ''' Ignores selection changes the code makes itself, such as the switch made by
    ''' ExposureDateInput_ValueChanged. Otherwise the preset would overwrite the date the user just
    ''' entered.
    ''' </summary>
    Private Sub ExposureRangeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _suppressExposureRangeChange Then
            Return
        End If

        ApplyExposurePresetRange()
    End Sub

    ''' <summary>
    ''' A manual date edit while a preset is selected moves the range selector to index 3. The flag
    ''' stops that change from re-applying a preset over the edited date. Edits made by
    ''' SetExposureDateRange are ignored through the same flag.
    ''' </summary>
    Private Sub ExposureDateInput_ValueChanged(sender As Object, e As EventArgs)
        If _suppressExposureRangeChange OrElse String.Equals(SelectedComboText(_exposureRangeBox), "Custom", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        _suppressExposureRangeChange = True
        _exposureRangeBox.SelectedIndex = 3
        _suppressExposureRangeChange = False
    End Sub

    ''' <summary>
    ''' Both ends are computed from one DateTime.Now reading, so the span is exact. For example,
    ''' Last 24 hours at 10:00 gives yesterday 10:00 to today 10:00. Custom leaves the inputs
    ''' untouched, and any other text, including no selection, falls back to seven days.
    ''' </summary>
    Private Sub ApplyExposurePresetRange()
        Dim selected = SelectedComboText(_exposureRangeBox)
        Dim nowLocal = DateTime.Now
        Select Case selected
            Case "Last 24 hours"
                SetExposureDateRange(nowLocal.AddHours(-24), nowLocal)
            Case "Last 30 days"
                SetExposureDateRange(nowLocal.AddDays(-30), nowLocal)
            Case "Custom"
            Case Else
                SetExposureDateRange(nowLocal.AddDays(-7), nowLocal)
        End Select
    End Sub

    ''' <summary>
    ''' Raises the suppression flag so these programmatic writes are not treated as a user switch to
    ''' a custom range.
    ''' </summary>
    Private Sub SetExposureDateRange(fromLocal As DateTime, toLocal As DateTime)
        _suppressExposureRangeChange = True
        _exposureFromInput.SelectedDateTime = fromLocal
        _exposureToInput.SelectedDateTime = toLocal
        _suppressExposureRangeChange = False
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, and only then assigns fromUtc and toUtc. Otherwise it
    ''' returns the first failing message in order: missing dates, an empty or reversed range (equal
    ''' times are rejected), no state checked, then no text filter.
    ''' </summary>
    Private Function ValidateExposureLookup(ByRef fromUtc As DateTimeOffset, ByRef toUtc As DateTimeOffset) As String
        Dim fromLocal = _exposureFromInput.SelectedDateTime
        Dim toLocal = _exposureToInput.SelectedDateTime
        If Not fromLocal.HasValue Then
            Return "Select a valid From date/time."
        End If
        If Not toLocal.HasValue Then
            Return "Select a valid To date/time."
        End If
        If fromLocal.Value >= toLocal.Value Then
            Return "From must be before To."
        End If
        If Not _exposureIncludeCurrentBox.IsChecked.GetValueOrDefault() AndAlso
           Not _exposureIncludeRemovedBox.IsChecked.GetValueOrDefault() Then
            Return "Select at least one software state to include."
        End If

        If String.IsNullOrWhiteSpace(_exposureSoftwareBox.Text) AndAlso
           String.IsNullOrWhiteSpace(_exposurePublisherBox.Text) AndAlso
           String.IsNullOrWhiteSpace(_exposureVersionBox.Text) AndAlso
           String.IsNullOrWhiteSpace(GetExposureGroupText()) Then
            Return "Enter at least one software, publisher, version or group filter."
        End If

        ' The picker values are marked as local time before conversion. For example, 09:00 local
        ' at UTC+2 becomes 07:00 +00:00.
        fromUtc = New DateTimeOffset(DateTime.SpecifyKind(fromLocal.Value, DateTimeKind.Local)).ToUniversalTime()
        toUtc = New DateTimeOffset(DateTime.SpecifyKind(toLocal.Value, DateTimeKind.Local)).ToUniversalTime()
        Return String.Empty
    End Function

    Private Function GetExposureGroupText() As String
        Return If(_exposureGroupBox.Text, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Chooses between a count and two empty-state messages. For example, label "Software" with
    ''' count 12 gives "Software rows: 12". A count of zero gives filteredMessage when a toolbar or
    ''' column filter is active, and emptyMessage otherwise.
    ''' </summary>
    Private Function BuildAggregateStatusText(label As String, count As Integer, emptyMessage As String, filteredMessage As String) As String
        If count > 0 Then
            Return $"{label} rows: {count}"
        End If

        If HasCurrentToolbarFilter() OrElse GetFiltersForCurrentView().Count > 0 Then
            Return filteredMessage
        End If

        Return emptyMessage
    End Function

    ''' <summary>
    ''' A filter counts as active when a control differs from its default: blank search, status
    ''' "Current", area and type "All". Sections not listed here always report False.
    ''' </summary>
    Private Function HasCurrentToolbarFilter() As Boolean
        If String.Equals(_activeSection, SectionSoftware, StringComparison.OrdinalIgnoreCase) Then
            Return Not String.IsNullOrWhiteSpace(_softwareSearchBox.Text) OrElse
                   Not String.Equals(SelectedComboText(_softwareStatusBox), "Current", StringComparison.OrdinalIgnoreCase)
        End If

        If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            Return Not String.IsNullOrWhiteSpace(_hardwareSearchBox.Text)
        End If

        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            Return Not String.IsNullOrWhiteSpace(_changesSearchBox.Text) OrElse
                   Not String.Equals(SelectedComboText(_changesAreaBox), "All", StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(SelectedComboText(_changesTypeBox), "All", StringComparison.OrdinalIgnoreCase)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Both ends are always set, even though the tuple is typed nullable. Today starts at local
    ''' midnight, converted to UTC. Unrecognized selections fall back to the last seven days.
    ''' </summary>
    Private Function GetSelectedChangesDateRange() As Tuple(Of DateTimeOffset?, DateTimeOffset?)
        Dim toUtc = DateTimeOffset.UtcNow
        Dim selected = SelectedComboText(_changesDateRangeBox)
        Select Case selected
            Case "Today"
                Return Tuple.Create(Of DateTimeOffset?, DateTimeOffset?)(New DateTimeOffset(DateTime.Today).ToUniversalTime(), toUtc)
            Case "Last 24 hours"
                Return Tuple.Create(Of DateTimeOffset?, DateTimeOffset?)(toUtc.AddHours(-24), toUtc)
            Case "Last 30 days"
                Return Tuple.Create(Of DateTimeOffset?, DateTimeOffset?)(toUtc.AddDays(-30), toUtc)
            Case Else
                Return Tuple.Create(Of DateTimeOffset?, DateTimeOffset?)(toUtc.AddDays(-7), toUtc)
        End Select
    End Function

    ''' <summary>
    ''' Switches the drawer from its device-list layout to a field list for one change row, hiding
    ''' the search box, grid, state text and export button.
    ''' </summary>
    Private Sub ShowChangeDetails(row As InventoryChangeItemDto)
        ShowDetailsContent()
        _drawerSearchBox.Visibility = Visibility.Collapsed
        _detailsGrid.Visibility = Visibility.Collapsed
        _deviceStateText.Visibility = Visibility.Collapsed
        _exportDevicesButton.Visibility = Visibility.Collapsed
        _detailsTitleText.Text = BuildChangeTitle(row)
        SetDetailsFields(BuildChangeDetailsFields(row))
        UpdateOpenDeviceButton()
        _statusText.Text = $"Selected change: {DisplayValue(row.Item)}"
    End Sub

    Private Sub ShowExposureDetails(row As InventoryExposureLookupItemDto)
        ShowDetailsContent()
        _drawerSearchBox.Visibility = Visibility.Collapsed
        _detailsGrid.Visibility = Visibility.Collapsed
        _deviceStateText.Visibility = Visibility.Collapsed
        _exportDevicesButton.Visibility = Visibility.Collapsed
        ' Falls back to a generic title when the row has no software name.
        _detailsTitleText.Text = If(String.IsNullOrWhiteSpace(row.Software), "Software exposure", row.Software)
        SetDetailsFields(BuildExposureDetailsFields(row))
        UpdateOpenDeviceButton()
        _statusText.Text = $"Selected exposure: {DisplayValue(row.Software)}"
    End Sub

    ''' <summary>
    ''' Columns are rebuilt before sorting, so SetDetailsSort can find the Device column and show
    ''' its glyph.
    ''' </summary>
    Private Sub ConfigureSoftwareDetailsGrid()
        _detailsGrid.ItemsSource = _softwareDeviceRows
        _detailsGrid.Columns.Clear()
        _detailsGrid.Columns.Add(TextColumn("Device", "Device", 102, 12, Nothing))
        _detailsGrid.Columns.Add(InstallDateColumn("Install Date", "InstallDate", 105, 6))
        _detailsGrid.Columns.Add(DateTimeColumn("Last Seen", "LastSeenUtc", 130, 6))
        SetDetailsSort("Device")
    End Sub

    Private Sub ConfigureHardwareDetailsGrid()
        _detailsGrid.ItemsSource = _hardwareDeviceRows
        _detailsGrid.Columns.Clear()
        _detailsGrid.Columns.Add(TextColumn("Device", "Device", 126, 12, Nothing))
        _detailsGrid.Columns.Add(DateTimeColumn("Last Seen", "LastSeenUtc", 145, 6))
        SetDetailsSort("Device")
    End Sub

    Private Sub DrawerSearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ApplyDeviceSearch()
    End Sub

    ''' <summary>
    ''' Rebuilds the visible device collection from the unfiltered list on every keystroke, without
    ''' debouncing. The hardware section uses the hardware lists, and every other section uses the
    ''' software lists.
    ''' </summary>
    Private Sub ApplyDeviceSearch()
        Dim searchText = If(_drawerSearchBox.Text, String.Empty).Trim()
        If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            _hardwareDeviceRows.Clear()
            For Each row In _hardwareAllDeviceRows
                If MatchesHardwareDeviceSearch(row, searchText) Then
                    _hardwareDeviceRows.Add(row)
                End If
            Next
        Else
            _softwareDeviceRows.Clear()
            For Each row In _softwareAllDeviceRows
                If MatchesSoftwareDeviceSearch(row, searchText) Then
                    _softwareDeviceRows.Add(row)
                End If
            Next
        End If

        UpdateOpenDeviceButton()
        UpdateDeviceEmptyState(searchText)
    End Sub

    ''' <summary>
    ''' The predicate reads the current filters each time it runs, so calling this again after the
    ''' filters change re-evaluates every row.
    ''' </summary>
    Private Sub ApplyAggregateFilter()
        Dim view = CollectionViewSource.GetDefaultView(_aggregateGrid.ItemsSource)
        If view IsNot Nothing Then
            view.Filter = AddressOf AggregateRowMatchesFilters
            view.Refresh()
            PreserveAggregateSelectionAfterViewChange()
        End If
    End Sub

    ''' <summary>
    ''' Filters are combined with AND: the first failing filter rejects the row. Filters whose key
    ''' has no column spec are skipped, and a view with no filters accepts every row.
    ''' </summary>
    Private Function AggregateRowMatchesFilters(row As Object) As Boolean
        For Each filterItem In GetFiltersForCurrentView()
            Dim column = _aggregateColumnSpecs.FirstOrDefault(Function(candidate) String.Equals(candidate.Key, filterItem.Key, StringComparison.OrdinalIgnoreCase))
            If column Is Nothing Then
                Continue For
            End If

            If Not filterItem.Value.Matches(GetColumnDisplayValue(row, column), column.DataType) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
End Namespace
