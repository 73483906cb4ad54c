Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell

Partial Friend Class InventoryOverviewControl
    Inherits UserControl

    ''' <summary>
    ''' WM_MOUSEHWHEEL, the horizontal tilt-wheel message, read through the window hook added on
    ''' Loaded.
    ''' </summary>
    Private Const WmMouseHWheel As Integer = &H20E

    Private ReadOnly _connection As StudioAdminConnection
    Private ReadOnly _sectionList As ListBox
    Private ReadOnly _toolbarHost As ContentControl
    Private ReadOnly _softwareRows As New ObservableCollection(Of InventorySoftwareAggregateItemDto)()
    Private ReadOnly _hardwareRows As New ObservableCollection(Of InventoryHardwareAggregateItemDto)()
    Private ReadOnly _changeRows As New ObservableCollection(Of InventoryChangeItemDto)()
    Private ReadOnly _exposureRows As New ObservableCollection(Of InventoryExposureLookupItemDto)()
    Private ReadOnly _softwareSearchBox As TextBox
    Private ReadOnly _softwareStatusBox As ComboBox
    Private ReadOnly _hardwareSearchBox As TextBox
    Private ReadOnly _changesSearchBox As TextBox
    Private ReadOnly _changesAreaBox As ComboBox
    Private ReadOnly _changesTypeBox As ComboBox
    Private ReadOnly _changesDateRangeBox As ComboBox
    Private ReadOnly _softwareSearchDebounceTimer As DispatcherTimer
    Private ReadOnly _hardwareSearchDebounceTimer As DispatcherTimer
    Private ReadOnly _changesSearchDebounceTimer As DispatcherTimer
    Private ReadOnly _exposureSoftwareBox As TextBox
    Private ReadOnly _exposurePublisherBox As TextBox
    Private ReadOnly _exposureVersionBox As TextBox
    Private ReadOnly _exposureVersionModeBox As ComboBox
    Private ReadOnly _exposureGroupBox As ComboBox
    Private ReadOnly _exposureRangeBox As ComboBox
    Private ReadOnly _exposureFromInput As InventoryDateTimeInput
    Private ReadOnly _exposureToInput As InventoryDateTimeInput
    Private ReadOnly _exposureIncludeCurrentBox As CheckBox
    Private ReadOnly _exposureIncludeRemovedBox As CheckBox
    Private ReadOnly _detailsTitleText As TextBlock
    Private _isExposureCriteriaExpanded As Boolean = True
    Private _exposureGroupsLoaded As Boolean
    Private _suppressExposureRangeChange As Boolean
    Private _softwareRefreshGeneration As Integer
    Private _hardwareRefreshGeneration As Integer
    Private _changesRefreshGeneration As Integer
    Private _currentSortColumnKey As String = String.Empty
    Private _currentSortDirection As ListSortDirection
    Private _hwndSource As HwndSource

    ''' <summary>
    ''' Builds the whole panel in code. Nothing is fetched here: the host calls LoadAsync once the
    ''' panel is shown and a connection is signed in.
    ''' </summary>
    Public Sub New(connection As StudioAdminConnection, canExport As Boolean)
        _connection = connection
        _canExport = canExport
        _aggregateColumnSpecs = New List(Of InventoryColumnSpec)()
        _aggregateColumnSpecByColumn = New Dictionary(Of DataGridColumn, InventoryColumnSpec)()
        _hiddenColumnsByView = New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        _columnFiltersByView = New Dictionary(Of String, Dictionary(Of String, InventoryColumnFilter))(StringComparer.OrdinalIgnoreCase)
        _defaultHiddenColumnsInitialized = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        _softwareDeviceRows = New ObservableCollection(Of InventorySoftwareDeviceItemDto)()
        _hardwareDeviceRows = New ObservableCollection(Of InventoryHardwareDeviceItemDto)()
        _softwareAllDeviceRows = New List(Of InventorySoftwareDeviceItemDto)()
        _hardwareAllDeviceRows = New List(Of InventoryHardwareDeviceItemDto)()

        _sectionList = New ListBox With {
            .BorderThickness = New Thickness(0),
            .Background = Media.Brushes.Transparent,
            .Margin = New Thickness(0, 8, 0, 8),
            .ItemContainerStyle = CreateSectionItemStyle()
        }
        For Each section In {SectionSoftware, SectionHardware, SectionChanges, SectionExposureLookup}
            _sectionList.Items.Add(section)
        Next
        _toolbarHost = New ContentControl With {.Margin = New Thickness(0, 0, 0, 8)}
        _statusText = New TextBlock With {.Margin = New Thickness(2, 0, 0, 8)}
        _statusText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")

        _softwareViewModeBox = CreateFilterCombo({"Products", "Product versions"}, 0)
        _softwareSearchBox = CreateFilterTextBox("Search software or publisher")
        _softwareStatusBox = CreateFilterCombo({"Current", "Removed", "All"}, 0)
        _hardwareComponentBox = CreateFilterCombo({"Processor", "Memory", "Storage", "OS", "BIOS/Firmware", "TPM", "Manufacturer/Model", "Network Adapter", "Graphics Adapter"}, 0)
        _hardwareSearchBox = CreateFilterTextBox("Search components")
        _changesDateRangeBox = CreateFilterCombo({"Today", "Last 24 hours", "Last 7 days", "Last 30 days"}, 2)
        _changesAreaBox = CreateFilterCombo({"All", "Software", "Hardware"}, 0)
        _changesTypeBox = CreateFilterCombo({"All", "Added", "Removed", "Changed"}, 0)
        _changesSearchBox = CreateFilterTextBox("Search device or item")
        _softwareSearchDebounceTimer = CreateSearchDebounceTimer(AddressOf SoftwareSearchDebounceTimer_Tick)
        _hardwareSearchDebounceTimer = CreateSearchDebounceTimer(AddressOf HardwareSearchDebounceTimer_Tick)
        _changesSearchDebounceTimer = CreateSearchDebounceTimer(AddressOf ChangesSearchDebounceTimer_Tick)

        _exposureSoftwareBox = CreateFilterTextBox("Software name contains")
        _exposurePublisherBox = CreateFilterTextBox("Publisher contains")
        _exposureVersionBox = CreateFilterTextBox("Version to match")
        _exposureVersionModeBox = CreateFilterCombo({"Exact", "Contains", "Starts with"}, 0)
        _exposureGroupBox = CreateEditableCombo("Group name or path contains")
        _exposureRangeBox = CreateFilterCombo({"Last 24 hours", "Last 7 days", "Last 30 days", "Custom"}, 1)
        _exposureFromInput = New InventoryDateTimeInput()
        _exposureToInput = New InventoryDateTimeInput()
        _exposureIncludeCurrentBox = New CheckBox With {.Content = "Include installed", .IsChecked = True, .Margin = New Thickness(0, 0, 18, 0)}
        _exposureIncludeRemovedBox = New CheckBox With {.Content = "Include removed", .IsChecked = True}
        _exposureIncludeCurrentBox.SetResourceReference(CheckBox.ForegroundProperty, "PrimaryTextBrush")
        _exposureIncludeRemovedBox.SetResourceReference(CheckBox.ForegroundProperty, "PrimaryTextBrush")
        ApplyExposurePresetRange()

        _aggregateGrid = CreateGrid(Nothing)
        _aggregateGrid.ColumnHeaderStyle = CreateAggregateColumnHeaderStyle()
        _detailsGrid = CreateGrid(Nothing)
        _drawerSearchBox = CreateFilterTextBox("Search affected devices")
        _drawerSearchBox.Margin = New Thickness(0, 8, 0, 8)
        _detailsTitleText = New TextBlock With {.FontSize = 15, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 10)}
        _detailsTitleText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        _detailsFieldsPanel = New StackPanel()
        _deviceStateText = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 4), .Visibility = Visibility.Collapsed}
        _deviceStateText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        _openDeviceButton = New Button With {.Content = "Open Device", .MinWidth = 96, .Margin = New Thickness(0, 0, 8, 0), .IsEnabled = False}
        _exportDevicesButton = New Button With {.Content = "Export Devices", .MinWidth = 96}
        _detailsPlaceholder = New TextBlock With {
            .TextAlignment = TextAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(18)
        }
        _detailsPlaceholder.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        _detailsContent = BuildDetailsContent()

        AddHandler _softwareSearchBox.TextChanged, AddressOf SoftwareSearchBox_TextChanged
        AddHandler _hardwareSearchBox.TextChanged, AddressOf HardwareSearchBox_TextChanged
        AddHandler _changesSearchBox.TextChanged, AddressOf ChangesSearchBox_TextChanged
        AddHandler _drawerSearchBox.TextChanged, AddressOf DrawerSearchBox_TextChanged
        AddHandler _softwareViewModeBox.SelectionChanged, AddressOf SoftwareViewModeBox_SelectionChanged
        ' A status change reloads through the same debounce as the search text.
        AddHandler _softwareStatusBox.SelectionChanged, Sub(sender, e) SoftwareSearchBox_TextChanged(sender, Nothing)
        AddHandler _hardwareComponentBox.SelectionChanged, AddressOf HardwareComponentBox_SelectionChanged
        AddHandler _changesDateRangeBox.SelectionChanged, AddressOf ChangesFilterBox_SelectionChanged
        AddHandler _changesAreaBox.SelectionChanged, AddressOf ChangesFilterBox_SelectionChanged
        AddHandler _changesTypeBox.SelectionChanged, AddressOf ChangesFilterBox_SelectionChanged
        AddHandler _exposureRangeBox.SelectionChanged, AddressOf ExposureRangeBox_SelectionChanged
        AddHandler _exposureFromInput.ValueChanged, AddressOf ExposureDateInput_ValueChanged
        AddHandler _exposureToInput.ValueChanged, AddressOf ExposureDateInput_ValueChanged
        AddHandler _aggregateGrid.SelectionChanged, AddressOf AggregateGrid_SelectionChanged
        AddHandler _aggregateGrid.Sorting, AddressOf AggregateGrid_Sorting
        AddHandler _detailsGrid.SelectionChanged, AddressOf DetailsGrid_SelectionChanged
        AddHandler _detailsGrid.MouseDoubleClick, AddressOf DetailsGrid_MouseDoubleClick
        AddHandler _openDeviceButton.Click, AddressOf OpenDeviceButton_Click
        AddHandler _exportDevicesButton.Click, AddressOf ExportDevicesButton_Click
        AddHandler Loaded, AddressOf InventoryOverviewControl_Loaded
        AddHandler Unloaded, AddressOf InventoryOverviewControl_Unloaded

        Content = BuildLayout()
        ' The software view is set up before the section handler is attached, so selecting the
        ' first section here fetches nothing.
        ConfigureSoftwareView()
        _sectionList.SelectedIndex = 0
        AddHandler _sectionList.SelectionChanged, AddressOf SectionList_SelectionChanged
    End Sub

    ''' <summary>
    ''' The export buttons are read only when a toolbar is built, so the active toolbar is built
    ''' again with the new permission.
    ''' </summary>
    Public Sub SetCanExport(canExport As Boolean)
        _canExport = canExport
        Select Case _activeSection
            Case SectionHardware
                _toolbarHost.Content = CreateHardwareToolbar()
            Case SectionChanges
                _toolbarHost.Content = CreateChangesToolbar()
            Case SectionExposureLookup
                _toolbarHost.Content = CreateExposureToolbar()
            Case Else
                _toolbarHost.Content = CreateSoftwareToolbar()
        End Select
        If _detailsGrid.Visibility = Visibility.Visible Then
            _exportDevicesButton.Visibility = If(_canExport, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Title, fields, device search, state line, affected-device grid and the device actions, top
    ''' to bottom; the grid takes the remaining height.
    ''' </summary>
    Private Function BuildDetailsContent() As Grid
        Dim content As New Grid With {.Margin = New Thickness(14), .Visibility = Visibility.Collapsed}
        For Each rowHeight In {GridLength.Auto, GridLength.Auto, GridLength.Auto, GridLength.Auto, New GridLength(1, GridUnitType.Star), GridLength.Auto}
            content.RowDefinitions.Add(New RowDefinition With {.Height = rowHeight})
        Next
        Dim deviceActions As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 10, 0, 0)}
        deviceActions.Children.Add(_openDeviceButton)
        deviceActions.Children.Add(_exportDevicesButton)
        Dim rows As UIElement() = {_detailsTitleText, _detailsFieldsPanel, _drawerSearchBox, _deviceStateText, CreateGridFrame(_detailsGrid), deviceActions}
        For index = 0 To rows.Length - 1
            Grid.SetRow(rows(index), index)
            content.Children.Add(rows(index))
        Next
        Return content
    End Function

    ''' <summary>
    ''' CSV cells hold the raw value: dates in local sortable form, numbers in invariant form.
    ''' </summary>
    Private Shared Function FormatInventoryValue(value As Object) As String
        If value Is Nothing Then Return String.Empty
        If TypeOf value Is DateTimeOffset Then
            Return DirectCast(value, DateTimeOffset).ToLocalTime().ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Sub InventoryOverviewControl_Loaded(sender As Object, e As RoutedEventArgs)
        If _hwndSource IsNot Nothing Then Return
        _hwndSource = TryCast(PresentationSource.FromVisual(Me), HwndSource)
        _hwndSource?.AddHook(AddressOf InventoryOverviewControl_WndProc)
    End Sub

    Private Sub InventoryOverviewControl_Unloaded(sender As Object, e As RoutedEventArgs)
        If _hwndSource Is Nothing Then Return
        _hwndSource.RemoveHook(AddressOf InventoryOverviewControl_WndProc)
        _hwndSource = Nothing
    End Sub

    ''' <summary>
    ''' Scrolls the grid under the mouse sideways on a tilt-wheel notch; one notch of 120 moves 96
    ''' DIPs. Anywhere else the message is left to the window.
    ''' </summary>
    Private Function InventoryOverviewControl_WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg <> WmMouseHWheel OrElse Not IsVisible Then Return IntPtr.Zero
        Dim delta = GetSignedHighWord(wParam)
        If delta = 0 Then Return IntPtr.Zero

        Dim target = TryCast(InputHitTest(PointFromScreen(GetScreenPoint(lParam))), DependencyObject)
        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(FindAncestor(Of DataGrid)(target))
        If scrollViewer IsNot Nothing Then
            ScrollHorizontally(scrollViewer, delta / 120 * 96)
            handled = True
        End If
        Return IntPtr.Zero
    End Function

End Class

End Namespace
