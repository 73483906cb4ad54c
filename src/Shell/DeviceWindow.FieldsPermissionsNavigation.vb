' Builds the device window's shell. The constructor binds grids to their row collections, hooks
' size, scroll, mouse-wheel, theme and window-message events, and then gates navigation by the
' user's permissions. Each navigation item's Tag names a page, or a page and a section joined by a
' colon. CanUseDevicePage maps that tag to permission keys, and ApplyPermissionAwareness,
' SelectFirstAllowedNavigationItem and OpenPackagesPage all depend on it. Clicks on the navigation
' list are caught before the ListBox reacts. This lets the Summary and Hardware Inventory headings
' fold their sub-items, and lets a sub-item scroll its page to the matching section and pulse that
' section's header.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports NLog

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    Private Shared ReadOnly Logger As NLog.Logger = LogManager.GetCurrentClassLogger()

    Private ReadOnly _settingsStore As New StudioSettingsStore()
    Private ReadOnly _cancellation As New CancellationTokenSource()

    ''' <summary>
    ''' Names the page section currently in view. IsNavigationSectionSelected compares it with
    ''' "Summary" or "Hardware Inventory" to decide whether clicking a heading folds it instead of
    ''' navigating.
    ''' </summary>
    Private _selectedSection As String = "Summary"
    ''' <summary>
    ''' The Summary sub-items start expanded. ToggleNavigationExpansion flips this value and
    ''' UpdateSubNavigationVisibility applies it to every Summary sub-item.
    ''' </summary>
    Private _summaryNavigationExpanded As Boolean = True
    ''' <summary>
    ''' Holds the expandable heading clicked while it was not yet selected. It is set in
    ''' NavigationList_PreviewMouseLeftButtonDown so the toggle can be handled after the selection
    ''' change, and it stays empty when no toggle is pending.
    ''' </summary>
    Private _pendingNavigationExpansionToggle As String = String.Empty
    ''' <summary>
    ''' Full software inventory kept apart from whatever the grid shows, so sorting by
    ''' _softwareSortMember and _softwareSortDirection can be reapplied without losing rows.
    ''' </summary>
    Private _allSoftwareRows As New List(Of SoftwareInventoryRow)()
    Private _softwareSortMember As String = "Name"
    Private _softwareSortDirection As ListSortDirection = ListSortDirection.Ascending
    Private _currentDeviceName As String = String.Empty
    Private _currentDeviceState As String = String.Empty
    Private _currentAgentPolicy As AgentPolicy = AgentPolicy.CreateDefault()
    Private _lastSupportLinkManufacturer As String = String.Empty
    Private _lastSupportLinkModel As String = String.Empty
    Private _lastSupportLinkSerial As String = String.Empty
    Private _remoteDesktopTarget As String = String.Empty
    ''' <summary>
    ''' Starts at 3389, the well-known Remote Desktop port, until another value is recorded together
    ''' with its source.
    ''' </summary>
    Private _remoteDesktopPort As Integer = 3389
    Private _remoteDesktopPortSource As String = String.Empty
    Private _remoteConsoleCurrentDirectory As String = "C:\Windows\System32"
    Private _remoteConsoleShellKind As String = "Cmd"
    ''' <summary>
    ''' Shells the console may offer, in the default order Cmd then WindowsPowerShell.
    ''' UpdateRemoteConsoleShellPermissionVisibility decides which of the selector's items are
    ''' actually usable.
    ''' </summary>
    Private _remoteConsoleAvailableShells As New List(Of String)() From {"Cmd", "WindowsPowerShell"}
    Private ReadOnly _remoteConsoleHistory As New List(Of String)()
    ''' <summary>
    ''' Starts at -1, before the first command history entry.
    ''' </summary>
    Private _remoteConsoleHistoryIndex As Integer = -1
    Private _remoteConsoleReason As String = String.Empty
    Private _remoteDesktopReason As String = String.Empty
    ''' <summary>
    ''' The remote-access reason must contain at least one character by default.
    ''' </summary>
    Private _remoteAccessReasonMinimumLength As Integer = 1
    Private ReadOnly _eventViewerRows As New ObservableCollection(Of DeviceEventViewerRow)()
    Private ReadOnly _eventLogTreeRows As New ObservableCollection(Of EventLogTreeNode)()
    Private _eventLogCatalogLogs As New List(Of DeviceEventLogDto)()
    Private _selectedEventLogName As String = "Application"
    Private _selectedEventLogDisplayName As String = "Application"
    Private _eventViewerDetailsRawText As String = "Select an event to view details."
    Private ReadOnly _auditLogRows As New ObservableCollection(Of DeviceAuditLogRow)()
    Private _auditLogDetailsRawText As String = "Select an audit event to view details."
    ''' <summary>
    ''' Bound as TaskListGrid's ItemsSource in the constructor. _allTaskListRows beside it keeps
    ''' every process row, so the grid collection can be refilled from it.
    ''' </summary>
    Private ReadOnly _taskListRows As New ObservableCollection(Of DeviceProcessRow)()
    Private ReadOnly _allTaskListRows As New List(Of DeviceProcessRow)()
    Private _taskListTypeSearchText As String = String.Empty
    ''' <summary>
    ''' MinValue means no type-ahead search has happened yet, so the first keystroke cannot be
    ''' treated as continuing an earlier search.
    ''' </summary>
    Private _taskListTypeSearchUtc As DateTimeOffset = DateTimeOffset.MinValue
    Private _taskProcessKillPolicy As TaskProcessKillPolicyService = TaskProcessKillPolicyService.Load()
    ''' <summary>
    ''' Bound as ServicesGrid's ItemsSource. _allServiceRows keeps the unfiltered service rows in
    ''' the same way that _allTaskListRows does for processes.
    ''' </summary>
    Private ReadOnly _serviceRows As New ObservableCollection(Of DeviceServiceRow)()
    Private ReadOnly _allServiceRows As New List(Of DeviceServiceRow)()
    Private _serviceStartupPolicy As ServiceStartupPolicyService = ServiceStartupPolicyService.Load()
    Private _devicePackageRows As New List(Of DevicePackageRowDto)()
    Private _packageAssignments As New List(Of PackageAssignmentDto)()
    Private _packageReconciliationRows As New List(Of PackageReconciliationRowDto)()
    Private _packagePolicyRows As New List(Of DevicePackagePolicyRow)()

    Public ReadOnly Property DeviceId As Guid
        Get
            Return _deviceId
        End Get
    End Property

    ''' <summary>
    ''' The order of the steps matters. Grids are bound and handlers attached before
    ''' ApplyPermissionAwareness runs, so hiding pages and selecting the first allowed item happen
    ''' with the panels already wired. The WndProc hook and Loaded work are deferred to their events
    ''' because no window handle exists yet.
    ''' </summary>
    Public Sub New(
        adminConnection As StudioAdminConnection,
        permissions As StudioPermissionService,
        deviceId As Guid,
        deviceName As String)
        InitializeComponent()
        NativeWindowChromeThemeService.Attach(Me)
        AgentPolicyComboBoxHelper.Initialize(GetDeviceAgentPolicyComboBoxes())
        _adminConnection = adminConnection
        ' A null permission service is replaced with a new instance, so the permission checks
        ' below never dereference null. What that instance grants is decided by
        ' StudioPermissionService.
        _permissions = If(permissions, New StudioPermissionService())
        _deviceId = deviceId
        _initialDeviceName = If(deviceName, String.Empty)
        _brandingCatalog = LoadBrandingCatalog()
        EventViewerGrid.ItemsSource = _eventViewerRows
        EventViewerLogTree.ItemsSource = _eventLogTreeRows
        EventViewerSelectedLogText.Text = _selectedEventLogDisplayName
        AuditLogGrid.ItemsSource = _auditLogRows
        LoadSoftwareInventoryColumnSettings()
        ApplySoftwareInventoryColumnVisibility()
        TaskListGrid.ItemsSource = _taskListRows
        ' Passing True for handledEventsToo means the handler still receives typed characters
        ' after the DataGrid itself has marked the text input event as handled.
        TaskListGrid.AddHandler(TextCompositionManager.TextInputEvent, New TextCompositionEventHandler(AddressOf TaskListGrid_TextInput), True)
        ServicesGrid.ItemsSource = _serviceRows
        ApplyDefaultGridSortIndicators()
        AttachHardwareSupportLinkHandlers()
        ' GetDisplayDeviceName is used for the title, the heading text and the current-name field,
        ' so all three start with the same value.
        Title = $"{GetDisplayDeviceName()} - Alverix Studio"
        DeviceTitleText.Text = GetDisplayDeviceName()
        _currentDeviceName = GetDisplayDeviceName()
        ReorderSummarySections()
        ApplySummaryLayout()
        AddHandler SummaryPanel.SizeChanged, AddressOf SummaryPanel_SizeChanged
        AddHandler SummaryScrollViewer.ScrollChanged, AddressOf SummaryScrollViewer_ScrollChanged
        AddHandler HardwareScrollViewer.ScrollChanged, AddressOf HardwareScrollViewer_ScrollChanged
        ' The same wheel handler is registered on the grid, its scroll viewer and the whole panel
        ' with handledEventsToo set to True. This lets it see wheel input that an inner scroll
        ' viewer has already consumed.
        SoftwareInventoryGrid.AddHandler(UIElement.MouseWheelEvent, New MouseWheelEventHandler(AddressOf SoftwareInventoryGrid_PreviewMouseWheel), True)
        SoftwareTableScrollViewer.AddHandler(UIElement.MouseWheelEvent, New MouseWheelEventHandler(AddressOf SoftwareInventoryGrid_PreviewMouseWheel), True)
        SoftwarePanel.AddHandler(UIElement.MouseWheelEvent, New MouseWheelEventHandler(AddressOf SoftwareInventoryGrid_PreviewMouseWheel), True)
        AddHandler SoftwareTableScrollViewer.ScrollChanged, AddressOf SoftwareTableScrollViewer_ScrollChanged
        AddHandler SoftwareTableScrollViewer.SizeChanged, AddressOf SoftwareTableScrollViewer_SizeChanged
        AddHandler SoftwareInventoryGrid.SizeChanged, AddressOf SoftwareInventoryGrid_SizeChanged
        AddHandler RemoteDesktopViewportGrid.SizeChanged, AddressOf RemoteDesktopViewportGrid_SizeChanged
        AddHandler RemoteDesktopWindowsFormsHost.SizeChanged, AddressOf RemoteDesktopWindowsFormsHost_SizeChanged
        AddHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
        ApplyPermissionAwareness()
        NavigationList.SelectedIndex = 0
        AddHandler SourceInitialized, AddressOf DeviceWindow_SourceInitialized
        AddHandler Loaded, AddressOf DeviceWindow_Loaded
    End Sub

    ''' <summary>
    ''' The native handle exists only once SourceInitialized fires, so the message hook is added
    ''' here rather than in the constructor. If no HwndSource is found, no hook is added.
    ''' </summary>
    Private Sub DeviceWindow_SourceInitialized(sender As Object, e As EventArgs)
        _hwndSource = HwndSource.FromHwnd(New WindowInteropHelper(Me).Handle)
        If _hwndSource IsNot Nothing Then
            _hwndSource.AddHook(AddressOf DeviceWindow_WndProc)
        End If
    End Sub

    Private Sub SummaryPanel_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ApplySummaryLayout()
        UpdateSummaryBrandingLayout()
    End Sub

    Private Sub SummaryScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        UpdateSelectedSectionFromScroll(SummaryScrollViewer, GetSummarySectionKeys())
    End Sub

    Private Sub HardwareScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        UpdateSelectedSectionFromScroll(HardwareScrollViewer, GetHardwareSectionKeys())
    End Sub

    Private Sub StudioThemeManager_ThemeApplied(useDarkTheme As Boolean)
        ' BeginInvoke queues the logo refresh on the window's dispatcher instead of running it
        ' inside the theme event. The refresh therefore runs on the UI thread after the handler
        ' returns.
        Dispatcher.BeginInvoke(New Action(AddressOf RefreshBrandingLogos))
    End Sub

    Private Sub ApplyPermissionAwareness()
        If NavigationList IsNot Nothing Then
            ' Items whose Tag contains a colon are section sub-items. They are skipped here, so
            ' their visibility stays under the control of UpdateSubNavigationVisibility, and only
            ' top-level pages are shown or collapsed by permission.
            For Each item In NavigationList.Items.OfType(Of ListBoxItem)()
                Dim tag = If(item.Tag?.ToString(), String.Empty)
                If tag.IndexOf(":"c) >= 0 Then
                    Continue For
                End If

                item.Visibility = If(CanUseDevicePage(tag), Visibility.Visible, Visibility.Collapsed)
            Next

            If TaskListRunNewTaskButton IsNot Nothing Then
                TaskListRunNewTaskButton.Visibility = If(CanStartProcess(), Visibility.Visible, Visibility.Collapsed)
            End If

            If TaskListRunNewTaskMenuItem IsNot Nothing Then
                TaskListRunNewTaskMenuItem.Visibility = If(CanStartProcess(), Visibility.Visible, Visibility.Collapsed)
            End If

            If TaskListKillTaskMenuItem IsNot Nothing Then
                TaskListKillTaskMenuItem.Visibility = If(CanKillTask(), Visibility.Visible, Visibility.Collapsed)
            End If

            If ServiceStartupTypeComboBox IsNot Nothing Then
                ServiceStartupTypeComboBox.Visibility = If(CanEditServiceStartupType(), Visibility.Visible, Visibility.Collapsed)
            End If

            If ServiceApplyStartupTypeButton IsNot Nothing Then
                ServiceApplyStartupTypeButton.Visibility = If(CanEditServiceStartupType(), Visibility.Visible, Visibility.Collapsed)
            End If

            ' Reselection comes after every item's visibility is set, because
            ' SelectFirstAllowedNavigationItem skips items that are not visible.
            UpdateClientIdentityActionButtons()
            SelectFirstAllowedNavigationItem()
            UpdateRemoteConsoleShellPermissionVisibility()
        End If
    End Sub

    ''' <summary>
    ''' Only the page part of the tag counts. For example, "Hardware:Cpu" is cut to "Hardware" and
    ''' checked against device.hardware_inventory.view. Matching ignores case, and any tag not
    ''' listed returns False, which hides that page.
    ''' </summary>
    Private Function CanUseDevicePage(navigationTag As String) As Boolean
        Dim tag = If(navigationTag, String.Empty)
        Dim separator = tag.IndexOf(":"c)
        If separator >= 0 Then
            tag = tag.Substring(0, separator)
        End If

        If String.Equals(tag, "Summary", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.summary.view", "devices.view")
        End If

        If String.Equals(tag, "Hardware Inventory", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tag, "Hardware", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.hardware_inventory.view")
        End If

        If String.Equals(tag, "Software Inventory", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.software_inventory.view")
        End If

        If String.Equals(tag, "Security Posture", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("security.posture.view")
        End If

        If String.Equals(tag, "Event Viewer", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.event_viewer.view")
        End If

        If String.Equals(tag, "Task List", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.task_list.view")
        End If

        If String.Equals(tag, "Services", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.services.view")
        End If

        If String.Equals(tag, "Packages", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tag, "Software Installer", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.software_installer.view")
        End If

        If String.Equals(tag, "Audit Log", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.audit_log.view")
        End If

        If String.Equals(tag, "Settings", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.summary.view", "devices.view", "device.remote_desktop.connect", "device.remote_desktop.control", "devices.rename")
        End If

        If String.Equals(tag, "Remote Desktop", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.remote_desktop.connect", "device.remote_desktop.control")
        End If

        If String.Equals(tag, "Remote View", StringComparison.OrdinalIgnoreCase) Then
            ' Remote View needs both the remote.view permission and an agent policy that allows
            ' it. A null policy is treated as allowing, so only the permission decides in that
            ' case.
            Return HasAnyPermission("remote.view") AndAlso If(_currentAgentPolicy Is Nothing, True, _currentAgentPolicy.AllowRemoteView)
        End If

        If String.Equals(tag, "Remote Console", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.remote_command.cmd", "device.remote_command.powershell5", "device.remote_command.powershell7")
        End If

        Return False
    End Function

    ''' <summary>
    ''' When no permission service exists, every check fails closed and returns False.
    ''' </summary>
    Private Function HasAnyPermission(ParamArray permissions As String()) As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasAnyPermission(permissions)
    End Function

    Private Function CanManageClientIdentity() As Boolean
        ' Managing client identity also needs an authenticated admin connection, so holding the
        ' devices.manage permission alone is not enough.
        Return _adminConnection IsNot Nothing AndAlso _adminConnection.IsAuthenticated AndAlso HasAnyPermission("devices.manage")
    End Function

    Private Function CanKillTask() As Boolean
        Return HasAnyPermission("device.task_list.kill")
    End Function

    Private Function CanStartProcess() As Boolean
        Return HasAnyPermission("device.task_list.start_process")
    End Function

    Private Function CanEditServiceStartupType() As Boolean
        Return HasAnyPermission("device.services.edit_startup_type")
    End Function

    ''' <summary>
    ''' The action is matched without regard to case against Start, Stop and Restart, each with its
    ''' own permission. Any other action string is refused.
    ''' </summary>
    Private Function CanControlService(action As String) As Boolean
        If String.Equals(action, "Start", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.services.start")
        End If

        If String.Equals(action, "Stop", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.services.stop")
        End If

        If String.Equals(action, "Restart", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.services.restart")
        End If

        Return False
    End Function

    ''' <summary>
    ''' The shell kind is normalized first, so differently written tags reach the same three
    ''' permission checks. Any other kind is refused.
    ''' </summary>
    Private Function CanUseRemoteConsoleShell(shellKind As String) As Boolean
        Dim normalized = NormalizeRemoteConsoleShellKind(shellKind)
        If String.Equals(normalized, "Cmd", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.remote_command.cmd")
        End If

        If String.Equals(normalized, "WindowsPowerShell", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.remote_command.powershell5")
        End If

        If String.Equals(normalized, "PowerShell7", StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission("device.remote_command.powershell7")
        End If

        Return False
    End Function

    Private Sub UpdateRemoteConsoleShellPermissionVisibility()
        If RemoteConsoleShellSelector Is Nothing Then
            Return
        End If

        ' Denied shells are collapsed, and they are also disabled and given a tooltip. That way an
        ' item shown through some other path still cannot be picked.
        For Each item In RemoteConsoleShellSelector.Items.OfType(Of ComboBoxItem)()
            Dim shellKind = NormalizeRemoteConsoleShellKind(TryCast(item.Tag, String))
            Dim allowed = CanUseRemoteConsoleShell(shellKind)
            item.Visibility = If(allowed, Visibility.Visible, Visibility.Collapsed)
            If allowed Then
                item.IsEnabled = True
                item.ToolTip = Nothing
            Else
                item.IsEnabled = False
                item.ToolTip = "Permission denied."
            End If
        Next

        ' If the current shell is no longer allowed, the fallback order is Cmd, then
        ' WindowsPowerShell, then PowerShell7. When none is allowed the kind stays unchanged but
        ' is still passed to SelectRemoteConsoleShellItem.
        If Not CanUseRemoteConsoleShell(_remoteConsoleShellKind) Then
            If CanUseRemoteConsoleShell("Cmd") Then
                _remoteConsoleShellKind = "Cmd"
            ElseIf CanUseRemoteConsoleShell("WindowsPowerShell") Then
                _remoteConsoleShellKind = "WindowsPowerShell"
            ElseIf CanUseRemoteConsoleShell("PowerShell7") Then
                _remoteConsoleShellKind = "PowerShell7"
            End If

            SelectRemoteConsoleShellItem(_remoteConsoleShellKind)
        End If
    End Sub

    ''' <summary>
    ''' Picks the first item in list order that is both visible and permitted, and returns False
    ''' when none qualifies. The selection is assigned only when it differs, so an already-selected
    ''' page does not raise another selection change.
    ''' </summary>
    Private Function SelectFirstAllowedNavigationItem() As Boolean
        If NavigationList Is Nothing Then
            Return False
        End If

        For Each item In NavigationList.Items.OfType(Of ListBoxItem)()
            If item.Visibility <> Visibility.Visible Then
                Continue For
            End If

            Dim tag = If(item.Tag?.ToString(), String.Empty)
            If Not CanUseDevicePage(tag) Then
                Continue For
            End If

            If Not ReferenceEquals(NavigationList.SelectedItem, item) Then
                NavigationList.SelectedItem = item
            End If

            Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Opens the Packages page only when the permission allows it and a visible item's Tag is the
    ''' exact string "Packages", compared without regard to case. A non-string Tag fails the TryCast
    ''' and is ignored, and the "Software Installer" alias that CanUseDevicePage accepts is not
    ''' matched here.
    ''' </summary>
    Public Function OpenPackagesPage() As Boolean
        If NavigationList Is Nothing OrElse Not CanUseDevicePage("Packages") Then
            Return False
        End If

        For Each item In NavigationList.Items.OfType(Of ListBoxItem)()
            If item.Visibility = Visibility.Visible AndAlso String.Equals(TryCast(item.Tag, String), "Packages", StringComparison.OrdinalIgnoreCase) Then
                NavigationList.SelectedItem = item
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Collapses every content panel so that a caller can then show exactly one.
    ''' </summary>
    Private Sub HideDeviceContentPanels()
        SummaryPanel.Visibility = Visibility.Collapsed
        HardwarePanel.Visibility = Visibility.Collapsed
        SoftwarePanel.Visibility = Visibility.Collapsed
        SecurityPosturePanel.Visibility = Visibility.Collapsed
        EventViewerPanel.Visibility = Visibility.Collapsed
        AuditLogPanel.Visibility = Visibility.Collapsed
        TaskListPanel.Visibility = Visibility.Collapsed
        ServicesPanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Collapsed
        SettingsPanel.Visibility = Visibility.Collapsed
        RemoteDesktopPanel.Visibility = Visibility.Collapsed
        RemoteViewPanel.Visibility = Visibility.Collapsed
        RemoteConsolePanel.Visibility = Visibility.Collapsed
        PlaceholderPanel.Visibility = Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' This runs in the preview phase, before the ListBox changes its selection. Setting e.Handled
    ''' can therefore stop a click on an already-selected heading from reselecting it. It does
    ''' nothing while no item is selected or when the click did not land inside a tagged
    ''' ListBoxItem.
    ''' </summary>
    Private Sub NavigationList_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If NavigationList Is Nothing OrElse NavigationList.SelectedItem Is Nothing Then
            Return
        End If

        Dim clickedItem = FindAncestor(Of ListBoxItem)(TryCast(e.OriginalSource, DependencyObject))
        If clickedItem Is Nothing Then
            Return
        End If

        Dim tag = If(clickedItem.Tag?.ToString(), String.Empty)
        If String.IsNullOrWhiteSpace(tag) Then
            Return
        End If

        If IsExpandableNavigationTag(tag) Then
            ' Clicking the Summary or Hardware Inventory heading while that page is already
            ' selected, or while its section is the one in view, only folds or unfolds its
            ' sub-items.
            If ReferenceEquals(clickedItem, NavigationList.SelectedItem) OrElse IsNavigationSectionSelected(tag) Then
                ToggleNavigationExpansion(tag)
                e.Handled = True
                Return
            End If
        End If

        ' A heading clicked while another page is selected is recorded instead, so the toggle can
        ' happen once the selection change has been processed.
        If IsExpandableNavigationTag(tag) Then
            _pendingNavigationExpansionToggle = tag
        End If

        ' Sub-item tags contain a colon and scroll to their section. Any other tag just pulses the
        ' content heading as click feedback.
        If tag.IndexOf(":"c) >= 0 Then
            ScrollToSection(tag)
        Else
            PulseElement(ContentHeadingText)
        End If
    End Sub

    ''' <summary>
    ''' Only Summary and Hardware Inventory are tracked through _selectedSection, so every other tag
    ''' reports False.
    ''' </summary>
    Private Function IsNavigationSectionSelected(navigationTag As String) As Boolean
        If String.Equals(navigationTag, "Summary", StringComparison.OrdinalIgnoreCase) Then
            Return String.Equals(_selectedSection, "Summary", StringComparison.OrdinalIgnoreCase)
        End If

        If String.Equals(navigationTag, "Hardware Inventory", StringComparison.OrdinalIgnoreCase) Then
            Return String.Equals(_selectedSection, "Hardware Inventory", StringComparison.OrdinalIgnoreCase)
        End If

        Return False
    End Function

    Private Shared Function IsExpandableNavigationTag(navigationTag As String) As Boolean
        Return String.Equals(navigationTag, "Summary", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(navigationTag, "Hardware Inventory", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ToggleNavigationExpansion(navigationTag As String)
        If String.Equals(navigationTag, "Summary", StringComparison.OrdinalIgnoreCase) Then
            _summaryNavigationExpanded = Not _summaryNavigationExpanded
        ElseIf String.Equals(navigationTag, "Hardware Inventory", StringComparison.OrdinalIgnoreCase) Then
            _hardwareNavigationExpanded = Not _hardwareNavigationExpanded
        End If

        UpdateSubNavigationVisibility()
    End Sub

    ''' <summary>
    ''' Every sub-item of a heading shares one visibility value, so a fold hides or shows the whole
    ''' group at once.
    ''' </summary>
    Private Sub UpdateSubNavigationVisibility()
        Dim summaryVisibility = If(_summaryNavigationExpanded, Visibility.Visible, Visibility.Collapsed)
        SummaryHardwareNavItem.Visibility = summaryVisibility
        SummaryDiskUsageNavItem.Visibility = summaryVisibility
        SummaryNetworkNavItem.Visibility = summaryVisibility
        SummaryUserNavItem.Visibility = summaryVisibility
        SummaryUptimeNavItem.Visibility = summaryVisibility
        SummaryOperatingSystemNavItem.Visibility = summaryVisibility
        SummarySecurityNavItem.Visibility = summaryVisibility
        SummaryAlverixNavItem.Visibility = summaryVisibility
        SummaryGroupsNavItem.Visibility = summaryVisibility

        Dim hardwareVisibility = If(_hardwareNavigationExpanded, Visibility.Visible, Visibility.Collapsed)
        HardwareSystemNavItem.Visibility = hardwareVisibility
        HardwareOsNavItem.Visibility = hardwareVisibility
        HardwareCpuMemoryNavItem.Visibility = hardwareVisibility
        HardwareMemoryModulesNavItem.Visibility = hardwareVisibility
        HardwarePhysicalDisksNavItem.Visibility = hardwareVisibility
        HardwareDisksNavItem.Visibility = hardwareVisibility
        HardwareNetworkNavItem.Visibility = hardwareVisibility
        HardwareVideoCardsNavItem.Visibility = hardwareVisibility
        HardwareMonitorsNavItem.Visibility = hardwareVisibility
        HardwarePrintersNavItem.Visibility = hardwareVisibility
        HardwareBatteryNavItem.Visibility = hardwareVisibility
        HardwareSecurityNavItem.Visibility = hardwareVisibility
        HardwareDriverWarningsNavItem.Visibility = hardwareVisibility
        HardwareMetadataNavItem.Visibility = hardwareVisibility
    End Sub

    Private Sub ScrollToSection(sectionKey As String)
        Dim target = GetSectionElement(sectionKey)
        ' Tags starting with "Hardware:" scroll the hardware page. Every other tag, including
        ' Summary sub-items, uses the summary scroll viewer.
        Dim scrollViewer = If(sectionKey.StartsWith("Hardware:", StringComparison.OrdinalIgnoreCase), HardwareScrollViewer, SummaryScrollViewer)
        If target Is Nothing OrElse scrollViewer Is Nothing Then
            Return
        End If

        Try
            _isScrollingToSection = True
            ' The transform gives the section's top relative to the viewport, and adding the
            ' current offset turns that into a content offset, less an 8-pixel margin. For
            ' example, an offset of 300 with Y 120 gives 412, and Y -250 gives 42. The result is
            ' clamped at 0 so the offset can never go negative.
            Dim position = target.TransformToAncestor(scrollViewer).Transform(New Point(0, 0))
            scrollViewer.ScrollToVerticalOffset(Math.Max(0, scrollViewer.VerticalOffset + position.Y - 8))
            PulseSectionHeader(target)
        Catch ex As InvalidOperationException
        Finally
            ' The flag was set before scrolling. FinishSectionScroll is queued from Finally, so it
            ' runs on the dispatcher after this handler returns, whether or not the transform
            ' succeeded.
            Dispatcher.BeginInvoke(New Action(AddressOf FinishSectionScroll))
        End Try
    End Sub

    Private Sub PulseSectionHeader(section As FrameworkElement)
        If section Is Nothing Then
            Return
        End If

        PulseElement(FindSectionHeader(section))
    End Sub

    ''' <summary>
    ''' Searches depth-first in child order and returns the first TextBlock whose text is not blank.
    ''' For a section holding a Grid whose first child is a titled TextBlock, that title is returned
    ''' even when later siblings contain other text. The method returns Nothing when no such
    ''' TextBlock exists.
    ''' </summary>
    Private Shared Function FindSectionHeader(root As DependencyObject) As TextBlock
        If root Is Nothing Then
            Return Nothing
        End If

        For index = 0 To VisualTreeHelper.GetChildrenCount(root) - 1
            Dim child = VisualTreeHelper.GetChild(root, index)
            Dim textBlock = TryCast(child, TextBlock)
            If textBlock IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(textBlock.Text) Then
                Return textBlock
            End If

            Dim nested = FindSectionHeader(child)
            If nested IsNot Nothing Then
                Return nested
            End If
        Next

        Return Nothing
    End Function

End Class
End Namespace
