' Handles the inventory view's details drawer, the aggregate grid's column header menu, CSV export
' and the device open request. Each handler first branches on the active section (Changes,
' Exposure lookup, Hardware, or Software as the fallback) to decide which remembered row or
' details-grid item it uses. The control keeps one remembered aggregate row per section, and the
' drawer shows device rows for it. Sorting, filtering and column visibility are kept per view and
' applied by rebuilding the aggregate columns; after such a view change,
' PreserveAggregateSelectionAfterViewChange keeps or drops the remembered row. The device open
' request reaches the host as the DeviceOpenRequested event, carrying the selected device's id and
' name.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Win32
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Friend Class InventoryOverviewControl
    Inherits UserControl

    Private Const SectionHardware As String = "Hardware"

    ''' <summary>
    ''' When True, both ShowDetailsPlaceholder and ShowDetailsContent show the export-devices
    ''' button; otherwise they collapse it.
    ''' </summary>
    Private _canExport As Boolean
    ''' <summary>
    ''' Device rows bound to the drawer grid after the search filter; UpdateDeviceEmptyState
    ''' compares their count with the full list below.
    ''' </summary>
    Private ReadOnly _softwareDeviceRows As ObservableCollection(Of InventorySoftwareDeviceItemDto)
    Private ReadOnly _hardwareDeviceRows As ObservableCollection(Of InventoryHardwareDeviceItemDto)
    ''' <summary>
    ''' Every device row for the selected aggregate item, before the drawer search is applied; it is
    ''' cleared only when the placeholder is shown.
    ''' </summary>
    Private ReadOnly _softwareAllDeviceRows As List(Of InventorySoftwareDeviceItemDto)
    Private ReadOnly _hardwareAllDeviceRows As List(Of InventoryHardwareDeviceItemDto)
    Private ReadOnly _detailsGrid As DataGrid
    Private ReadOnly _detailsPlaceholder As TextBlock
    Private ReadOnly _detailsContent As Grid
    Private ReadOnly _detailsFieldsPanel As StackPanel
    Private ReadOnly _deviceStateText As TextBlock
    Private ReadOnly _drawerSearchBox As TextBox
    Private ReadOnly _openDeviceButton As Button
    Private ReadOnly _exportDevicesButton As Button
    Private ReadOnly _statusText As TextBlock
    ''' <summary>
    ''' One remembered aggregate row per section, so leaving a section and coming back can keep its
    ''' selection; only the active section's field is read or cleared.
    ''' </summary>
    Private _selectedSoftwareRow As InventorySoftwareAggregateItemDto
    Private _selectedHardwareRow As InventoryHardwareAggregateItemDto
    Private _selectedChangeRow As InventoryChangeItemDto
    Private _selectedExposureRow As InventoryExposureLookupItemDto

    Public Event DeviceOpenRequested As EventHandler(Of SecurityPostureDeviceOpenRequestedEventArgs)

    ''' <summary>
    ''' Runs after the aggregate view changes. If the active section's remembered row still has a
    ''' match in the view, it is kept; otherwise the row is forgotten, the grid is deselected and
    ''' the drawer returns to its placeholder.
    ''' </summary>
    Private Sub PreserveAggregateSelectionAfterViewChange()
        ' A missing view leaves selection and drawer as they are.
        Dim view = CollectionViewSource.GetDefaultView(_aggregateGrid.ItemsSource)

        If view Is Nothing Then
            Return
        End If

        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            ' Matching is by field values rather than by reference, so a row object rebuilt with
            ' the same EventId still counts as present.
            If _selectedChangeRow IsNot Nothing AndAlso view.Cast(Of Object)().Any(Function(item) ChangeRowsMatch(TryCast(item, InventoryChangeItemDto), _selectedChangeRow)) Then
                Return
            End If

            _selectedChangeRow = Nothing
        ElseIf String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
            If _selectedExposureRow IsNot Nothing AndAlso view.Cast(Of Object)().Any(Function(item) ExposureRowsMatch(TryCast(item, InventoryExposureLookupItemDto), _selectedExposureRow)) Then
                Return
            End If

            _selectedExposureRow = Nothing
        ElseIf String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            If _selectedHardwareRow IsNot Nothing AndAlso view.Cast(Of Object)().Any(Function(item) HardwareRowsMatch(TryCast(item, InventoryHardwareAggregateItemDto), _selectedHardwareRow)) Then
                Return
            End If

            _selectedHardwareRow = Nothing
        Else
            If _selectedSoftwareRow IsNot Nothing AndAlso view.Cast(Of Object)().Any(Function(item) SoftwareRowsMatch(TryCast(item, InventorySoftwareAggregateItemDto), _selectedSoftwareRow)) Then
                Return
            End If

            _selectedSoftwareRow = Nothing
        End If

        _aggregateGrid.SelectedItem = Nothing
        ShowDetailsPlaceholder()
    End Sub

        ''' <summary>
        ''' Takes over header-click sorting for columns with a sort path, so ApplyAggregateSort
        ''' decides the order. Columns with no spec or a blank SortPath leave the event unhandled,
        ''' and the DataGrid's own sorting runs for them.
        ''' </summary>
        Private Sub AggregateGrid_Sorting(sender As Object, e As DataGridSortingEventArgs)
            Dim spec As InventoryColumnSpec = Nothing
            If Not _aggregateColumnSpecByColumn.TryGetValue(e.Column, spec) OrElse spec Is Nothing OrElse String.IsNullOrWhiteSpace(spec.SortPath) Then
                Return
            End If

            e.Handled = True
            ' Flips the column's current direction. An unsorted column (SortDirection Nothing) is
            ' not Ascending, so its first click sorts ascending and the next click sorts
            ' descending.
            Dim direction As ListSortDirection = If(e.Column.SortDirection = ListSortDirection.Ascending, ListSortDirection.Descending, ListSortDirection.Ascending)
            ApplyAggregateSort(spec.Key, direction)
        End Sub

        ''' <summary>
        ''' Builds a new context menu on every call. Its items capture this column's spec, so each
        ''' one acts on the column whose header opened it. A header with no column, or a column with
        ''' no spec, gets no menu.
        ''' </summary>
        Private Sub OpenAggregateColumnMenu(header As DataGridColumnHeader)
            Dim column As DataGridColumn = header?.Column
            Dim spec As InventoryColumnSpec = Nothing
            If column IsNot Nothing Then
                _aggregateColumnSpecByColumn.TryGetValue(column, spec)
            End If

            If spec Is Nothing Then
                Return
            End If

            Dim headerMenu As New ContextMenu()
            ' Resource references rather than fixed brushes let the menu follow theme changes.
            headerMenu.SetResourceReference(Control.BackgroundProperty, "MenuBackgroundBrush")
            headerMenu.SetResourceReference(Control.ForegroundProperty, "MenuForegroundBrush")
            headerMenu.SetResourceReference(Control.BorderBrushProperty, "MenuBorderBrush")
            headerMenu.Items.Add(CreateMenuItem("Sort Ascending", Sub() ApplyAggregateSort(spec.Key, ListSortDirection.Ascending)))
            headerMenu.Items.Add(CreateMenuItem("Sort Descending", Sub() ApplyAggregateSort(spec.Key, ListSortDirection.Descending)))
            headerMenu.Items.Add(CreateMenuItem("Clear Sort", Sub() ApplyDefaultAggregateSort()))
            headerMenu.Items.Add(New Separator())
            headerMenu.Items.Add(CreateMenuItem("Filter...", Sub() OpenFilterDialog(spec)))
            headerMenu.Items.Add(CreateMenuItem("Clear Filter", Sub() ClearColumnFilter(spec.Key)))
            headerMenu.Items.Add(New Separator())

            Dim columnsMenu As New MenuItem With {.Header = "Columns"}
            For Each definition In _aggregateColumnSpecs
                ' Gives each click handler its own definition.
                Dim currentDefinition = definition
                Dim item As New MenuItem With {
                    .Header = currentDefinition.Header,
                    .IsCheckable = True,
                    .IsChecked = IsAggregateColumnVisible(currentDefinition),
                    .IsEnabled = Not currentDefinition.Required
                }
                AddHandler item.Click, Sub()
                                           ToggleColumnVisibility(currentDefinition, Not IsAggregateColumnVisible(currentDefinition))
                                       End Sub
                columnsMenu.Items.Add(item)
            Next

            headerMenu.Items.Add(columnsMenu)
            headerMenu.PlacementTarget = header
            headerMenu.Placement = PlacementMode.Bottom
            headerMenu.IsOpen = True
        End Sub

        ''' <summary>
        ''' Wraps an action in a menu item whose Click runs it and ignores the event arguments.
        ''' </summary>
        Private Shared Function CreateMenuItem(header As String, action As Action) As MenuItem
            Dim item As New MenuItem With {.Header = header}
            AddHandler item.Click, Sub() action()
            Return item
        End Function

        ''' <summary>
        ''' Seeds the dialog with the column's current filter for the active view, if any. A
        ''' cancelled dialog changes nothing. A confirmed dialog with no result filter clears the
        ''' column's filter; otherwise it stores the new filter under the column key. Both of those
        ''' paths rebuild the columns.
        ''' </summary>
        Private Sub OpenFilterDialog(spec As InventoryColumnSpec)
            Dim currentFilter As InventoryColumnFilter = Nothing
            GetFiltersForCurrentView().TryGetValue(spec.Key, currentFilter)
            Dim dialog As New InventoryColumnFilterDialog(spec.Header, spec.DataType, currentFilter) With {
                .Owner = Window.GetWindow(Me)
            }
            If dialog.ShowDialog() <> True Then
                Return
            End If

            If dialog.ResultFilter Is Nothing Then
                ClearColumnFilter(spec.Key)
                Return
            End If

            GetFiltersForCurrentView()(spec.Key) = dialog.ResultFilter
            RebuildAggregateColumns()
        End Sub

        ''' <summary>
        ''' Removing a key with no filter is harmless, but the columns are still rebuilt.
        ''' </summary>
        Private Sub ClearColumnFilter(columnKey As String)
            GetFiltersForCurrentView().Remove(columnKey)
            RebuildAggregateColumns()
        End Sub

        ''' <summary>
        ''' Records visibility as a set of hidden column keys for the current view; the grid only
        ''' reflects the change once RebuildAggregateColumns runs.
        ''' </summary>
        Private Sub ToggleColumnVisibility(spec As InventoryColumnSpec, isVisible As Boolean)
            If spec.Required Then
                Return
            End If

            Dim hiddenColumns = GetHiddenColumnsForCurrentView()
            If isVisible Then
                hiddenColumns.Remove(spec.Key)
            Else
                hiddenColumns.Add(spec.Key)
            End If

            RebuildAggregateColumns()
        End Sub

        ''' <summary>
        ''' A blank or whitespace-only search matches every row. Otherwise a row matches when any of
        ''' its five text fields contains the search as a case-insensitive substring, e.g. "7.2"
        ''' matches version "17.2.1".
        ''' </summary>
        Private Shared Function MatchesSoftwareDeviceSearch(item As InventorySoftwareDeviceItemDto, searchText As String) As Boolean
            If String.IsNullOrWhiteSpace(searchText) Then
                Return True
            End If

            Return ContainsText(item.Device, searchText) OrElse
                   ContainsText(item.Group, searchText) OrElse
                   ContainsText(item.Version, searchText) OrElse
                   ContainsText(item.InstallDate, searchText) OrElse
                   ContainsText(item.Status, searchText)
        End Function

        ''' <summary>
        ''' Same rule as the software search, over eight hardware fields, so "dell" matches
        ''' manufacturer "Dell Inc.".
        ''' </summary>
        Private Shared Function MatchesHardwareDeviceSearch(item As InventoryHardwareDeviceItemDto, searchText As String) As Boolean
            If String.IsNullOrWhiteSpace(searchText) Then
                Return True
            End If

            Return ContainsText(item.Device, searchText) OrElse
                   ContainsText(item.Group, searchText) OrElse
                   ContainsText(item.Manufacturer, searchText) OrElse
                   ContainsText(item.Model, searchText) OrElse
                   ContainsText(item.OperatingSystem, searchText) OrElse
                   ContainsText(item.Component, searchText) OrElse
                   ContainsText(item.Value1, searchText) OrElse
                   ContainsText(item.Value2, searchText)
        End Function

        ''' <summary>
        ''' A null field is treated as empty and so never matches a non-empty search. Callers return
        ''' early on a blank search before reaching this.
        ''' </summary>
        Private Shared Function ContainsText(value As String, searchText As String) As Boolean
            Return If(value, String.Empty).IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Sub DetailsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            UpdateOpenDeviceButton()
        End Sub

        Private Sub DetailsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            OpenSelectedDevice()
        End Sub

        ''' <summary>
        ''' Guid.Empty is the "nothing selected" marker, so the button is enabled only when
        ''' GetSelectedDeviceId finds a real device.
        ''' </summary>
        Private Sub UpdateOpenDeviceButton()
            _openDeviceButton.IsEnabled = GetSelectedDeviceId() <> Guid.Empty
        End Sub

        Private Sub OpenDeviceButton_Click(sender As Object, e As RoutedEventArgs)
            OpenSelectedDevice()
        End Sub

        ''' <summary>
        ''' Both the double-click and the button come here; with no selected device no event is
        ''' raised.
        ''' </summary>
        Private Sub OpenSelectedDevice()
            Dim deviceId = GetSelectedDeviceId()
            If deviceId = Guid.Empty Then
                Return
            End If

            RaiseEvent DeviceOpenRequested(Me, New SecurityPostureDeviceOpenRequestedEventArgs(deviceId, GetSelectedDeviceName()))
        End Sub

        ''' <summary>
        ''' In Changes and Exposure lookup, an aggregate row already names one device, so its
        ''' DeviceId is used directly. In Hardware and Software, the device comes from the row
        ''' selected in the drawer's details grid. A null or mistyped selection yields Guid.Empty.
        ''' </summary>
        Private Function GetSelectedDeviceId() As Guid
            If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
                Return If(_selectedChangeRow Is Nothing, Guid.Empty, _selectedChangeRow.DeviceId)
            End If

            If String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
                Return If(_selectedExposureRow Is Nothing, Guid.Empty, _selectedExposureRow.DeviceId)
            End If

            If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
                Dim item = TryCast(_detailsGrid.SelectedItem, InventoryHardwareDeviceItemDto)
                Return If(item Is Nothing, Guid.Empty, item.DeviceId)
            End If

            Dim softwareItem = TryCast(_detailsGrid.SelectedItem, InventorySoftwareDeviceItemDto)
            Return If(softwareItem Is Nothing, Guid.Empty, softwareItem.DeviceId)
        End Function

        ''' <summary>
        ''' Follows the same section rules as GetSelectedDeviceId, so the id and name raised
        ''' together always come from the same row; it returns an empty string when nothing is
        ''' selected.
        ''' </summary>
        Private Function GetSelectedDeviceName() As String
            If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
                Return If(_selectedChangeRow Is Nothing, String.Empty, _selectedChangeRow.Device)
            End If

            If String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
                Return If(_selectedExposureRow Is Nothing, String.Empty, _selectedExposureRow.Device)
            End If

            If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
                Dim item = TryCast(_detailsGrid.SelectedItem, InventoryHardwareDeviceItemDto)
                Return If(item Is Nothing, String.Empty, item.Device)
            End If

            Dim softwareItem = TryCast(_detailsGrid.SelectedItem, InventorySoftwareDeviceItemDto)
            Return If(softwareItem Is Nothing, String.Empty, softwareItem.Device)
        End Function

        Private Sub ExportSoftware_Click(sender As Object, e As RoutedEventArgs)
            ExportVisibleAggregateRows("inventory-software.csv")
        End Sub

        Private Sub ExportHardware_Click(sender As Object, e As RoutedEventArgs)
            ExportVisibleAggregateRows("inventory-hardware.csv")
        End Sub

        Private Sub ExportChanges_Click(sender As Object, e As RoutedEventArgs)
            ExportVisibleAggregateRows("inventory-changes.csv")
        End Sub

        Private Sub ExportExposure_Click(sender As Object, e As RoutedEventArgs)
            ExportVisibleAggregateRows("inventory-exposure-lookup.csv")
        End Sub

        ''' <summary>
        ''' Exports the columns currently in the aggregate grid, in display order, that have a spec,
        ''' together with the rows of the default view, so active filtering and sorting carry into
        ''' the file. With no such columns, no dialog is shown.
        ''' </summary>
        Private Sub ExportVisibleAggregateRows(defaultFileName As String)
            Dim exportColumns = _aggregateGrid.Columns.Cast(Of DataGridColumn)().Select(Function(column)
                                                                                          Dim spec As InventoryColumnSpec = Nothing
                                                                                          Return If(_aggregateColumnSpecByColumn.TryGetValue(column, spec), spec, Nothing)
                                                                                      End Function).Where(Function(spec) spec IsNot Nothing).ToList()
            If exportColumns.Count = 0 Then
                Return
            End If

            Dim view = CollectionViewSource.GetDefaultView(_aggregateGrid.ItemsSource)
            ' ToList takes a snapshot of the rows, so the count reported after saving matches what
            ' was written.
            Dim rows As IEnumerable(Of Object) = If(view Is Nothing, Enumerable.Empty(Of Object)(), view.Cast(Of Object)().ToList())
            Dim csvText = BuildCsvText(exportColumns.Select(Function(spec) spec.Header),
                                       rows.Select(Function(item) exportColumns.Select(Function(spec) FormatInventoryValue(spec.Value(item)))))
            Dim dialog As New SaveFileDialog With {
                .FileName = defaultFileName,
                .Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
            }

            ' ShowDialog returns a nullable Boolean; only an explicit True writes the file. A
            ' cancel leaves the status text unchanged.
            If dialog.ShowDialog() = True Then
                File.WriteAllText(dialog.FileName, csvText)
                _statusText.Text = $"Exported {rows.Count()} row(s)."
            End If
        End Sub

        ''' <summary>
        ''' The first line is the escaped headers, then one escaped, comma-joined line per row, with
        ''' Environment.NewLine between lines and no trailing newline.
        ''' </summary>
        Private Shared Function BuildCsvText(headers As IEnumerable(Of String), rows As IEnumerable(Of IEnumerable(Of String))) As String
            Dim lines As New List(Of String) From {
                String.Join(",", headers.Select(AddressOf EscapeCsv))
            }

            For Each row In rows
                lines.Add(String.Join(",", row.Select(AddressOf EscapeCsv)))
            Next

            Return String.Join(Environment.NewLine, lines)
        End Function

        ''' <summary>
        ''' A null becomes an empty field. Embedded quotes are doubled, and the value is quoted if
        ''' it holds a comma, quote, CR or LF. For example, He said "hi" becomes "He said ""hi""",
        ''' a,b becomes "a,b", and plain text is returned unchanged.
        ''' </summary>
        Private Shared Function EscapeCsv(value As String) As String
            Dim current = If(value, String.Empty)
            If current.Contains("""") Then
                current = current.Replace("""", """""")
            End If

            If current.Contains(",") OrElse current.Contains("""") OrElse current.Contains(vbCr) OrElse current.Contains(vbLf) Then
                Return """" & current & """"
            End If

            Return current
        End Function

        ''' <summary>
        ''' Puts the drawer back to its empty state for the active section. It clears the search and
        ''' all four device collections, so stale devices cannot be opened or shown; it then
        ''' recomputes the open button, which ends up disabled where the selection depends on the
        ''' details grid.
        ''' </summary>
        Private Sub ShowDetailsPlaceholder()
            If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
                _detailsPlaceholder.Text = "No change selected" & Environment.NewLine & "Select an inventory change to view details."
            ElseIf String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
                _detailsPlaceholder.Text = "No exposure selected" & Environment.NewLine & "Select a result to view details."
            Else
                _detailsPlaceholder.Text = "No item selected" & Environment.NewLine & "Select a software or hardware row to view affected devices."
            End If
            _detailsPlaceholder.Visibility = Visibility.Visible
            _detailsContent.Visibility = Visibility.Collapsed
            _drawerSearchBox.Text = String.Empty
            _drawerSearchBox.Visibility = Visibility.Visible
            _softwareAllDeviceRows.Clear()
            _hardwareAllDeviceRows.Clear()
            _softwareDeviceRows.Clear()
            _hardwareDeviceRows.Clear()
            _deviceStateText.Visibility = Visibility.Collapsed
            _detailsGrid.Visibility = Visibility.Visible
            _exportDevicesButton.Visibility = If(_canExport, Visibility.Visible, Visibility.Collapsed)
            UpdateOpenDeviceButton()
        End Sub

        ''' <summary>
        ''' Unlike the placeholder, this keeps the device collections, so rows loaded for the new
        ''' selection survive; only the search text and state message are reset.
        ''' </summary>
        Private Sub ShowDetailsContent()
            _detailsPlaceholder.Visibility = Visibility.Collapsed
            _detailsContent.Visibility = Visibility.Visible
            _drawerSearchBox.Text = String.Empty
            _drawerSearchBox.Visibility = Visibility.Visible
            _deviceStateText.Visibility = Visibility.Collapsed
            _detailsGrid.Visibility = Visibility.Visible
            _exportDevicesButton.Visibility = If(_canExport, Visibility.Visible, Visibility.Collapsed)
            UpdateOpenDeviceButton()
        End Sub

        ''' <summary>
        ''' An empty or whitespace message hides the state text, letting a caller show the grid
        ''' alone.
        ''' </summary>
        Private Sub ShowDeviceState(message As String, isGridVisible As Boolean)
            _deviceStateText.Text = message
            _deviceStateText.Visibility = If(String.IsNullOrWhiteSpace(message), Visibility.Collapsed, Visibility.Visible)
            _detailsGrid.Visibility = If(isGridVisible, Visibility.Visible, Visibility.Collapsed)
        End Sub

        ''' <summary>
        ''' Chooses between three drawer states from the active section's counts. Any visible rows
        ''' show the grid. Zero rows in total means the item has no devices. Otherwise the search
        ''' has hidden every row: with 5 devices and 0 visible, the search message is shown.
        ''' </summary>
        Private Sub UpdateDeviceEmptyState(searchText As String)
            Dim visibleCount As Integer
            Dim totalCount As Integer
            If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
                visibleCount = _hardwareDeviceRows.Count
                totalCount = _hardwareAllDeviceRows.Count
            Else
                visibleCount = _softwareDeviceRows.Count
                totalCount = _softwareAllDeviceRows.Count
            End If
            If visibleCount > 0 Then
                ShowDeviceState(String.Empty, True)
            ElseIf totalCount = 0 Then
                ShowDeviceState("No affected devices found for this item.", False)
            Else
                ShowDeviceState("No devices match the current search.", False)
            End If
        End Sub

        ''' <summary>
        ''' Matches on software name and publisher, ignoring case. In product-versions mode the
        ''' version must also match, so "App"/"Vendor" 1.0 and 2.0 are the same row in product mode
        ''' but different rows in versions mode. This is an instance method because it reads the
        ''' current mode.
        ''' </summary>
        Private Function SoftwareRowsMatch(left As InventorySoftwareAggregateItemDto, right As InventorySoftwareAggregateItemDto) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            If Not String.Equals(left.Software, right.Software, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(left.Publisher, right.Publisher, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            If IsSoftwareProductVersionsMode() Then
                Return String.Equals(left.Version, right.Version, StringComparison.OrdinalIgnoreCase)
            End If

            Return True
        End Function

        ''' <summary>
        ''' All six identifying fields must match, ignoring case; two null values count as equal for
        ''' String.Equals.
        ''' </summary>
        Private Shared Function HardwareRowsMatch(left As InventoryHardwareAggregateItemDto, right As InventoryHardwareAggregateItemDto) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return String.Equals(left.ComponentType, right.ComponentType, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Component, right.Component, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Manufacturer, right.Manufacturer, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Model, right.Model, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Value1, right.Value1, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Value2, right.Value2, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Change rows are identified by EventId alone.
        ''' </summary>
        Private Shared Function ChangeRowsMatch(left As InventoryChangeItemDto, right As InventoryChangeItemDto) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return left.EventId = right.EventId
        End Function

        ''' <summary>
        ''' An exposure row is identified by its device, software, publisher and version together
        ''' with its first-seen and removed times, so the same software seen again on the same
        ''' device is a different row.
        ''' </summary>
        Private Shared Function ExposureRowsMatch(left As InventoryExposureLookupItemDto, right As InventoryExposureLookupItemDto) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return left.DeviceId = right.DeviceId AndAlso
                   String.Equals(left.Software, right.Software, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Publisher, right.Publisher, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(left.Version, right.Version, StringComparison.OrdinalIgnoreCase) AndAlso
                   NullableDateEquals(left.FirstSeenUtc, right.FirstSeenUtc) AndAlso
                   NullableDateEquals(left.RemovedUtc, right.RemovedUtc)
        End Function

        ''' <summary>
        ''' Two empty values are equal and one empty value is not. Two values compare as instants
        ''' through DateTimeOffset.Equals, so 10:00 +00:00 equals 12:00 +02:00.
        ''' </summary>
        Private Shared Function NullableDateEquals(left As DateTimeOffset?, right As DateTimeOffset?) As Boolean
            If left.HasValue <> right.HasValue Then
                Return False
            End If

            Return Not left.HasValue OrElse left.Value.Equals(right.Value)
        End Function

        ''' <summary>
        ''' Rebuilds the field list from scratch and skips fields whose value is blank, so absent
        ''' data leaves no empty labels.
        ''' </summary>
        Private Sub SetDetailsFields(fields As IEnumerable(Of DetailFieldItem))
            _detailsFieldsPanel.Children.Clear()
            For Each field In fields
                If Not String.IsNullOrWhiteSpace(field.Value) Then
                    _detailsFieldsPanel.Children.Add(CreateDetailFieldRow(field.Label, field.Value))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Each row is a two-column grid: a fixed 104-unit label column and a wrapping value column
        ''' that takes the rest of the width. Theme brushes are bound by resource reference.
        ''' </summary>
        Private Shared Function CreateDetailFieldRow(label As String, value As String) As UIElement
            Dim rowGrid As New Grid With {.Margin = New Thickness(0, 0, 0, 6)}
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(104)})
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

            Dim labelText As New TextBlock With {.Text = label, .VerticalAlignment = VerticalAlignment.Top}
            labelText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            Grid.SetColumn(labelText, 0)
            rowGrid.Children.Add(labelText)

            Dim valueText As New TextBlock With {
                .Text = value,
                .TextWrapping = TextWrapping.Wrap,
                .VerticalAlignment = VerticalAlignment.Top
            }
            valueText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            Grid.SetColumn(valueText, 1)
            rowGrid.Children.Add(valueText)
            Return rowGrid
        End Function

        ''' <summary>
        ''' Passes the raw value through DisplayValue before it reaches SetDetailsFields, which then
        ''' decides from the result whether the row is shown.
        ''' </summary>
        Private Shared Function DetailField(label As String, value As String) As DetailFieldItem
            Return New DetailFieldItem(label, DisplayValue(value))
        End Function

End Class
End Namespace
