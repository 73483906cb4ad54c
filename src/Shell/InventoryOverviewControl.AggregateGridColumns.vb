' Builds the column layout of the aggregate inventory grid and the small themed controls placed
' around it, and keeps hidden-column and column-filter state separately for each grid view. A view
' key comes from the active section and, for hardware, from the selected component type. Hidden
' sets and filter dictionaries are created lazily under that key. RebuildAggregateColumns prunes
' filters whose column no longer exists, clears the grid, and recreates one text column for each
' visible spec in _aggregateColumnSpecs, then calls ApplyAggregateFilter. Helper methods handle
' shift-wheel horizontal scrolling, right-clicks on aggregate headers, visual-tree searches, and
' splitting a packed pointer value into signed 16-bit coordinates.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading

Namespace Shell
Partial Friend Class InventoryOverviewControl
    Inherits UserControl

    ''' <summary>
    ''' These section names are compared case-insensitively in CurrentGridViewKey. Any other section
    ''' value falls through to the hardware view keys.
    ''' </summary>
    Private Const SectionSoftware As String = "Software"
    Private Const SectionChanges As String = "Changes"
    Private Const SectionExposureLookup As String = "Exposure Lookup"

    Private ReadOnly _aggregateGrid As DataGrid
    Private ReadOnly _hardwareComponentBox As ComboBox
    Private ReadOnly _aggregateColumnSpecs As List(Of InventoryColumnSpec)
    ''' <summary>
    ''' Maps each column currently in the grid back to its spec. RebuildAggregateColumns clears and
    ''' refills it together with the grid's Columns, so it never holds columns that were removed.
    ''' </summary>
    Private ReadOnly _aggregateColumnSpecByColumn As Dictionary(Of DataGridColumn, InventoryColumnSpec)
    ''' <summary>
    ''' Keyed by the string from CurrentGridViewKey. Each set holds spec keys and compares them
    ''' case-insensitively.
    ''' </summary>
    Private ReadOnly _hiddenColumnsByView As Dictionary(Of String, HashSet(Of String))
    ''' <summary>
    ''' Keyed by view key, then by spec key. The presence of an entry alone makes
    ''' GetColumnHeaderText append " *" to that column's header.
    ''' </summary>
    Private ReadOnly _columnFiltersByView As Dictionary(Of String, Dictionary(Of String, InventoryColumnFilter))
    ''' <summary>
    ''' Records view keys whose default hidden columns have already been added. A repeated
    ''' EnsureDefaultHiddenColumns call for the same view therefore does not re-add keys that were
    ''' later removed from that view's set.
    ''' </summary>
    Private ReadOnly _defaultHiddenColumnsInitialized As HashSet(Of String)
    Private _activeSection As String

    ''' <summary>
    ''' The brushes are set as resource references rather than fixed values, so they follow changes
    ''' to those theme resources at runtime.
    ''' </summary>
    Private Shared Function CreateFilterTextBox(toolTipText As String) As TextBox
        Dim textBox As New TextBox() With {
            .MinWidth = 210,
            .Height = 30,
            .Padding = New Thickness(8, 2, 8, 2),
            .VerticalContentAlignment = VerticalAlignment.Center,
            .ToolTip = toolTipText
        }
        textBox.SetResourceReference(TextBox.BackgroundProperty, "InputBackgroundBrush")
        textBox.SetResourceReference(TextBox.ForegroundProperty, "PrimaryTextBrush")
        textBox.SetResourceReference(TextBox.BorderBrushProperty, "BorderBrush")

        Return textBox
    End Function

    ''' <summary>
    ''' Items are added before SelectedIndex is set, so the index refers to the filled list, and -1
    ''' leaves nothing selected. Unlike the other factories, this one sets no theme brushes.
    ''' </summary>
    Private Shared Function CreateFilterCombo(items As IEnumerable(Of String), selectedIndex As Integer) As ComboBox
        Dim contentCombo As New ComboBox() With {.MinWidth = 150, .Height = 30, .VerticalContentAlignment = VerticalAlignment.Center}
        For Each item In items
            contentCombo.Items.Add(item)
        Next
        contentCombo.SelectedIndex = selectedIndex

        Return contentCombo
    End Function

    ''' <summary>
    ''' The combo is editable with text search, so typed text can match an existing item or stand as
    ''' free text.
    ''' </summary>
    Private Shared Function CreateEditableCombo(toolTipText As String) As ComboBox
        Dim combo As New ComboBox With {
            .MinWidth = 210,
            .Height = 30,
            .IsEditable = True,
            .IsTextSearchEnabled = True,
            .VerticalContentAlignment = VerticalAlignment.Center,
            .ToolTip = toolTipText
        }
        combo.SetResourceReference(ComboBox.BackgroundProperty, "InputBackgroundBrush")
        combo.SetResourceReference(TextBox.ForegroundProperty, "PrimaryTextBrush")
        combo.SetResourceReference(ComboBox.BorderBrushProperty, "BorderBrush")

        Return combo
    End Function

    Private Shared Function CreateGrid(items As IEnumerable) As DataGrid
        Dim _grid As New DataGrid() With {
            .AutoGenerateColumns = False,
            .CanUserSortColumns = True,
            .BorderThickness = New Thickness(0),
            .HeadersVisibility = DataGridHeadersVisibility.Column,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
            .IsReadOnly = True,
            .ItemsSource = items,
            .SelectionMode = DataGridSelectionMode.Single,
            .SelectionUnit = DataGridSelectionUnit.FullRow,
            .Margin = New Thickness(0),
            .GridLinesVisibility = DataGridGridLinesVisibility.None,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }
        _grid.SetResourceReference(DataGrid.BackgroundProperty, "PanelBackgroundBrush")
        _grid.SetResourceReference(DataGrid.ForegroundProperty, "PrimaryTextBrush")
        _grid.SetResourceReference(DataGrid.BorderBrushProperty, "BorderBrush")
        AddHandler _grid.PreviewMouseWheel, AddressOf Grid_PreviewMouseWheel
        Return _grid
    End Function

    ''' <summary>
    ''' Wraps the grid in a 1-pixel themed border with rounded corners that clips its content.
    ''' </summary>
    Private Shared Function CreateGridFrame(grid As DataGrid) As Border
        Dim gridFrame As New Border() With {
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .ClipToBounds = True,
            .SnapsToDevicePixels = True,
            .Child = grid
        }

        gridFrame.SetResourceReference(Border.BackgroundProperty, "GridBackgroundBrush")
        gridFrame.SetResourceReference(Border.BorderBrushProperty, "ComboBoxBorderBrush")

        Return gridFrame
    End Function

    ''' <summary>
    ''' BasedOn uses the header style found in resources, so the themed look is kept. If no such
    ''' Style is found, TryCast yields Nothing and the default header look is used. The EventSetter
    ''' makes a right-click release on any header using this style reach the handler below.
    ''' </summary>
    Private Function CreateAggregateColumnHeaderStyle() As Style
        Dim style As New Style(GetType(DataGridColumnHeader)) With {
            .BasedOn = TryCast(TryFindResource(GetType(DataGridColumnHeader)), Style)
        }
        style.Setters.Add(New EventSetter(DataGridColumnHeader.PreviewMouseRightButtonUpEvent, New MouseButtonEventHandler(AddressOf AggregateColumnHeader_PreviewMouseRightButtonUp)))
        Return style
    End Function

    Private Sub AggregateColumnHeader_PreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim header As DataGridColumnHeader = TryCast(sender, DataGridColumnHeader)
        ' The ancestor check limits the menu to headers inside _aggregateGrid, in case the style
        ' ends up on another grid's headers. Setting Handled stops further processing of the same
        ' right-click.
        If header Is Nothing OrElse Not Object.ReferenceEquals(FindAncestor(Of DataGrid)(header), _aggregateGrid) Then Return
        OpenAggregateColumnMenu(header)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A binding path of "." binds the row item itself. There is no property to sort by in that
    ''' case, so SortMemberPath is left empty. For example, TextColumn("Name", ".", 200) binds the
    ''' item and gets no sort path. Cell padding is leftPadding on the left and always 6 on the
    ''' right.
    ''' </summary>
    Private Shared Function TextColumn(header As String, bindingPath As String, width As Double, Optional leftPadding As Double = 6.0, Optional converter As IValueConverter = Nothing) As DataGridTextColumn
        Dim binding As New Binding(bindingPath)
        If converter IsNot Nothing Then binding.Converter = converter
        Dim column As New DataGridTextColumn() With {
            .Header = header,
            .Binding = binding,
            .SortMemberPath = If(String.Equals(bindingPath, ".", StringComparison.Ordinal), String.Empty, bindingPath),
            .Width = width,
            .ElementStyle = CreateTextCellStyle(leftPadding)
        }

        Return column
    End Function

    ''' <summary>
    ''' The converter changes only the displayed text. SortMemberPath stays on the raw bindingPath,
    ''' so sorting uses the underlying value rather than the formatted string.
    ''' </summary>
    Private Shared Function DateTimeColumn(header As String, bindingPath As String, width As Double, Optional leftPadding As Double = 6.0) As DataGridTextColumn
        Dim column As New DataGridTextColumn() With {
            .Header = header,
            .Binding = New Binding(bindingPath) With {.Converter = InventoryDateTimeDisplayConverter.Instance},
            .SortMemberPath = bindingPath,
            .Width = width,
            .ElementStyle = CreateTextCellStyle(leftPadding)
        }

        Return column
    End Function

    ''' <summary>
    ''' Same shape as DateTimeColumn, but formats through the install-date converter while still
    ''' sorting on the raw value.
    ''' </summary>
    Private Shared Function InstallDateColumn(header As String, bindingPath As String, width As Double, Optional leftPadding As Double = 6.0) As DataGridTextColumn
        Dim column As New DataGridTextColumn() With {
            .Header = header,
            .Binding = New Binding(bindingPath) With {.Converter = InventoryInstallDateDisplayConverter.Instance},
            .SortMemberPath = bindingPath,
            .Width = width,
            .ElementStyle = CreateTextCellStyle(leftPadding)
        }

        Return column
    End Function

    ''' <summary>
    ''' Pruning runs first, so the header asterisks computed inside the loop reflect only filters
    ''' that still have a spec. Clearing the column-to-spec map alongside Columns keeps the map
    ''' limited to columns that are actually shown.
    ''' </summary>
    Private Sub RebuildAggregateColumns()
        PruneFiltersForCurrentColumns()
        _aggregateGrid.Columns.Clear()
        _aggregateColumnSpecByColumn.Clear()
        For Each spec In _aggregateColumnSpecs
            ' Specs are added in list order, so the order of _aggregateColumnSpecs fixes the
            ' left-to-right column order.
            If Not IsAggregateColumnVisible(spec) Then Continue For
            Dim column As DataGridTextColumn = TextColumn(GetColumnHeaderText(spec), spec.BindingPath, spec.Width, spec.LeftPadding, spec.Converter)
            _aggregateColumnSpecByColumn(column) = spec
            _aggregateGrid.Columns.Add(column)
        Next

        ApplyAggregateFilter()
    End Sub

    Private Function IsAggregateColumnVisible(spec As InventoryColumnSpec) As Boolean
        ' Required specs are shown even when their key is in the hidden set, so they cannot be
        ' hidden.
        If spec.Required Then Return True
        Dim hiddenColumns As HashSet(Of String) = GetHiddenColumnsForCurrentView()
        Return Not hiddenColumns.Contains(spec.Key)
    End Function

    Private Function GetColumnHeaderText(spec As InventoryColumnSpec) As String
        Dim columnFilters As Dictionary(Of String, InventoryColumnFilter) = GetFiltersForCurrentView()
        If columnFilters.ContainsKey(spec.Key) Then Return spec.Header & " *"
        Return spec.Header
    End Function

    ''' <summary>
    ''' Software has two keys depending on product-versions mode, so each mode keeps its own hidden
    ''' columns and filters. Hardware types not named below go through Case Else. For example,
    ''' Memory becomes "Inventory.Hardware.Memory" and TPM becomes "Inventory.Hardware.TPM".
    ''' Unrecognised text normalises to Processor and so becomes "Inventory.Hardware.Processor".
    ''' </summary>
    Private Function CurrentGridViewKey() As String
        If String.Equals(_activeSection, SectionSoftware, StringComparison.OrdinalIgnoreCase) Then
            Return If(IsSoftwareProductVersionsMode(), "Inventory.Software.ProductVersions", "Inventory.Software.Products")
        End If

        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            Return "Inventory.Changes"
        End If

        If String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
            Return "Inventory.ExposureLookup"
        End If

        Select Case NormalizeComponentType(SelectedComboText(_hardwareComponentBox))
            Case "BIOS/Firmware" : Return "Inventory.Hardware.BiosFirmware"
            Case "Manufacturer/Model" : Return "Inventory.Hardware.ManufacturerModel"
            Case "Network Adapter" : Return "Inventory.Hardware.NetworkAdapter"
            Case "Graphics Adapter" : Return "Inventory.Hardware.GraphicsAdapter"
            Case "OS" : Return "Inventory.Hardware.OperatingSystem"
            Case Else
                Return "Inventory.Hardware." & NormalizeComponentType(SelectedComboText(_hardwareComponentBox)).Replace("/", String.Empty).Replace(" ", String.Empty)
        End Select
    End Function

    ''' <summary>
    ''' When the set is missing, an empty one is created and stored before it is returned. Callers
    ''' can therefore add or remove keys on the result, and the change persists for that view.
    ''' </summary>
    Private Function GetHiddenColumnsForCurrentView() As HashSet(Of String)
        Dim viewKey As String = CurrentGridViewKey()
        Dim hiddenColumns As HashSet(Of String) = Nothing
        If Not _hiddenColumnsByView.TryGetValue(viewKey, hiddenColumns) Then
            hiddenColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            _hiddenColumnsByView(viewKey) = hiddenColumns
        End If
        Return hiddenColumns
    End Function

    ''' <summary>
    ''' Runs at most once per viewKey. Keys are merged into any set that already exists, so hidden
    ''' entries already present stay hidden.
    ''' </summary>
    Private Sub EnsureDefaultHiddenColumns(viewKey As String, columnKeys As IEnumerable(Of String))
        If _defaultHiddenColumnsInitialized.Contains(viewKey) Then Return
        Dim hiddenColumns As HashSet(Of String) = Nothing
        If Not _hiddenColumnsByView.TryGetValue(viewKey, hiddenColumns) Then
            hiddenColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            _hiddenColumnsByView(viewKey) = hiddenColumns
        End If
        For Each key In columnKeys : hiddenColumns.Add(key) : Next
        _defaultHiddenColumnsInitialized.Add(viewKey)
    End Sub

    Private Function GetFiltersForCurrentView() As Dictionary(Of String, InventoryColumnFilter)
        Dim viewKey As String = CurrentGridViewKey()
        Dim columnFilters As Dictionary(Of String, InventoryColumnFilter) = Nothing
        If Not _columnFiltersByView.TryGetValue(viewKey, columnFilters) Then
            columnFilters = New Dictionary(Of String, InventoryColumnFilter)(StringComparer.OrdinalIgnoreCase)
            _columnFiltersByView(viewKey) = columnFilters
        End If
        Return columnFilters
    End Function

    Private Sub PruneFiltersForCurrentColumns()
        ' Valid keys come from every spec, not only the visible ones, so a filter on a hidden
        ' column survives a rebuild.
        Dim validKeys As New HashSet(Of String)(_aggregateColumnSpecs.Select(Function(spec) spec.Key), StringComparer.OrdinalIgnoreCase)
        Dim columnFilters As Dictionary(Of String, InventoryColumnFilter) = GetFiltersForCurrentView()
        ' Keys are copied with ToList because removing entries while enumerating the dictionary's
        ' live Keys collection would throw.
        For Each key In columnFilters.Keys.ToList()
            If Not validKeys.Contains(key) Then columnFilters.Remove(key)
        Next
    End Sub

    ''' <summary>
    ''' Each cell TextBlock gets a variable left padding, a fixed right padding of 6, and vertical
    ''' centring within the row.
    ''' </summary>
    Private Shared Function CreateTextCellStyle(leftPadding As Double) As Style
        Dim style As New Style(GetType(TextBlock))
        style.Setters.Add(New Setter(TextBlock.PaddingProperty, New Thickness(leftPadding, 0, 6, 0)))
        style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        Return style
    End Function

    Private Shared Sub Grid_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Only Shift plus wheel is redirected; a plain wheel keeps the grid's normal vertical
        ' scrolling. A wheel-up Delta of 120 lowers the horizontal offset by 120, which moves the
        ' view left.
        If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then
            Dim scrollViewer As ScrollViewer = FindVisualChild(Of ScrollViewer)(TryCast(sender, DependencyObject))
            If scrollViewer IsNot Nothing Then
                scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset - e.Delta)
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The low word is taken as x and the high word as y, each read as a signed 16-bit value, so
    ''' coordinates below zero come back negative.
    ''' </summary>
    Private Shared Function GetScreenPoint(lParam As IntPtr) As Point
        Dim value As Long = lParam.ToInt64()
        Return New Point(GetSignedLowWord(value), GetSignedHighWord(value))
    End Function

    ''' <summary>
    ''' For example, a low word of &amp;HFFFE (65534) is at least &amp;H8000, so 65536 is subtracted
    ''' and the result is -2. A word of &amp;H0050 stays 80.
    ''' </summary>
    Private Shared Function GetSignedLowWord(value As Long) As Integer
        Dim word As Integer = CInt(value And &HFFFF)
        If word >= &H8000 Then word -= &H10000
        Return word
    End Function

    Private Shared Function GetSignedHighWord(value As Long) As Integer
        ' The value is shifted right by 16 before masking, so bits 16–31 become the word. It is
        ' then sign-adjusted the same way as the low word.
        Dim word As Integer = CInt((value >> 16) And &HFFFF)
        If word >= &H8000 Then word -= &H10000
        Return word
    End Function

    ''' <summary>
    ''' Overload that widens an IntPtr to Long first, so 32- and 64-bit pointers are handled the
    ''' same way.
    ''' </summary>
    Private Shared Function GetSignedHighWord(value As IntPtr) As Integer
        Return GetSignedHighWord(value.ToInt64())
    End Function

    ''' <summary>
    ''' The target is clamped to the range 0 to ScrollableWidth. For example, with a ScrollableWidth
    ''' of 500, an offset of 480 and a delta of 50, the target is 500, not 530.
    ''' </summary>
    Private Shared Sub ScrollHorizontally(scrollViewer As ScrollViewer, delta As Double)
        Dim target As Double = Math.Max(0, Math.Min(scrollViewer.ScrollableWidth, scrollViewer.HorizontalOffset + delta))
        scrollViewer.ScrollToHorizontalOffset(target)
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first match in pre-order: each child is tested before
    ''' its descendants. Returns Nothing for a Nothing parent or when no match exists.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing

        For index As Integer = 0 To Media.VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = Media.VisualTreeHelper.GetChild(parent, index)
            Dim typedChild As T = TryCast(child, T)
            If typedChild IsNot Nothing Then Return typedChild

            Dim nestedChild As T = FindVisualChild(Of T)(child)
            If nestedChild IsNot Nothing Then Return nestedChild
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The start element itself is tested first, then each visual parent up to the root. Returns
    ''' Nothing if no ancestor of type T exists.
    ''' </summary>
    Private Shared Function FindAncestor(Of T As DependencyObject)(start As DependencyObject) As T
        Dim current As DependencyObject = start

        While current IsNot Nothing
            Dim typed As T = TryCast(current, T)
            If typed IsNot Nothing Then Return typed
            current = Media.VisualTreeHelper.GetParent(current)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Appends to _aggregateColumnSpecs without clearing it. The first spec for each type is wider
    ''' and padded 12 on the left; later ones are padded 6. For BIOS/Firmware, Version rather than
    ''' Manufacturer is the required column.
    ''' </summary>
    Private Sub AddHardwareAggregateColumns(componentType As String)
        Select Case NormalizeComponentType(componentType)
            Case "Processor"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Processor", "Component", 260, InventoryColumnDataType.Text, True, 12, Nothing))
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Manufacturer", "Manufacturer", "Manufacturer", 160, InventoryColumnDataType.Text, False, 6, Nothing))
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Architecture", "Architecture", "Value1", 120, InventoryColumnDataType.Text, False, 6, Nothing))
            Case "Memory"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Total Memory", "Component", 220, InventoryColumnDataType.Text, True, 12, Nothing))
            Case "Storage"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Storage", "Component", 220, InventoryColumnDataType.Text, True, 12, Nothing))
            Case "OS"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Operating System", "Component", 260, InventoryColumnDataType.Text, True, 12, Nothing))
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Version", "Version", "Value1", 130, InventoryColumnDataType.Text, False, 6, Nothing))
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Build", "Build", "Value2", 120, InventoryColumnDataType.Text, False, 6, Nothing))
            Case "BIOS/Firmware"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Manufacturer", "Manufacturer", "Manufacturer", 160, InventoryColumnDataType.Text, False, 12, Nothing))
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Version", "Version", "Component", 220, InventoryColumnDataType.Text, True, 6, Nothing))
            Case "TPM"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "TPM Status", "Component", 220, InventoryColumnDataType.Text, True, 12, Nothing))
            Case "Manufacturer/Model"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Manufacturer", "Manufacturer", "Component", 180, InventoryColumnDataType.Text, True, 12, Nothing))
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Model", "Model", "Value1", 180, InventoryColumnDataType.Text, False, 6, Nothing))
            Case "Network Adapter"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Adapter", "Component", 240, InventoryColumnDataType.Text, True, 12, Nothing))
            Case "Graphics Adapter"
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Adapter", "Component", 240, InventoryColumnDataType.Text, True, 12, Nothing))
            Case Else
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Component", "Details", "Component", 260, InventoryColumnDataType.Text, True, 12, Nothing))
        End Select

        ' Every hardware type ends with a required Devices count and an optional Last Seen column
        ' that uses the date-time display converter.
        _aggregateColumnSpecs.Add(New InventoryColumnSpec("Devices", "Devices", "Devices", 80, InventoryColumnDataType.Number, True, 6, Nothing))
        _aggregateColumnSpecs.Add(New InventoryColumnSpec("LastSeen", "Last Seen", "LastSeenUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))
    End Sub

    ''' <summary>
    ''' Matching trims and lower-cases the input, and accepts aliases such as "bios" or "operating
    ''' system". Nothing, empty or unrecognised text all map to "Processor", which acts as the
    ''' default component type.
    ''' </summary>
    Private Shared Function NormalizeComponentType(value As String) As String
        Select Case If(value, String.Empty).Trim().ToLowerInvariant()
            Case "memory" : Return "Memory"
            Case "storage" : Return "Storage"
            Case "os", "operating system" : Return "OS"
            Case "bios/firmware", "bios", "firmware" : Return "BIOS/Firmware"
            Case "tpm" : Return "TPM"
            Case "manufacturer/model" : Return "Manufacturer/Model"
            Case "network adapter" : Return "Network Adapter"
            Case "graphics adapter" : Return "Graphics Adapter"
            Case Else : Return "Processor"
        End Select
    End Function

End Class
End Namespace
