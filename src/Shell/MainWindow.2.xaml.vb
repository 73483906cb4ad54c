Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Security
Imports System.Threading

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Constants
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Win32 WM_MOUSEHWHEEL, the horizontal (tilt) wheel message. WPF raises no routed event
        ''' for it, so it can only be seen through a message hook on the window's HwndSource, such
        ''' as _mainWindowHwndSource below.
        ''' </summary>
        Private Const WmMouseHorizontalWheel As Integer = &H20E
        ''' <summary>
        ''' WPF sizes are device-independent units of 1/96 inch. This 250 is 250 physical pixels at
        ''' 100% display scaling and 375 at 150%. The same holds for every Double width and height
        ''' declared here.
        ''' </summary>
        Private Const DefaultScopeWidth As Double = 250
        Private Const DefaultConsoleHeight As Double = 260
        ''' <summary>
        ''' Each kind of background work has its own limit. Package imports allow 2 at once, while
        ''' cache uploads and file sends allow 4 each.
        ''' </summary>
        Private Const MaxLocalBackgroundCacheUploads As Integer = 4
        Private Const MaxLocalBackgroundFileSends As Integer = 4
        Private Const MaxLocalBackgroundPackageImports As Integer = 2
        ''' <summary>
        ''' System view keys are plain string identifiers. Changing a value changes what the view is
        ''' known as wherever the string is compared, so keep the values stable.
        ''' </summary>
        Private Const SystemViewAllDevices As String = "AllDevices"
        Private Const SystemViewOnline As String = "Online"
        Private Const SystemViewWatched As String = "Watched"
        Private Const SystemViewPendingApproval As String = "PendingApproval"
        Private Const SystemViewOffline As String = "Offline"
        Private Const SystemViewUngrouped As String = "Ungrouped"
        ''' <summary>
        ''' "Online" and "Offline" here have the same text as the system view keys above but form a
        ''' separate set. Keeping separate constants lets one group change without the other.
        ''' </summary>
        Private Const WatchedFilterOnline As String = "Online"
        Private Const WatchedFilterOffline As String = "Offline"
        Private Const WatchedFilterAll As String = "All"
        Private Const MonitorSparklineHistoryLimit As Integer = 60
        Private Const MonitorHistoryLoadConcurrency As Integer = 4
        ''' <summary>
        ''' Permission names are identifiers, so keep each value exactly as written. The Settings
        ''' names use a dotted PascalCase style, while the audit and remote-execute names below are
        ''' lowercase with underscores. Do not normalise one style into the other. Each settings
        ''' area has its own View and Manage pair.
        ''' </summary>
        Private Const SettingsViewPermission As String = "Settings.View"
        Private Const SettingsManagePermission As String = "Settings.Manage"
        Private Const SettingsServerViewPermission As String = "Settings.Server.View"
        Private Const SettingsServerManagePermission As String = "Settings.Server.Manage"
        Private Const SettingsStudioViewPermission As String = "Settings.Studio.View"
        Private Const SettingsStudioManagePermission As String = "Settings.Studio.Manage"
        Private Const SettingsClientViewPermission As String = "Settings.Client.View"
        Private Const SettingsClientManagePermission As String = "Settings.Client.Manage"
        Private Const SettingsAgentViewPermission As String = "Settings.Agent.View"
        Private Const SettingsAgentManagePermission As String = "Settings.Agent.Manage"
        Private Const SettingsDiagnosticsViewPermission As String = "Settings.Diagnostics.View"
        Private Const SettingsDiagnosticsManagePermission As String = "Settings.Diagnostics.Manage"
        ''' <summary>
        ''' Remote execution is split by kind (command or script) and by target (single device or
        ''' group). Each combination has its own name, and the legacy command name sits beside them
        ''' as a fifth.
        ''' </summary>
        Private Const AuditViewPermission As String = "device.audit_log.view"
        Private Const RemoteExecuteLegacyCommandPermission As String = "device.remote_command.cmd"
        Private Const RemoteExecuteCommandDevicePermission As String = "remote_execute.command.device"
        Private Const RemoteExecuteCommandGroupPermission As String = "remote_execute.command.group"
        Private Const RemoteExecuteScriptDevicePermission As String = "remote_execute.script.device"
        Private Const RemoteExecuteScriptGroupPermission As String = "remote_execute.script.group"
        ''' <summary>
        ''' Auto-refresh periods in seconds. Monitors refresh every 15 s, which is 4 times a minute.
        ''' The dashboard refreshes every 30 s, which is 2 times a minute.
        ''' </summary>
        Private Const MonitorAutoRefreshIntervalSeconds As Integer = 15
        Private Const DashboardAutoRefreshIntervalSeconds As Integer = 30
        ''' <summary>
        ''' Dashboard cards are known by these camelCase strings. Renaming a value turns it into a
        ''' different card key.
        ''' </summary>
        Private Const DashboardCardEstateHealth As String = "estateHealth"
        Private Const DashboardCardMonitorHealth As String = "monitorHealth"
        Private Const DashboardCardAlertsSummary As String = "alertsSummary"
        Private Const DashboardCardTaskActivity As String = "taskActivity"
        Private Const DashboardCardInventoryFreshness As String = "inventoryFreshness"
        Private Const DashboardCardWatchedObjects As String = "watchedObjects"
        Private Const DashboardCardScanSummary As String = "scanSummary"
        Private Const DashboardCardSecurityPosture As String = "securityPosture"
        ''' <summary>
        ''' This is a rail name, not a dashboard card key, even though it sits among them.
        ''' </summary>
        Private Const MonitorRailName As String = "Monitoring"
        Private Const DashboardCardOperatingSystems As String = "operatingSystems"
        Private Const DashboardCardWindowsVersions As String = "windowsVersions"
        Private Const DashboardCardWindowsBuilds As String = "windowsBuilds"
        Private Const DashboardCardCpuModels As String = "cpuModels"
        Private Const DashboardCardRamDistribution As String = "ramDistribution"
        Private Const DashboardCardDiskFreeSpace As String = "diskFreeSpace"
        Private Const DashboardCardDeviceManufacturers As String = "deviceManufacturers"
        Private Const DashboardCardDeviceModels As String = "deviceModels"
        Private Const MonitorResumeFollowUpRefreshDelaySeconds As Integer = 7
        Private Const NotificationsCollapsedWidth As Double = 44
        Private Const ScopeSplitterWidth As Double = 16
        Private Const SectionGapSize As Double = 18
        ''' <summary>
        ''' Scan results wait on _pendingScanResults until they are moved into the bound collection.
        ''' At 64 per flush, a backlog of 1,000 results takes 16 flushes: 15 full batches plus one
        ''' of 40.
        ''' </summary>
        Private Const ScanResultFlushBatchSize As Integer = 64
        Private Const ThemeDisabledDuringScanToolTip As String = "Theme changes are disabled while a network scan is running."
        ''' <summary>
        ''' Default sizes for the floating console and floating active-tasks windows, in
        ''' device-independent units.
        ''' </summary>
        Private Const DefaultFloatingConsoleWidth As Double = 720
        Private Const DefaultFloatingConsoleHeight As Double = 380
        Private Const DefaultFloatingActiveTasksWidth As Double = 760
        Private Const DefaultFloatingActiveTasksHeight As Double = 360
        ''' <summary>
        ''' ReadOnly fixes these collection instances for the window's lifetime. Views and bindings
        ''' stay attached to these exact instances, so contents are cleared and refilled rather than
        ''' the collections being replaced. By default, a bound ObservableCollection is changed on
        ''' the UI thread in WPF.
        ''' </summary>
        Private ReadOnly _devices As ObservableCollection(Of StudioDevice)
        Private ReadOnly _watchedUsers As List(Of WatchedUserDto)
        Private ReadOnly _scopes As ObservableCollection(Of ScopeItem)
        Private ReadOnly _customGroupSummaries As List(Of GroupSummaryDto)
        ''' <summary>
        ''' A HashSet ignores duplicates. Collapsing a group that is already collapsed changes
        ''' nothing, and removing an id that is not present just returns False.
        ''' </summary>
        Private ReadOnly _collapsedGroupIds As HashSet(Of Guid)
        Private ReadOnly _railItems As ObservableCollection(Of RailItem)
        Private _scanRailItem As RailItem
        Private ReadOnly _activeTasks As ObservableCollection(Of ActiveTaskRow)
        Private ReadOnly _notifications As ObservableCollection(Of NotificationRow)
        Private ReadOnly _packages As ObservableCollection(Of PackageBrowserRow)
        Private ReadOnly _scanResults As ObservableCollection(Of ScanResultRow)
        Private ReadOnly _scanRecentTargets As ObservableCollection(Of String)
        Private ReadOnly _monitorSummaryRows As ObservableCollection(Of MonitorSummaryCard)
        Private ReadOnly _monitorAlertRows As ObservableCollection(Of MonitorAlertRow)
        Private ReadOnly _monitorTargetRows As ObservableCollection(Of MonitorTargetRow)
        Private ReadOnly _dashboardInsightCards As ObservableCollection(Of DashboardInsightCardViewModel)
        Private ReadOnly _dashboardCardOptions As ObservableCollection(Of DashboardCardOptionViewModel)
        Private ReadOnly _securityUsers As ObservableCollection(Of SecurityUserDto)
        Private ReadOnly _securityRoles As ObservableCollection(Of SecurityRoleDto)
        Private ReadOnly _securityPermissions As ObservableCollection(Of SecurityPermissionDto)
        Private ReadOnly _securityUserRows As ObservableCollection(Of SecurityUserRow)
        Private ReadOnly _securityRoleRows As ObservableCollection(Of SecurityRoleRow)
        Private ReadOnly _securityUserRoleRows As ObservableCollection(Of SecurityAssignmentRow)
        Private ReadOnly _securityRolePermissionRows As ObservableCollection(Of SecurityAssignmentRow)
        Private ReadOnly _externalToolRows As ObservableCollection(Of ExternalToolRow)
        Private ReadOnly _hardwareSupportLinkRows As ObservableCollection(Of HardwareSupportLinkRow)
        Private _licensingSettingsControl As LicensingSettingsControl
        ''' <summary>
        ''' Child windows held in these lists stay referenced by this window until removed. A window
        ''' left in a list after it closes is kept alive by that reference.
        ''' </summary>
        Private ReadOnly _deviceWindows As List(Of DeviceWindow)
        Private ReadOnly _packageEditorWindows As List(Of PackageMetadataEditorWindow)
        Private ReadOnly _localPackageEditorWindows As List(Of PackageEditorWindow)
        Private ReadOnly _consolePane As ConsolePaneControl
        Private _deploymentsOverviewControl As DeploymentsOverviewControl
        ''' <summary>
        ''' An ICollectionView is tied to the source it was created over. Filtering and sorting
        ''' apply to the view, not to the underlying collection, so a count taken from the
        ''' collection includes rows the view hides.
        ''' </summary>
        Private ReadOnly _deviceView As ICollectionView
        Private ReadOnly _scopeView As ICollectionView
        Private ReadOnly _activeTaskView As ICollectionView
        Private ReadOnly _activeTaskPaneView As ICollectionView
        Private ReadOnly _monitorView As ICollectionView
        Private ReadOnly _scanResultView As ICollectionView
        Private ReadOnly _dashboardInsightCardsView As ICollectionView
        Private ReadOnly _settingsStore As StudioSettingsStore
        Private ReadOnly _studioServerTrustStore As StudioServerTrustStore
        Private ReadOnly _twoFactorTrustedDeviceStore As StudioTrustedDeviceStore
        Private ReadOnly _trustedServerRows As ObservableCollection(Of TrustedServerRow)
        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _permissions As StudioPermissionService
        Private ReadOnly _scanSubnetService As LocalIpv4SubnetService
        Private ReadOnly _scanTargetParser As ScanTargetParser
        Private ReadOnly _icmpScanner As IcmpLanScanner
        Private ReadOnly _ouiService As OuiManufacturerCacheService
        Private ReadOnly _hostNameLookupService As HostNameLookupService
        Private ReadOnly _knownDeviceMatcher As KnownDeviceScanMatcher
        Private ReadOnly _uploadService As StudioUploadService
        Private ReadOnly _fileSendService As StudioFileSendService
        Private ReadOnly _packageImportService As StudioPackageImportService
        Private ReadOnly _scriptsPanel As ScriptsRepositoryControl
        Private ReadOnly _securityPosturePanel As SecurityPostureOverviewControl
        Private ReadOnly _inventoryPanel As InventoryOverviewControl
        Private ReadOnly _serverFileCacheRows As ObservableCollection(Of ServerFileCacheRow)
        Private _serverFileCacheLoaded As Boolean
        Private _serverFileCacheLoadInProgress As Boolean
        ''' <summary>
        ''' Background work can add and remove entries from any thread without a lock. Count on a
        ''' ConcurrentDictionary is only a snapshot, so reading it, comparing with a Max constant
        ''' and then adding is not one atomic step.
        ''' </summary>
        Private ReadOnly _activeCacheUploads As ConcurrentDictionary(Of Guid, Task)
        Private ReadOnly _activeFileSends As ConcurrentDictionary(Of Guid, Task)
        Private ReadOnly _activePackageImports As ConcurrentDictionary(Of Guid, Task)
        Private ReadOnly _packageSummaries As List(Of PackageSummaryDto)
        Private ReadOnly _draftPackageSummaries As List(Of PackageDraftSummary)
        Private ReadOnly _packageExpansionByProduct As Dictionary(Of String, Boolean)
        Private _serverPackageSectionExpanded As Boolean
        Private _draftPackageSectionExpanded As Boolean
        ''' <summary>
        ''' DataGridColumn is a DependencyObject, whose equality is by reference. A lookup succeeds
        ''' only for the same column instance, so a column that is rebuilt needs a new entry.
        ''' </summary>
        Private ReadOnly _deviceGridColumnKeys As Dictionary(Of DataGridColumn, String)
        ''' <summary>
        ''' One source serves the window's whole lifetime. A CancellationTokenSource cannot be reset
        ''' after Cancel, so once it is cancelled every token taken from it stays cancelled.
        ''' </summary>
        Private ReadOnly _connectionCancellation As CancellationTokenSource
        ''' <summary>
        ''' A SemaphoreSlim can be awaited. A SyncLock cannot contain an Await, so it could not hold
        ''' across the asynchronous steps of a login.
        ''' </summary>
        Private ReadOnly _loginSemaphore As SemaphoreSlim
        ''' <summary>
        ''' These sources are not ReadOnly and are replaced from run to run. The field may be
        ''' Nothing, or may point at a source that has already been cancelled, so read it once into
        ''' a local before use.
        ''' </summary>
        Private _autoRefreshCancellation As CancellationTokenSource
        Private _autoRefreshTask As Task
        Private _asyncNotificationCancellation As CancellationTokenSource
        Private _asyncNotificationTask As Task
        ''' <summary>
        ''' This stays Nothing until the window handle exists. An HwndSource for a WPF window is
        ''' only available once its handle has been created.
        ''' </summary>
        Private _mainWindowHwndSource As HwndSource
        ''' <summary>
        ''' Reads and writes of a 64-bit Long are not guaranteed atomic in a 32-bit process. If this
        ''' field or _loginAttemptSequence is touched off the UI thread, use Interlocked for access.
        ''' </summary>
        Private _lastAsyncNotificationSequence As Long
        Private _connectionState As StudioAdminConnectionState
        Private _latestServerStatus As ServerStatusResponseDto
        Private _latestLicenceSummary As LicenceSummaryDto
        Private _devicesLoadedFromServer As Boolean
        Private _autoLoginAttempted As Boolean
        Private _manualLogoutRequested As Boolean
        Private _loginGateOpen As Boolean
        Private _isClosing As Boolean
        Private _closeAnywayWithActiveUploads As Boolean
        Private _isRefreshing As Boolean
        Private _activeTasksLoadedFromServer As Boolean
        Private _isConsoleCommandRunning As Boolean
        Private _monitorLoadedFromServer As Boolean
        Private _isLoadingMonitor As Boolean
        Private _isLoadingDashboard As Boolean
        Private _dashboardHardwareCoverageAvailable As Boolean
        Private _dashboardSoftwareCoverageAvailable As Boolean
        Private _monitorEditorOpenCount As Integer
        Private _monitorAutoRefreshFailureShown As Boolean
        Private _monitorSortKey As String
        Private _monitorSortAscending As Boolean
        Private _consoleConnectionLossShown As Boolean
        Private _consoleBannerShown As Boolean
        Private _lastLoginFailureWasConnectionUnavailable As Boolean
        Private _lastLoginFailureWasLocalRuntimeDependency As Boolean
        Private _lastLoginFailureUserMessage As String
        Private _pendingTwoFactorLoginResult As AdminConnectionResult
        Private _loginAttemptSequence As Long
        Private _serverEndpointText As String
        Private _watchedScopeDisplayName As String
        Private _watchedObjectsFilter As String
        Private _selectedSettingsArea As String
        Private _isNotificationsExpanded As Boolean
        ''' <summary>
        ''' Double fields start at 0. A width restored from here before it is ever assigned would
        ''' leave the column with no visible width.
        ''' </summary>
        Private _previousNotificationsWidth As Double
        Private _notificationsSplitterDragInProgress As Boolean
        Private _selectedScope As ScopeItem
        Private _pendingStartupDeviceScope As ScopeItem
        Private _isScopeExpanded As Boolean
        Private _previousScopeWidth As Double
        Private _themeMode As String
        Private _isUpdatingThemeModeButtons As Boolean
        Private _maximizeMainWindowAfterRestore As Boolean
        ''' <summary>
        ''' There are three dock states: the current one, the preferred one and the last docked one.
        ''' Each answers a different question when the console floats, collapses or returns.
        ''' </summary>
        Private _consoleState As ConsoleDockState
        Private _preferredConsoleState As ConsoleDockState
        Private _previousDockedState As ConsoleDockState
        Private _floatingConsoleWindow As ConsoleFloatingWindow
        Private _activeTasksCollapsed As Boolean
        Private _floatingActiveTasksWindow As Window
        Private ReadOnly _activeTaskDetailWindows As Dictionary(Of String, ActiveTaskDetailWindow)
        Private _activeTasksTemporarilyMinimizedForTasks As Boolean
        Private _activeTasksStateBeforeTasksModule As String
        ''' <summary>
        ''' A DispatcherTimer ticks on the UI thread. Tick handlers can therefore update bound
        ''' collections directly, but a slow handler stalls the UI. These timers are Nothing until
        ''' created, and a running DispatcherTimer stays referenced by its dispatcher until it is
        ''' stopped.
        ''' </summary>
        Private _deviceGridScrollbarRestoreTimer As DispatcherTimer
        Private _activeTasksLiveRefreshTimer As DispatcherTimer
        Private _monitorAutoRefreshTimer As DispatcherTimer
        Private _dashboardAutoRefreshTimer As DispatcherTimer
        Private _scanUiFlushTimer As DispatcherTimer
        Private _scopeSplitterDragInProgress As Boolean
        Private _activeTasksRefreshInFlight As Boolean
        Private _activeTasksRefreshPending As Boolean
        Private _isUpdatingActiveTaskFilter As Boolean
        Private _activeTaskTypeSearchText As String
        ''' <summary>
        ''' A DateTimeOffset field starts as DateTimeOffset.MinValue. Any elapsed-time check against
        ''' it before the first assignment sees a very long interval.
        ''' </summary>
        Private _activeTaskTypeSearchUtc As DateTimeOffset
        Private _packagesLoadedFromServer As Boolean
        Private _isLoadingPackages As Boolean
        Private _isLoadingPackageDetails As Boolean
        Private _isLoadingNotificationSettings As Boolean
        Private _isLoadingSettingsDiagnostics As Boolean
        Private _isLoadingServerSettingsMetadata As Boolean
        Private _isLoadingServerStartupConfig As Boolean
        Private _loadedServerStartupConfigHash As String
        Private _loadedServerStartupConfigPath As String
        Private _isLoadingStudioSettingsControls As Boolean
        Private _canViewExternalTools As Boolean
        Private _canManageOwnExternalTools As Boolean
        Private _canManageGlobalExternalTools As Boolean
        Private _pendingActiveTasksContextMenuGrid As DataGrid
        Private _activeTasksGridContextMenu As ContextMenu
        Private _activeTasksPaneGridContextMenu As ContextMenu
        Private _activeTasksContextMenuWasOpenOnRightClick As Boolean
        Private _activeTasksContextMenuOpenVersion As Integer
        Private _isApplyingDeviceGridColumns As Boolean
        Private _isApplyingDeviceGridSort As Boolean
        Private _isUpdatingRailSelection As Boolean
        Private _isApplyingLicenceComplianceSummary As Boolean
        Private _deviceGridColumnSaveTimer As DispatcherTimer
        Private _pendingApprovalLayoutActive As Boolean
        Private _securityPanel As Grid
        Private _securitySectionLayout As Grid
        Private _securitySectionNavigationList As ListBox
        Private _securitySectionContentHost As ContentControl
        Private _securityUsersGrid As DataGrid
        Private _securityRolesGrid As DataGrid
        Private _securityPermissionsGrid As DataGrid
        Private _securityStatusText As TextBlock
        Private _securityAuditPanel As SecurityAuditPanel
        Private _securityLoaded As Boolean
        Private _isUpdatingSecurityAssignments As Boolean
        Private _normalDeviceGridLayoutSnapshot As DeviceGridLayoutSnapshot
        Private _savedDockLayoutApplied As Boolean
        Private _scanCancellation As CancellationTokenSource
        Private _scanStartInProgress As Boolean
        Private _scanTaskId As String
        ''' <summary>
        ''' Nothing until a scan start time has been recorded. Read it with HasValue rather than
        ''' assuming a value.
        ''' </summary>
        Private _scanStartedAtUtc As DateTimeOffset?
        Private _scanResponsiveCount As Integer
        ''' <summary>
        ''' This is a plain Dictionary, which is not safe for concurrent writers, unlike the
        ''' ConcurrentQueue below it. Touch it from one thread at a time. The key is the address as
        ''' text, so two different spellings of the same address become separate entries.
        ''' </summary>
        Private ReadOnly _scanResultRowsByIp As Dictionary(Of String, ScanResultRow)
        ''' <summary>
        ''' Probes can enqueue results from any thread without locking. The UI side drains the queue
        ''' in chunks of ScanResultFlushBatchSize.
        ''' </summary>
        Private ReadOnly _pendingScanResults As ConcurrentQueue(Of ScanProbeResult)
        ''' <summary>
        ''' This lock guards the progress fields that follow it. Update target text, done, total and
        ''' the dirty flag together under the lock, so a reader never pairs a done count from one
        ''' moment with a total from another.
        ''' </summary>
        Private ReadOnly _scanProgressLock As Object
        Private _scanProgressTargetText As String
        Private _scanProgressDone As Integer
        Private _scanProgressTotal As Integer
        Private _scanProgressDirty As Boolean
        Private _scanKnownDeviceIndex As KnownDeviceScanIndex
        Private ReadOnly _hostNameLookupTasks As ConcurrentDictionary(Of String, Task)
        ''' <summary>
        ''' Not ReadOnly, so this semaphore may be replaced between scans. Code that waits on it
        ''' should keep the instance it waited on and release that same one. Releasing a newer
        ''' instance would raise that instance's count instead.
        ''' </summary>
        Private _hostNameLookupSemaphore As SemaphoreSlim
        Private _hostNameLookupEnabled As Boolean
        ''' <summary>
        ''' Timeout in milliseconds, held as an Integer. It defaults to 0 until set.
        ''' </summary>
        Private _hostNameLookupTimeoutMilliseconds As Integer
        Private _isRefreshingOui As Boolean
        ''' <summary>
        ''' These fields save the scope pane's expansion and widths. Hiding the pane for a
        ''' full-width module can then be undone with the same values.
        ''' </summary>
        Private _scopeHiddenForFullWidthModule As Boolean
        Private _scopeExpandedBeforeFullWidthModule As Boolean
        Private _scopeWidthBeforeFullWidthModule As Double
        Private _scopeSplitterWidthBeforeFullWidthModule As Double

        ''' <summary>
        ''' These fields are elements named in the XAML. Assigning a new object to a WithEvents
        ''' field detaches its Handles-clause handlers from the old object and attaches them to the
        ''' new one, so replacing an element also rewires its events.
        ''' </summary>
        Friend WithEvents StudioVersionText As TextBlock
        Friend WithEvents ThemeModeThumb As Border
        Friend WithEvents ThemeDarkButton As RadioButton
        Friend WithEvents ThemeSystemButton As RadioButton
        Friend WithEvents ThemeLightButton As RadioButton
        Friend WithEvents LicenceComplianceBanner As Border
        Friend WithEvents LicenceComplianceBannerText As TextBlock
        Friend WithEvents ScopePaneColumn As ColumnDefinition
        Friend WithEvents ScopeSplitterColumn As ColumnDefinition
        Friend WithEvents NotificationsSplitterColumn As ColumnDefinition
        Friend WithEvents NotificationsPaneColumn As ColumnDefinition
        Friend WithEvents RailList As ListBox
        Friend WithEvents RailOverflowTopIndicator As Border
        Friend WithEvents RailOverflowBottomIndicator As Border
        Friend WithEvents ScopePane As Border
        Friend WithEvents ScopePaneTitleText As TextBlock
        Friend WithEvents ScopePaneSubtitleText As TextBlock
        Friend WithEvents ScopeList As ListBox
        Friend WithEvents CollapsedScopeStrip As Border
        Friend WithEvents ScopeSplitter As GridSplitter
        Friend WithEvents WorkspaceDockGrid As Grid
        Friend WithEvents BottomSplitterRow As RowDefinition
        Friend WithEvents BottomDockRow As RowDefinition
        Friend WithEvents RestoreStripRow As RowDefinition
        Friend WithEvents WorkspaceContentGrid As Grid
        Friend WithEvents WorkspaceHeading As TextBlock
        Friend WithEvents WorkspaceSubheading As TextBlock
        Friend WithEvents DeviceSearchPanel As StackPanel
        Friend WithEvents SearchBox As TextBox
        Friend WithEvents SecurityPostureHeaderPanel As StackPanel
        Friend WithEvents SecurityPostureGeneratedText As TextBlock
        Friend WithEvents SecurityPostureRefreshButton As Button
        Friend WithEvents DashboardPanel As Border
        Friend WithEvents DashboardLastUpdatedText As TextBlock
        Friend WithEvents DashboardCardsButton As Button
        Friend WithEvents DashboardCardsPopup As Popup
        Friend WithEvents DashboardCardPickerItems As ItemsControl
        Friend WithEvents DashboardOperationalCardsPanel As UniformGrid
        Friend WithEvents DashboardEstateCard As Button
        Friend WithEvents DashboardDevicesTotalText As TextBlock
        Friend WithEvents DashboardEstateDonut As Alverix.Studio.Controls.DashboardDonutChart
        Friend WithEvents DashboardDevicesOnlineBar As ProgressBar
        Friend WithEvents DashboardDevicesOnlineText As TextBlock
        Friend WithEvents DashboardDevicesOfflineText As TextBlock
        Friend WithEvents DashboardDevicesUnknownText As TextBlock
        Friend WithEvents DashboardDevicesStaleText As TextBlock
        Friend WithEvents DashboardDevicesRecentText As TextBlock
        Friend WithEvents DashboardMonitorCard As Button
        Friend WithEvents DashboardMonitorsTotalText As TextBlock
        Friend WithEvents DashboardMonitorAvailabilityText As TextBlock
        Friend WithEvents DashboardMonitorDonut As Alverix.Studio.Controls.DashboardDonutChart
        Friend WithEvents DashboardMonitorsHealthyBar As ProgressBar
        Friend WithEvents DashboardMonitorsUpText As TextBlock
        Friend WithEvents DashboardMonitorsWarningText As TextBlock
        Friend WithEvents DashboardMonitorsDownText As TextBlock
        Friend WithEvents DashboardMonitorsPausedText As TextBlock
        Friend WithEvents DashboardAlertsCard As Button
        Friend WithEvents DashboardAlertsActiveText As TextBlock
        Friend WithEvents DashboardAlertsCriticalBar As ProgressBar
        Friend WithEvents DashboardAlertsUnackText As TextBlock
        Friend WithEvents DashboardAlertsWarningText As TextBlock
        Friend WithEvents DashboardAlertsDownText As TextBlock
        Friend WithEvents DashboardTasksCard As Button
        Friend WithEvents DashboardTasksRunningText As TextBlock
        Friend WithEvents DashboardTasksSuccessRateText As TextBlock
        Friend WithEvents DashboardTasksSuccessBar As ProgressBar
        Friend WithEvents DashboardTasksPendingText As TextBlock
        Friend WithEvents DashboardTasksSuccessText As TextBlock
        Friend WithEvents DashboardTasksFailedText As TextBlock
        Friend WithEvents DashboardTasksCancelledText As TextBlock
        Friend WithEvents DashboardInventoryCard As Button
        Friend WithEvents DashboardInventoryCoverageText As TextBlock
        Friend WithEvents DashboardInventoryHardwareLabelText As TextBlock
        Friend WithEvents DashboardInventoryHardwareBar As ProgressBar
        Friend WithEvents DashboardInventorySoftwareLabelText As TextBlock
        Friend WithEvents DashboardInventorySoftwareBar As ProgressBar
        Friend WithEvents DashboardInventoryHardwareMissingText As TextBlock
        Friend WithEvents DashboardInventorySoftwareMissingText As TextBlock
        Friend WithEvents DashboardInventoryStaleText As TextBlock
        Friend WithEvents DashboardWatchedObjectsCard As Button
        Friend WithEvents DashboardWatchedDevicesDonut As Alverix.Studio.Controls.DashboardDonutChart
        Friend WithEvents DashboardWatchedDevicesText As TextBlock
        Friend WithEvents DashboardWatchedUsersDonut As Alverix.Studio.Controls.DashboardDonutChart
        Friend WithEvents DashboardWatchedUsersText As TextBlock
        Friend WithEvents DashboardScanCard As Button
        Friend WithEvents DashboardScanPrimaryText As TextBlock
        Friend WithEvents DashboardScanSecondaryText As TextBlock
        Friend WithEvents DashboardSecurityPostureCard As Button
        Friend WithEvents DashboardSecurityPostureStateText As TextBlock
        Friend WithEvents DashboardSecurityPostureSubtext As TextBlock
        Friend WithEvents DashboardSecurityPostureDonut As Alverix.Studio.Controls.DashboardDonutChart
        Friend WithEvents DashboardSecurityPostureCriticalText As TextBlock
        Friend WithEvents DashboardSecurityPostureAtRiskText As TextBlock
        Friend WithEvents DashboardSecurityPostureAttentionText As TextBlock
        Friend WithEvents DashboardSecurityPostureUnknownText As TextBlock
        Friend WithEvents DashboardSecurityPostureHealthyText As TextBlock
        Friend WithEvents DashboardSecurityPostureFindingsText As TextBlock
        Friend WithEvents DashboardSecurityPostureTopIssueText As TextBlock
        Friend WithEvents DashboardEstateInsightsCards As ItemsControl
        Friend WithEvents DashboardUnavailablePanel As Border
        Friend WithEvents DashboardUnavailableTitleText As TextBlock
        Friend WithEvents DashboardUnavailableBodyText As TextBlock
        Friend WithEvents DeviceWorkspacePanel As Border
        Friend WithEvents WatchedObjectsFilterPanel As DockPanel
        Friend WithEvents WatchedObjectsFilterBox As ComboBox
        Friend WithEvents DeviceGrid As DataGrid
        Friend WithEvents DeviceGridRestrictedModeMenuItem As MenuItem
        Friend WithEvents DeviceGridRestrictedModeSeparator As Separator
        Friend WithEvents DeviceGridApproveMenuItem As MenuItem
        Friend WithEvents MonitorAlertsEmptyText As TextBlock
        Friend WithEvents ScanWorkspacePanel As Border
        Friend WithEvents ScanTargetComboBox As ComboBox
        Friend WithEvents ScanProgressBar As ProgressBar
        Friend WithEvents StartScanButton As Button
        Friend WithEvents CancelScanButton As Button
        Friend WithEvents ScanProfileComboBox As ComboBox
        Friend WithEvents ScanMaxConcurrencyBox As TextBox
        Friend WithEvents ScanTimeoutBox As TextBox
        Friend WithEvents HostNameLookupCheckBox As CheckBox
        Friend WithEvents HostNameTimeoutBox As TextBox
        Friend WithEvents RefreshOuiButton As Button
        Friend WithEvents OuiStatusText As TextBlock
        Friend WithEvents OuiRefreshStatusText As TextBlock
        Friend WithEvents ScanResultsGrid As DataGrid
        Friend WithEvents ScanResultsContextMenu As ContextMenu
        Friend WithEvents ScanResultsOpenDeviceMenuItem As MenuItem
        Friend WithEvents ScanResultsExternalToolsSeparator As Separator
        Friend WithEvents ScanIpAddressColumn As DataGridTextColumn
        Friend WithEvents ScanEmptyStateText As TextBlock
        Friend WithEvents BottomSplitter As GridSplitter
        Friend WithEvents BottomDockHost As Grid
        Friend WithEvents ActiveTasksDockPanelRow As RowDefinition
        Friend WithEvents LowerPanelSplitterRow As RowDefinition
        Friend WithEvents ConsoleDockPanelRow As RowDefinition
        Friend WithEvents ActiveTasksDockPanel As Border
        Friend WithEvents ActiveTasksDockBottomButton As Button
        Friend WithEvents ActiveTasksFloatButton As Button
        Friend WithEvents ActiveTasksCollapseButton As Button
        Friend WithEvents ActiveTasksPaneGrid As DataGrid
        Friend WithEvents ActiveTasksPaneEmptyStateText As TextBlock
        Friend WithEvents LowerPanelSplitter As GridSplitter
        Friend WithEvents BottomConsoleHost As ContentControl
        Friend WithEvents RestoreStrip As Border
        Friend WithEvents RestoreConsoleButton As Button
        Friend WithEvents RestoreActiveTasksButton As Button
        Friend WithEvents PackagesPanel As Grid
        Friend WithEvents PackageListSummaryText As TextBlock
        Friend WithEvents PackageList As ListBox
        Friend WithEvents PackageNewMenuItem As MenuItem
        Friend WithEvents PackageImportToServerMenuItem As MenuItem
        Friend WithEvents PackageImportAsDraftMenuItem As MenuItem
        Friend WithEvents PackageEditMetadataMenuItem As MenuItem
        Friend WithEvents PackageEditAsDraftMenuItem As MenuItem
        Friend WithEvents PackageExportMenuItem As MenuItem
        Friend WithEvents PackageApprovalSeparator As Separator
        Friend WithEvents PackageApproveVersionMenuItem As MenuItem
        Friend WithEvents PackageRetireVersionMenuItem As MenuItem
        Friend WithEvents PackageBlockVersionMenuItem As MenuItem
        Friend WithEvents PackageImportVersionMenuItem As MenuItem
        Friend WithEvents PackageDeleteVersionMenuItem As MenuItem
        Friend WithEvents PackageRenameProductMenuItem As MenuItem
        Friend WithEvents PackageDeleteProductMenuItem As MenuItem
        Friend WithEvents PackageOpenDraftMenuItem As MenuItem
        Friend WithEvents PackageDeleteDraftMenuItem As MenuItem
        Friend WithEvents PackageContextSeparator As Separator
        Friend WithEvents PackageRefreshMenuItem As MenuItem
        Friend WithEvents PackageListEmptyStateText As TextBlock
        Friend WithEvents PackageDetailsHeading As TextBlock
        Friend WithEvents PackageDetailsSubheading As TextBlock
        Friend WithEvents PackageIdText As TextBlock
        Friend WithEvents PackageVersionText As TextBlock
        Friend WithEvents PackageNameText As TextBlock
        Friend WithEvents PackagePublisherText As TextBlock
        Friend WithEvents PackageTypeText As TextBlock
        Friend WithEvents PackageArchitectureText As TextBlock
        Friend WithEvents PackageApprovalStateText As TextBlock
        Friend WithEvents PackageDeployableText As TextBlock
        Friend WithEvents PackageLatestApprovedText As TextBlock
        Friend WithEvents PackageCreatedText As TextBlock
        Friend WithEvents PackageUpdatedText As TextBlock
        Friend WithEvents PackageDescriptionText As TextBlock
        Friend WithEvents PackageInstallCommandText As TextBlock
        Friend WithEvents PackageInstallExitCodesText As TextBlock
        Friend WithEvents PackageUninstallCommandText As TextBlock
        Friend WithEvents PackageUninstallExitCodesText As TextBlock
        Friend WithEvents PackageDetectionText As TextBox
        Friend WithEvents PackageRebootText As TextBox
        Friend WithEvents PackageDeliveryText As TextBox
        Friend WithEvents PackageDependenciesText As TextBox
        Friend WithEvents PackageStatusText As TextBlock
        Friend WithEvents PackageProgressOverlay As Grid
        Friend WithEvents PackageProgressTitleText As TextBlock
        Friend WithEvents PackageProgressMessageText As TextBlock
        Friend WithEvents PackageProgressBar As ProgressBar
        Friend WithEvents DeploymentsPanel As Grid
        Friend WithEvents DeploymentsOverviewHost As ContentControl
        Friend WithEvents SettingsPanel As Grid
        Friend WithEvents SettingsAreaList As ListBox
        Friend WithEvents SettingsServerAreaItem As ListBoxItem
        Friend WithEvents SettingsMyAccountAreaItem As ListBoxItem
        Friend WithEvents SettingsSecurityAccessAreaItem As ListBoxItem
        Friend WithEvents SettingsStudioAreaItem As ListBoxItem
        Friend WithEvents SettingsLicensingAreaItem As ListBoxItem
        Friend WithEvents SettingsExternalToolsAreaItem As ListBoxItem
        Friend WithEvents SettingsHardwareSupportLinksAreaItem As ListBoxItem
        Friend WithEvents SettingsClientAreaItem As ListBoxItem
        Friend WithEvents SettingsAgentAreaItem As ListBoxItem
        Friend WithEvents SettingsNoAccessPage As Grid
        Friend WithEvents SettingsMyAccountPage As Grid
        Friend WithEvents MyAccountSummaryText As TextBlock
        Friend WithEvents MyAccountChangePasswordButton As Button
        Friend WithEvents MyAccountTwoFactorStatusText As TextBlock
        Friend WithEvents MyAccountTwoFactorEnrolledText As TextBlock
        Friend WithEvents MyAccountTwoFactorLastVerifiedText As TextBlock
        Friend WithEvents MyAccountTwoFactorRecoveryCountText As TextBlock
        Friend WithEvents MyAccountTwoFactorTrustedDevicesText As TextBlock
        Friend WithEvents MyAccountTwoFactorEnableButton As Button
        Friend WithEvents MyAccountTwoFactorRegenerateCodesButton As Button
        Friend WithEvents MyAccountTwoFactorForgetTrustedDevicesButton As Button
        Friend WithEvents MyAccountRecoveryCodesPanel As Border
        Friend WithEvents MyAccountRecoveryCodesBox As TextBox
        Friend WithEvents MyAccountRecoveryCodesSavedCheckBox As CheckBox
        Friend WithEvents MyAccountCopyRecoveryCodesButton As Button
        Friend WithEvents MyAccountDismissRecoveryCodesButton As Button
        Friend WithEvents MyAccountLogoutButton As Button
        Friend WithEvents MyAccountStatusText As TextBlock
        Friend WithEvents SettingsSecurityAccessPage As Grid
        Friend WithEvents SettingsSecurityAccessContentHost As ContentControl
        Friend WithEvents SettingsLicensingPage As Grid
        Friend WithEvents SettingsLicensingContentHost As ContentControl
        Friend WithEvents SettingsServerPage As Grid
        Friend WithEvents SettingsServerSectionList As ListBox
        Friend WithEvents ServerFileCacheManagementNavItem As ListBoxItem
        Friend WithEvents SettingsServerContentScrollViewer As ScrollViewer
        Friend WithEvents SettingsReloadButton As Button
        Friend WithEvents SettingsSaveServerConfigButton As Button
        Friend WithEvents SettingsApplyServerSettingsButton As Button
        Friend WithEvents ServerStartupCopyPathButton As Button
        Friend WithEvents ServerStartupCopyAllButton As Button
        Friend WithEvents SettingsSaveButton As Button
        Friend WithEvents ServerConfigSettingsStatusText As TextBlock
        Friend WithEvents ServerStartupConfigSection As Border
        Friend WithEvents ServerStartupConfigPathText As TextBlock
        Friend WithEvents ServerStartupConfigModifiedText As TextBlock
        Friend WithEvents ServerStartupConfigSizeText As TextBlock
        Friend WithEvents ServerStartupConfigHashText As TextBlock
        Friend WithEvents ServerStartupConfigLineNumbersTextBox As TextBox
        Friend WithEvents ServerStartupConfigTextBox As TextBox
        Friend WithEvents ServerStartupConfigEditorStatusText As TextBlock
        Friend WithEvents ServerFileCacheManagementSection As Border
        Friend WithEvents ServerFileCacheRefreshButton As Button
        Friend WithEvents ServerFileCacheUploadButton As Button
        Friend WithEvents ServerFileCacheDeleteButton As Button
        Friend WithEvents ServerFileCacheCopyHashButton As Button
        Friend WithEvents ServerFileCacheGrid As DataGrid
        Friend WithEvents ServerFileCacheDetailsTextBox As TextBox
        Friend WithEvents ServerFileCacheStatusText As TextBlock
        Friend WithEvents ServerNotificationsSection As Border
        Friend WithEvents WatchedNotificationsEnabledCheckBox As CheckBox
        Friend WithEvents WatchedNotifyInStudioCheckBox As CheckBox
        Friend WithEvents WatchedPopupEnabledCheckBox As CheckBox
        Friend WithEvents TransferNotificationsEnabledCheckBox As CheckBox
        Friend WithEvents PackageNotificationsEnabledCheckBox As CheckBox
        Friend WithEvents SettingsStatusText As TextBlock
        Friend WithEvents ServerTrustedServersSection As Border
        ''' <summary>
        ''' The Hidden-suffixed trusted-server grid, button and status text are separate elements
        ''' from the trusted-server controls in the Studio settings section. Updating one set does
        ''' not update the other.
        ''' </summary>
        Friend WithEvents StudioTrustedServersGridHidden As DataGrid
        Friend WithEvents RemoveTrustedServerButtonHidden As Button
        Friend WithEvents TrustedServersStatusTextHidden As TextBlock
        Friend WithEvents ServerNetworkSection As Border
        Friend WithEvents SettingsNetworkDiagnosticsItems As ItemsControl
        Friend WithEvents SettingsNetworkMetadataItems As ItemsControl
        Friend WithEvents ServerDeviceStateSection As Border
        Friend WithEvents ServerStatusMonitorIntervalTextBox As TextBox
        Friend WithEvents ServerTimedOutAfterTextBox As TextBox
        Friend WithEvents ServerLostAfterTextBox As TextBox
        Friend WithEvents SettingsDeviceStateMetadataItems As ItemsControl
        Friend WithEvents ServerWakeSection As Border
        Friend WithEvents ServerWakeBroadcastAddressTextBox As TextBox
        Friend WithEvents ServerWakePortTextBox As TextBox
        Friend WithEvents ServerWakeFollowUpTextBox As TextBox
        Friend WithEvents SettingsWakeMetadataItems As ItemsControl
        Friend WithEvents ServerAuditSection As Border
        Friend WithEvents SettingsAuditDiagnosticsItems As ItemsControl
        Friend WithEvents ServerAuditModeComboBox As ComboBox
        Friend WithEvents ServerAuditRetentionDaysTextBox As TextBox
        Friend WithEvents ServerAuditRequireReasonCheckBox As CheckBox
        Friend WithEvents ServerAuditMinimumReasonLengthTextBox As TextBox
        Friend WithEvents SettingsAuditMetadataItems As ItemsControl
        Friend WithEvents ServerAuthSection As Border
        Friend WithEvents ServerTwoFactorModeComboBox As ComboBox
        Friend WithEvents SettingsAuthMetadataItems As ItemsControl
        Friend WithEvents ServerFileCacheSection As Border
        Friend WithEvents SettingsStorageDiagnosticsItems As ItemsControl
        Friend WithEvents SettingsFileCacheMetadataItems As ItemsControl
        Friend WithEvents ServerTasksSection As Border
        Friend WithEvents SettingsTasksMetadataItems As ItemsControl
        Friend WithEvents ServerPackagePolicySection As Border
        Friend WithEvents ServerPackagePolicyAutoEnforcementEnabledCheckBox As CheckBox
        Friend WithEvents ServerPackagePolicyAutoEnforcementIntervalTextBox As TextBox
        Friend WithEvents ServerPackagePolicyAutoEnforcementOnlineCheckBox As CheckBox
        Friend WithEvents ServerPackagePolicyAutoEnforcementMaxTasksTextBox As TextBox
        Friend WithEvents SettingsPackagePolicyMetadataItems As ItemsControl
        Friend WithEvents ServerUploadsSection As Border
        Friend WithEvents SettingsUploadsMetadataItems As ItemsControl
        Friend WithEvents ServerTransfersSection As Border
        Friend WithEvents SettingsTransfersMetadataItems As ItemsControl
        Friend WithEvents ServerStartupSection As Border
        Friend WithEvents SettingsStartupDiagnosticsItems As ItemsControl
        Friend WithEvents ServerDiagnosticsSection As Border
        Friend WithEvents SettingsServerPathDiagnosticsItems As ItemsControl
        Friend WithEvents SettingsCertificateDiagnosticsItems As ItemsControl
        Friend WithEvents SettingsStudioPage As Grid
        Friend WithEvents SettingsStudioSectionList As ListBox
        Friend WithEvents SettingsStudioContentScrollViewer As ScrollViewer
        Friend WithEvents StudioSettingsSaveButton As Button
        Friend WithEvents StudioAppearanceSection As Border
        Friend WithEvents StudioThemeModeComboBox As ComboBox
        Friend WithEvents StudioConnectionSection As Border
        Friend WithEvents StudioServerHostTextBox As TextBox
        Friend WithEvents StudioAdminPortTextBox As TextBox
        Friend WithEvents StudioLastUsernameText As TextBlock
        Friend WithEvents StudioRememberCredentialsCheckBox As CheckBox
        Friend WithEvents LogoutButton As Button
        Friend WithEvents StudioRefreshSection As Border
        Friend WithEvents StudioAutoRefreshEnabledCheckBox As CheckBox
        Friend WithEvents StudioAutoRefreshIntervalTextBox As TextBox
        Friend WithEvents StudioConsoleSection As Border
        Friend WithEvents StudioConsoleAutocompleteCheckBox As CheckBox
        Friend WithEvents StudioConsoleHelpHintsCheckBox As CheckBox
        Friend WithEvents StudioConsoleHelpHintDelayTextBox As TextBox
        Friend WithEvents StudioTrustedServersSection As Border
        Friend WithEvents StudioTrustedServersGrid As DataGrid
        Friend WithEvents RemoveTrustedServerButton As Button
        Friend WithEvents TrustedServersStatusText As TextBlock
        Friend WithEvents StudioDashboardSection As Border
        Friend WithEvents StudioDeviceListSection As Border
        Friend WithEvents StudioScanSection As Border
        Friend WithEvents StudioLayoutSection As Border
        Friend WithEvents StudioDiagnosticsSection As Border
        Friend WithEvents StudioSettingsPathText As TextBlock
        Friend WithEvents StudioSettingsExistsText As TextBlock
        Friend WithEvents StudioSettingsModifiedText As TextBlock
        Friend WithEvents StudioSettingsStatusText As TextBlock
        Friend WithEvents SettingsExternalToolsPage As Grid
        Friend WithEvents SettingsExternalToolsContentScrollViewer As ScrollViewer
        Friend WithEvents ExternalToolsGrid As DataGrid
        Friend WithEvents ExternalToolsAddButton As Button
        Friend WithEvents ExternalToolsEditButton As Button
        Friend WithEvents ExternalToolsRemoveButton As Button
        Friend WithEvents ExternalToolsHideButton As Button
        Friend WithEvents ExternalToolsMoveUpButton As Button
        Friend WithEvents ExternalToolsMoveDownButton As Button
        Friend WithEvents ExternalToolsFavouriteButton As Button
        Friend WithEvents ExternalToolsStatusText As TextBlock
        Friend WithEvents SettingsHardwareSupportLinksPage As Grid
        Friend WithEvents SettingsHardwareSupportLinksContentScrollViewer As ScrollViewer
        Friend WithEvents HardwareSupportLinksGrid As DataGrid
        Friend WithEvents HardwareSupportLinksAddButton As Button
        Friend WithEvents HardwareSupportLinksEditButton As Button
        Friend WithEvents HardwareSupportLinksDeleteButton As Button
        Friend WithEvents HardwareSupportLinksEnableButton As Button
        Friend WithEvents HardwareSupportLinksStatusText As TextBlock
        Friend WithEvents SettingsClientPage As Grid
        Friend WithEvents SettingsClientSectionList As ListBox
        Friend WithEvents SettingsClientContentScrollViewer As ScrollViewer
        Friend WithEvents ClientConnectionSection As Border
        Friend WithEvents ClientRemoteDesktopSection As Border
        Friend WithEvents ClientRemoteDesktopDefaultPortTextBox As TextBox
        Friend WithEvents ClientRemoteDesktopSaveButton As Button
        Friend WithEvents ClientRemoteDesktopStatusText As TextBlock
        Friend WithEvents ClientInventorySection As Border
        Friend WithEvents ClientTransferSection As Border
        Friend WithEvents ClientSecuritySection As Border
        Friend WithEvents SettingsAgentPage As Grid
        Friend WithEvents SettingsAgentSectionList As ListBox
        Friend WithEvents SettingsAgentContentScrollViewer As ScrollViewer
        Friend WithEvents AgentPolicySection As Border
        Friend WithEvents GlobalAgentPolicyEffectiveText As TextBlock
        Friend WithEvents GlobalAgentPolicyShowTrayIconComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyAllowTrayExitComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyAllowAgentOpenComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyAllowRemoteViewComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyAllowRemoteControlComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyShowRemoteViewNotificationComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyShowRemoteControlNotificationComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyAllowUserRemoteViewDeclineComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicyAllowUserRemoteControlDeclineComboBox As ComboBox
        Friend WithEvents GlobalAgentPolicySaveButton As Button
        Friend WithEvents GlobalAgentPolicyStatusText As TextBlock
        Friend WithEvents AgentUserExperienceSection As Border
        Friend WithEvents AgentConnectionSection As Border
        Friend WithEvents AgentPathsSection As Border
        Friend WithEvents NotificationsSplitter As GridSplitter
        Friend WithEvents NotificationsPane As Border
        Friend WithEvents NotificationsCollapsedRail As Grid
        Friend WithEvents NotificationsExpandButton As Button
        Friend WithEvents NotificationsCollapsedSummaryText As TextBlock
        Friend WithEvents NotificationsExpandedContent As Grid
        Friend WithEvents NotificationsCollapseButton As Button
        Friend WithEvents NotificationsSummaryText As TextBlock
        Friend WithEvents NotificationsMarkAllReadButton As Button
        Friend WithEvents NotificationsClearAllButton As Button
        Friend WithEvents NotificationsList As ListBox
        Friend WithEvents NotificationsEmptyStateText As TextBlock
        Friend WithEvents ConnectionStatusText As TextBlock
        Friend WithEvents TrayRoleText As TextBlock
        Friend WithEvents TrayUsernameText As TextBlock
        Friend WithEvents TrayUsernameChangePasswordMenuItem As MenuItem
        Friend WithEvents TrayUsernameLogoutMenuItem As MenuItem
        Friend WithEvents StatusText As TextBlock
        Friend WithEvents LoginGateOverlay As Border
        Friend WithEvents LoginGateTitleText As TextBlock
        Friend WithEvents LoginGateMessageText As TextBlock
    End Class
End Namespace
