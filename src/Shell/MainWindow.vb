' Builds the main shell window: the constructor creates the upload, file-send and package-import
' services and the scripts, security-posture and inventory panels. It binds each list and grid to
' a collection view with its own filter, sets up the console pane and background timers, and then
' restores saved settings. Device grid columns come from a static definition table, and each
' column is mapped back to its key. Sorting goes through the device collection view with a single
' SortDescription, the column header arrows are kept in step with it, and the choice is saved to
' settings. The columns must exist before any sort is applied, because the sort methods find their
' column by key.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports NLog
Imports WinForms = System.Windows.Forms

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Single-character glyph strings for the expanded and collapsed states of the monitor section.
    ''' </summary>
    Private Shared ReadOnly MonitorExpandedTriangle As String = ChrW(&H25B2).ToString()
    Private Shared ReadOnly MonitorCollapsedTriangle As String = ChrW(&H25BC).ToString()
    ''' <summary>
    ''' Refresh intervals for the active-tasks timer; the constructor starts that timer at the busy
    ''' interval of one second.
    ''' </summary>
    Private Shared ReadOnly ActiveTasksBusyRefreshInterval As TimeSpan = TimeSpan.FromSeconds(1.0)
    Private Shared ReadOnly ActiveTasksIdleRefreshInterval As TimeSpan = TimeSpan.FromSeconds(15.0)
    Private Shared ReadOnly ActiveTasksPaneTerminalRetention As TimeSpan = TimeSpan.FromSeconds(60.0)
    ''' <summary>
    ''' Tick interval of the scan UI flush timer, set to 150 ms in the constructor.
    ''' </summary>
    Private Shared ReadOnly ScanUiFlushInterval As TimeSpan = TimeSpan.FromMilliseconds(150.0)
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Keys of the columns marked as common, compared without regard to case. Membership here only
    ''' sets IsCommon and is separate from default visibility: "groups" is common but hidden by
    ''' default.
    ''' </summary>
    Private Shared ReadOnly CommonDeviceGridColumnKeys As HashSet(Of String) = New HashSet(Of String)(
        {
            "device-name",
            "watched",
            "status",
            "ip-address",
            "logged-in-user",
            "os",
            "alverix-client",
            "last-seen",
            "manufacturer",
            "model",
            "serial-number",
            "cpu",
            "ram",
            "windows-updates",
            "last-boot",
            "last-inventory",
            "groups"
        },
        StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Built once per type, from the table below; the order of the table is the order in which
    ''' ConfigureDeviceGridColumns adds the columns.
    ''' </summary>
    Private Shared ReadOnly DeviceGridColumnDefinitions As List(Of DeviceGridColumnDefinition) = CreateDeviceGridColumnDefinitions()

    ''' <summary>
    ''' Each entry gives key, header, binding path, default width, default visibility and category.
    ''' Only device-name and watched pass isRequired, and only device-name passes strongText; the
    ''' watched header comes from SystemViewWatched rather than a literal.
    ''' </summary>
    Private Shared Function CreateDeviceGridColumnDefinitions() As List(Of DeviceGridColumnDefinition)
        Return New List(Of DeviceGridColumnDefinition) From {
            CreateDeviceGridColumn("type", "Type", "DeviceType", 86.0, False, "Device"),
            CreateDeviceGridColumn("device-name", "Device Name", "DeviceName", 150.0, True, "Device", True, True),
            CreateDeviceGridColumn("watched", SystemViewWatched, "WatchedIndicatorGlyph", 34.0, True, "Device", True),
            CreateDeviceGridColumn("status", "Status", "Status", 110.0, True, "Device"),
            CreateDeviceGridColumn("ip-address", "IP Address", "IpAddress", 130.0, True, "Network"),
            CreateDeviceGridColumn("logged-in-user", "Logged In User", "LoggedInUser", 145.0, True, "User"),
            CreateDeviceGridColumn("os", "OS", "OperatingSystemDisplayName", 160.0, True, "Operating System"),
            CreateDeviceGridColumn("os-detail", "OS Detail", "OperatingSystem", 220.0, False, "Operating System"),
            CreateDeviceGridColumn("os-version", "OS Version", "OsVersion", 100.0, False, "Operating System"),
            CreateDeviceGridColumn("os-build", "OS Build", "OsBuild", 100.0, False, "Operating System"),
            CreateDeviceGridColumn("architecture", "Architecture", "Architecture", 110.0, False, "Operating System"),
            CreateDeviceGridColumn("alverix-client", "AlveRix Client", "AlverixClientVersion", 125.0, True, "Alverix"),
            CreateDeviceGridColumn("identity-state", "Identity State", "IdentityState", 135.0, False, "Alverix"),
            CreateDeviceGridColumn("identity-verified", "Identity Verified", "DeviceSecretLastVerifiedDisplay", 145.0, False, "Alverix"),
            CreateDeviceGridColumn("last-seen", "Last Seen", "LastSeenDisplay", 145.0, True, "Device"),
            CreateDeviceGridColumn("manufacturer", "Manufacturer", "Manufacturer", 140.0, False, "Hardware"),
            CreateDeviceGridColumn("model", "Model", "Model", 160.0, False, "Hardware"),
            CreateDeviceGridColumn("serial-number", "Serial Number", "SerialNumber", 150.0, False, "Hardware"),
            CreateDeviceGridColumn("bios-version", "BIOS Version", "BiosVersion", 150.0, False, "Hardware"),
            CreateDeviceGridColumn("cpu", "CPU", "CpuSummary", 220.0, False, "Hardware"),
            CreateDeviceGridColumn("ram", "RAM", "Ram", 90.0, False, "Hardware"),
            CreateDeviceGridColumn("windows-updates", "Windows Updates", "WindowsUpdatesDisplay", 125.0, False, "Operating System"),
            CreateDeviceGridColumn("last-boot", "Last Boot", "LastBootDisplay", 145.0, False, "Hardware"),
            CreateDeviceGridColumn("last-inventory", "Last Inventory", "LastInventoryDisplay", 145.0, False, "Hardware"),
            CreateDeviceGridColumn("reassociation", "Rebuild Match", "ReassociationSummary", 220.0, False, "Device"),
            CreateDeviceGridColumn("reassociation-evidence", "Match Evidence", "ReassociationEvidence", 240.0, False, "Device"),
            CreateDeviceGridColumn("groups", "Groups", "Groups", 190.0, False, "Groups")
        }
    End Function

    ''' <summary>
    ''' Builds a definition record rather than a grid column; ConfigureDeviceGridColumns uses a
    ''' one-argument overload to turn each record into a DataGridColumn. IsCommon is derived from
    ''' the key, so "os" gives True while "os-detail" gives False.
    ''' </summary>
    Private Shared Function CreateDeviceGridColumn(
        key As String,
        header As String,
        bindingPath As String,
        defaultWidth As Double,
        defaultVisible As Boolean,
        category As String,
        Optional isRequired As Boolean = False,
        Optional strongText As Boolean = False) As DeviceGridColumnDefinition

        Return New DeviceGridColumnDefinition With {
            .Key = key,
            .Header = header,
            .BindingPath = bindingPath,
            .DefaultWidth = defaultWidth,
            .DefaultVisible = defaultVisible,
            .Category = category,
            .IsRequired = isRequired,
            .StrongText = strongText,
            .IsCommon = CommonDeviceGridColumnKeys.Contains(key)
        }
    End Function

    Public Sub New()
        InitializeComponent()
        PlacePackagesPanelInWorkspaceArea()
        Services.NativeWindowChromeThemeService.Attach(Me)
        InitializeAgentPolicyCombos(GetGlobalAgentPolicyComboBoxes())
        ' The upload service is created first because the file-send and package-import services
        ' both take it.
        _uploadService = New StudioUploadService(_adminConnection)
        _fileSendService = New StudioFileSendService(_adminConnection, _uploadService)
        _packageImportService = New StudioPackageImportService(_adminConnection, _uploadService)
        ' The scripts panel gets a function, so it reads the current _connectionCancellation token
        ' each time it asks for one. The security-posture panel below is handed the token held at
        ' construction time.
        _scriptsPanel = New ScriptsRepositoryControl(
            _adminConnection,
            _permissions,
            Function() _connectionCancellation.Token)
        _securityPosturePanel = New SecurityPostureOverviewControl(_adminConnection, _connectionCancellation.Token)
        AddHandler _securityPosturePanel.DeviceOpenRequested, AddressOf SecurityPosturePanel_DeviceOpenRequested
        AddHandler _securityPosturePanel.HeaderStatusChanged, AddressOf SecurityPosturePanel_HeaderStatusChanged
        _inventoryPanel = New InventoryOverviewControl(_adminConnection, False)
        ' Inventory reuses the security-posture handler, so opening a device from either panel
        ' follows the same path.
        AddHandler _inventoryPanel.DeviceOpenRequested, AddressOf SecurityPosturePanel_DeviceOpenRequested
        PlaceSecurityPosturePanelInWorkspaceArea()
        PlaceInventoryPanelInWorkspaceArea()
        PlaceScriptsPanelInWorkspaceArea()
        AddHandler _adminConnection.AdminEventReceived, AddressOf AdminConnection_AdminEventReceived
        AddHandler _adminConnection.ConnectionClosed, AddressOf AdminConnection_ConnectionClosed
        AddHandler _uploadService.UploadActivityChanged, AddressOf UploadService_UploadActivityChanged
        AddHandler Loaded, AddressOf MainWindow_Loaded
        AddHandler SourceInitialized, AddressOf MainWindow_SourceInitialized
        AddHandler SizeChanged, AddressOf MainWindow_SizeChanged
        AddHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
        SeedShellData()
        RailList.ItemsSource = _railItems
        If ServerFileCacheGrid IsNot Nothing Then
            ServerFileCacheGrid.ItemsSource = _serverFileCacheRows
        End If

        ' The scope list shows the default view, so FilterScopeItem decides which scopes are
        ' visible.
        _scopeView = CollectionViewSource.GetDefaultView(_scopes)
        _scopeView.Filter = AddressOf FilterScopeItem
        ScopeList.ItemsSource = _scopeView

        _deviceView = CollectionViewSource.GetDefaultView(_devices)
        _deviceView.Filter = AddressOf FilterDevice
        DeviceGrid.ItemsSource = _deviceView
        ' Columns are built and their saved layout applied before the sort is restored.
        ' ApplySavedOrDefaultDeviceSort looks columns up by key and checks their visibility.
        ConfigureDeviceGridColumns()
        ApplySavedOrDefaultDeviceSort()
        _activeTaskView = CollectionViewSource.GetDefaultView(_activeTasks)
        _activeTaskView.Filter = AddressOf FilterActiveTask
        ActiveTasksGrid.ItemsSource = _activeTaskView
        ' The last argument, True, subscribes for handled events too, so typed text reaches
        ' ActiveTasksGrid_TextInput even after the grid has handled it.
        ActiveTasksGrid.AddHandler(
            Input.TextCompositionManager.TextInputEvent,
            New TextCompositionEventHandler(AddressOf ActiveTasksGrid_TextInput),
            True)
        ' WPF hands out one default view per collection, so the pane needs its own
        ' ListCollectionView. That lets FilterActiveTaskPane differ from FilterActiveTask over the
        ' same _activeTasks.
        _activeTaskPaneView = New ListCollectionView(CType(_activeTasks, System.Collections.IList))
        _activeTaskPaneView.Filter = AddressOf FilterActiveTaskPane
        ActiveTasksPaneGrid.ItemsSource = _activeTaskPaneView
        ActiveTasksPaneGrid.AddHandler(
            Input.TextCompositionManager.TextInputEvent,
            New TextCompositionEventHandler(AddressOf ActiveTasksGrid_TextInput),
            True)
        _activeTasksGridContextMenu = CreateActiveTasksContextMenu(False)
        _activeTasksPaneGridContextMenu = CreateActiveTasksContextMenu(True)
        NotificationsList.ItemsSource = _notifications
        PackageList.ItemsSource = _packages
        MonitorAlertsGrid.ItemsSource = _monitorAlertRows
        MonitorSummaryCards.ItemsSource = _monitorSummaryRows
        _dashboardInsightCardsView = CollectionViewSource.GetDefaultView(_dashboardInsightCards)
        _dashboardInsightCardsView.Filter = AddressOf FilterDashboardInsightCard
        ' ItemsSource is the raw collection; WPF then displays its default view, which is the view
        ' filtered by FilterDashboardInsightCard.
        DashboardEstateInsightsCards.ItemsSource = _dashboardInsightCards
        DashboardCardPickerItems.ItemsSource = _dashboardCardOptions

        _monitorView = CollectionViewSource.GetDefaultView(_monitorTargetRows)
        _monitorView.Filter = AddressOf FilterMonitor
        MonitorTargetsGrid.ItemsSource = _monitorView
        ApplyMonitorSort()
        UpdateMonitorActionStates()
        UpdateMonitorAlertsPanelState()
        ScanTargetComboBox.ItemsSource = _scanRecentTargets
        ' ComboBox has no TextChanged event of its own, so the routed TextChanged from its
        ' editable text box is caught here.
        ScanTargetComboBox.AddHandler(
            TextBoxBase.TextChangedEvent,
            New TextChangedEventHandler(AddressOf ScanTargetComboBox_TextChanged))
        AddHandler ScanTargetComboBox.SelectionChanged, AddressOf ScanTargetComboBox_SelectionChanged
        _scanResultView = CollectionViewSource.GetDefaultView(_scanResults)
        ' Scan results are always shown in ascending order of IpSortValue.
        _scanResultView.SortDescriptions.Add(New SortDescription("IpSortValue", ListSortDirection.Ascending))
        ScanResultsGrid.ItemsSource = _scanResultView

        _consolePane = New ConsolePaneControl()
        ' The console asks this delegate for command suggestions.
        _consolePane.CommandIntellisenseProvider = AddressOf GetConsoleIntellisenseForConsoleAsync
        AddHandler _consolePane.DockBottomRequested, AddressOf ConsoleDockBottomRequested
        AddHandler _consolePane.FloatRequested, AddressOf ConsoleFloatRequested
        AddHandler _consolePane.CollapseRequested, AddressOf ConsoleCollapseRequested
        AddHandler _consolePane.CommandSubmitted, AddressOf ConsoleCommandSubmitted

        ' Every timer runs at Background dispatcher priority, so its ticks run on the UI thread
        ' behind input and rendering work.
        _deviceGridScrollbarRestoreTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromMilliseconds(180)
        }
        AddHandler _deviceGridScrollbarRestoreTimer.Tick, AddressOf DeviceGridScrollbarRestoreTimer_Tick
        _deviceGridColumnSaveTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromMilliseconds(600)
        }
        AddHandler _deviceGridColumnSaveTimer.Tick, AddressOf DeviceGridColumnSaveTimer_Tick

        _activeTasksLiveRefreshTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = ActiveTasksBusyRefreshInterval
        }
        AddHandler _activeTasksLiveRefreshTimer.Tick, AddressOf ActiveTasksLiveRefreshTimer_Tick

        _monitorAutoRefreshTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromSeconds(15)
        }
        AddHandler _monitorAutoRefreshTimer.Tick, AddressOf MonitorAutoRefreshTimer_Tick

        _dashboardAutoRefreshTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromSeconds(30)
        }
        AddHandler _dashboardAutoRefreshTimer.Tick, AddressOf DashboardAutoRefreshTimer_Tick
        _scanUiFlushTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = ScanUiFlushInterval
        }
        AddHandler _scanUiFlushTimer.Tick, AddressOf ScanUiFlushTimer_Tick
        AddHandler SystemEvents.UserPreferenceChanged, AddressOf SystemEvents_UserPreferenceChanged
        AddHandler DeviceGrid.Sorting, AddressOf DeviceGrid_Sorting

        ' Settings are loaded once here for start-up; the sort methods below load a fresh copy
        ' each time.
        Dim settings = _settingsStore.Load()
        InitializeDashboardCardOptions(settings)
        LoadScanSettings(settings)
        UpdateOuiStatus()
        ' Autocomplete and help hints are switched off whatever the settings say; only the hint
        ' delay comes from settings.
        _consolePane.CommandAutocompleteEnabled = False
        _consolePane.CommandHelpHintsEnabled = False
        _consolePane.CommandHelpHintDelayMs = settings.ConsoleCommandHelpHintDelayMs
        _themeMode = settings.ThemeMode
        StudioThemeManager.ApplyTheme(_themeMode)
        UpdateThemeModeButtons()
        ' The start-up module chosen from settings is selected on the rail first, then used to
        ' pick the initial groups-pane item.
        Dim startupModule = GetStartupModuleName(settings)
        SelectRailItem(startupModule)
        SelectInitialGroupsPaneItem(settings, startupModule)
        StudioVersionText.Text = $"v{GetStudioVersion()}"
        ExpandNotificationsPane()
        ' The window starts docked, disconnected and behind the login gate until a connection is
        ' made.
        ApplyConsoleState(ConsoleDockState.DockedBottom)
        DockActiveTasksPanel()
        UpdateStatus()
        SetServerDisconnected("Server: Disconnected")
        ApplyLoginGateVisualState(True, "", "")
    End Sub

    Private Sub ApplyDefaultDeviceSort()
        ApplyDeviceGridSort("device-name", ListSortDirection.Ascending)
    End Sub

    ''' <summary>
    ''' Applies the device-name ascending sort and, unless saveSetting is False, stores that choice
    ''' as the saved sort.
    ''' </summary>
    Private Sub ResetDeviceGridSortToDefault(Optional saveSetting As Boolean = True)
        ApplyDefaultDeviceSort()
        If saveSetting Then
            SaveDeviceGridSort("device-name", ListSortDirection.Ascending)
        End If
    End Sub

    ''' <summary>
    ''' A saved sort is used only when the key is non-blank, the direction parses and the column
    ''' exists and is visible. For example, a saved "os-detail" sort while that column is hidden
    ''' falls back to device-name ascending.
    ''' </summary>
    Private Sub ApplySavedOrDefaultDeviceSort()
        Dim settings = _settingsStore.Load()
        Dim direction = ParseSortDirection(settings.DeviceGridSortDirection)
        If Not String.IsNullOrWhiteSpace(settings.DeviceGridSortColumnKey) AndAlso
           direction.HasValue Then
            Dim column = FindDeviceGridColumn(settings.DeviceGridSortColumnKey)
            If column IsNot Nothing AndAlso column.Visibility = Visibility.Visible Then
                ApplyDeviceGridSort(settings.DeviceGridSortColumnKey, direction.Value)
                Return
            End If
        End If

        ApplyDefaultDeviceSort()
    End Sub

    ''' <summary>
    ''' An unknown key changes nothing. Otherwise the view sorts on the definition's BindingPath, so
    ''' "last-seen" sorts by LastSeenDisplay. Every column's arrow is cleared before the chosen one
    ''' is set, so only one header shows a direction.
    ''' </summary>
    Private Sub ApplyDeviceGridSort(columnKey As String, direction As ListSortDirection)
        Dim column = FindDeviceGridColumn(columnKey)
        Dim definition = If(column Is Nothing, Nothing, GetDeviceGridColumnDefinition(column))
        If definition Is Nothing Then
            Return
        End If

        ' The flag makes DeviceGrid_Sorting ignore events while the sort is applied; Finally
        ' clears it even if applying fails.
        _isApplyingDeviceGridSort = True
        Try
            If _deviceView IsNot Nothing Then
                _deviceView.SortDescriptions.Clear()
                _deviceView.SortDescriptions.Add(New SortDescription(definition.BindingPath, direction))
            End If

            For Each existing In DeviceGrid.Columns
                existing.SortDirection = Nothing
            Next

            column.SortDirection = direction
        Finally
            _isApplyingDeviceGridSort = False
        End Try
    End Sub

    ''' <summary>
    ''' The match ignores case; any other text, including empty or Nothing, gives no direction,
    ''' which makes the caller use the default sort.
    ''' </summary>
    Private Shared Function ParseSortDirection(value As String) As ListSortDirection?
        If String.Equals(value, "Ascending", StringComparison.OrdinalIgnoreCase) Then
            Return ListSortDirection.Ascending
        ElseIf String.Equals(value, "Descending", StringComparison.OrdinalIgnoreCase) Then
            Return ListSortDirection.Descending
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Anything but Descending is written as "Ascending", matching the two strings
    ''' ParseSortDirection accepts.
    ''' </summary>
    Private Shared Function FormatSortDirection(direction As ListSortDirection) As String
        If direction = ListSortDirection.Descending Then
            Return "Descending"
        End If

        Return "Ascending"
    End Function

    ''' <summary>
    ''' Nothing is saved while the pending-approval layout is active. A Nothing key is stored as
    ''' empty, which ApplySavedOrDefaultDeviceSort treats as no saved sort.
    ''' </summary>
    Private Sub SaveDeviceGridSort(columnKey As String, direction As ListSortDirection)
        If _pendingApprovalLayoutActive Then
            Return
        End If

        Dim settings = _settingsStore.Load()
        settings.DeviceGridSortColumnKey = If(columnKey, String.Empty)
        settings.DeviceGridSortDirection = FormatSortDirection(direction)
        _settingsStore.Save(settings)
    End Sub

    ''' <summary>
    ''' Replaces the DataGrid's own sorting so the view keeps a single SortDescription on the
    ''' column's BindingPath.
    ''' </summary>
    Private Sub DeviceGrid_Sorting(sender As Object, e As DataGridSortingEventArgs)
        If _isApplyingDeviceGridSort OrElse e.Column Is Nothing Then
            Return
        End If

        Dim definition = GetDeviceGridColumnDefinition(e.Column)
        If definition Is Nothing Then
            Return
        End If

        ' A column currently ascending becomes descending; a descending or unsorted column becomes
        ' ascending.
        Dim direction = If(e.Column.SortDirection.HasValue AndAlso e.Column.SortDirection.Value = ListSortDirection.Ascending, ListSortDirection.Descending, ListSortDirection.Ascending)
        ' Marking the event handled stops the DataGrid's built-in sort from adding its own
        ' SortDescription.
        e.Handled = True
        ApplyDeviceGridSort(definition.Key, direction)
        SaveDeviceGridSort(definition.Key, direction)
    End Sub

    ''' <summary>
    ''' Rebuilds every column from DeviceGridColumnDefinitions and then applies the saved layout
    ''' over the defaults. The flag stays raised for the whole rebuild and is cleared in Finally
    ''' even if restoring the layout throws.
    ''' </summary>
    Private Sub ConfigureDeviceGridColumns()
        _isApplyingDeviceGridColumns = True
        Try
            DeviceGrid.Columns.Clear()
            ' Columns and the key map are cleared together, because the map from DataGridColumn to
            ' key is how sort and layout code find a column's definition.
            _deviceGridColumnKeys.Clear()

            For Each definition In DeviceGridColumnDefinitions
                Dim column = CreateDeviceGridColumn(definition)
                DeviceGrid.Columns.Add(column)
                _deviceGridColumnKeys(column) = definition.Key
                ' A column's Width has no CLR change event, so each column gets a value-changed
                ' callback through its property descriptor.
                Dim widthDescriptor = DependencyPropertyDescriptor.FromProperty(DataGridColumn.WidthProperty, GetType(DataGridColumn))
                If widthDescriptor IsNot Nothing Then
                    widthDescriptor.AddValueChanged(column, AddressOf DeviceGridColumnWidthChanged)
                End If
            Next

            ApplySavedDeviceGridColumnLayout()
        Finally
            _isApplyingDeviceGridColumns = False
        End Try

        ' The reorder handlers are attached only after the flag is cleared, once the columns are
        ' in place.
        AddHandler DeviceGrid.ColumnReordered, AddressOf DeviceGrid_ColumnReordered
        AddHandler DeviceGrid.ColumnDisplayIndexChanged, AddressOf DeviceGrid_ColumnDisplayIndexChanged
    End Sub

End Class
End Namespace
