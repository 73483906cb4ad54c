' Holds the shared constants and per-window state for the main shell window, which its other
' partial class parts read and update. Data shown in the UI lives in ObservableCollection fields,
' which raise change notifications for WPF bindings, while plain List fields hold data that raises
' none. ICollectionView fields, DispatcherTimers, cancellation sources and Task handles are the
' hooks through which refresh and background work are started and stopped. Services and stores
' with initializers are created once per window. In Visual Basic, instance initializers run after
' the base constructor call and before the rest of the constructor body, in declaration order.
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
        ''' The value &amp;H20E matches the Win32 WM_MOUSEHWHEEL message, which carries horizontal
        ''' wheel input and is not turned into a WPF mouse event.
        ''' </summary>
        Private Const WmMouseHorizontalWheel As Integer = &H20E
        ''' <summary>
        ''' These sizes are Double, the type WPF uses for element widths and heights, so they can be
        ''' assigned directly without conversion.
        ''' </summary>
        Private Const DefaultScopeWidth As Double = 250
        Private Const DefaultConsoleHeight As Double = 260
        ''' <summary>
        ''' Three separate caps, so cache uploads, file sends and package imports are counted
        ''' independently; their in-flight work is keyed by Guid in _activeCacheUploads,
        ''' _activeFileSends and _activePackageImports.
        ''' </summary>
        Private Const MaxLocalBackgroundCacheUploads As Integer = 4
        Private Const MaxLocalBackgroundFileSends As Integer = 4
        Private Const MaxLocalBackgroundPackageImports As Integer = 2
        ''' <summary>
        ''' System view keys are plain strings, so a typo in a comparison is not caught by the
        ''' compiler. SystemViewOnline and WatchedFilterOnline both hold "Online" but are separate
        ''' constants, so changing one leaves the other as it is.
        ''' </summary>
        Private Const SystemViewAllDevices As String = "AllDevices"
        Private Const SystemViewOnline As String = "Online"
        Private Const SystemViewWatched As String = "Watched"
        Private Const SystemViewPendingApproval As String = "PendingApproval"
        Private Const SystemViewOffline As String = "Offline"
        Private Const SystemViewUngrouped As String = "Ungrouped"
        ''' <summary>
        ''' Watched-object filter keys; _watchedObjectsFilter is a String that starts as Nothing,
        ''' which matches none of these values.
        ''' </summary>
        Private Const WatchedFilterOnline As String = "Online"
        Private Const WatchedFilterOffline As String = "Offline"
        Private Const WatchedFilterAll As String = "All"
        ''' <summary>
        ''' An Integer count of history points, kept separate from MonitorHistoryLoadConcurrency,
        ''' which is a degree of parallelism rather than a count of samples.
        ''' </summary>
        Private Const MonitorSparklineHistoryLimit As Integer = 60
        Private Const MonitorHistoryLoadConcurrency As Integer = 4
        ''' <summary>
        ''' Settings permissions follow an Area.Sub.View / Area.Sub.Manage pattern, with View and
        ''' Manage as separate strings, so holding one does not imply holding the other unless code
        ''' elsewhere maps them.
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
        ''' These keys use a lowercase, underscore and dot style unlike the Settings keys above;
        ''' each literal must match the permission string exactly as the permission service reports
        ''' it.
        ''' </summary>
        Private Const AuditViewPermission As String = "device.audit_log.view"
        Private Const RemoteExecuteLegacyCommandPermission As String = "device.remote_command.cmd"
        Private Const RemoteExecuteCommandDevicePermission As String = "remote_execute.command.device"
        Private Const RemoteExecuteCommandGroupPermission As String = "remote_execute.command.group"
        Private Const RemoteExecuteScriptDevicePermission As String = "remote_execute.script.device"
        Private Const RemoteExecuteScriptGroupPermission As String = "remote_execute.script.group"
        ''' <summary>
        ''' Intervals are whole seconds as Integer, so converting them to a TimeSpan needs
        ''' TimeSpan.FromSeconds rather than a millisecond constructor.
        ''' </summary>
        Private Const MonitorAutoRefreshIntervalSeconds As Integer = 15
        Private Const DashboardAutoRefreshIntervalSeconds As Integer = 30
        ''' <summary>
        ''' Dashboard card identifiers are camelCase strings; renaming a value changes the key, so
        ''' anything stored under the old string would no longer match.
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
        ''' A rail name placed among the dashboard card identifiers; it is not a card key and has a
        ''' different casing style.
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
        ''' <summary>
        ''' Seconds, like the auto refresh intervals above.
        ''' </summary>
        Private Const MonitorResumeFollowUpRefreshDelaySeconds As Integer = 7
        ''' <summary>
        ''' Layout widths and gaps in WPF units, the same Double type as the default scope and
        ''' console sizes.
        ''' </summary>
        Private Const NotificationsCollapsedWidth As Double = 44
        Private Const ScopeSplitterWidth As Double = 16
        Private Const SectionGapSize As Double = 18
        ''' <summary>
        ''' An Integer batch size; queued items beyond 64 would stay in _pendingScanResults for a
        ''' later flush if a flush takes at most this many.
        ''' </summary>
        Private Const ScanResultFlushBatchSize As Integer = 64
        ''' <summary>
        ''' User-facing tooltip text, kept as a constant so every place that disables theme changes
        ''' during a scan shows the same wording.
        ''' </summary>
        Private Const ThemeDisabledDuringScanToolTip As String = "Theme changes are disabled while a network scan is running."
        ''' <summary>
        ''' Default sizes for floating windows, in the same units as the docked layout constants.
        ''' </summary>
        Private Const DefaultFloatingConsoleWidth As Double = 720
        Private Const DefaultFloatingConsoleHeight As Double = 380
        Private Const DefaultFloatingActiveTasksWidth As Double = 760
        Private Const DefaultFloatingActiveTasksHeight As Double = 360
        ''' <summary>
        ''' ReadOnly on a collection field fixes the instance, not its contents, so items can still
        ''' be added and cleared while bindings keep pointing at the same collection.
        ''' </summary>
        Private ReadOnly _devices As New ObservableCollection(Of StudioDevice)()
        Private ReadOnly _watchedUsers As New List(Of WatchedUserDto)()
        Private ReadOnly _scopes As New ObservableCollection(Of ScopeItem)()
        Private ReadOnly _customGroupSummaries As New List(Of GroupSummaryDto)()
        ''' <summary>
        ''' A HashSet ignores duplicate adds, so marking the same group collapsed twice leaves one
        ''' entry and a single Remove expands it again.
        ''' </summary>
        Private ReadOnly _collapsedGroupIds As New HashSet(Of Guid)()
        Private ReadOnly _railItems As New ObservableCollection(Of RailItem)()
        ''' <summary>
        ''' Unlike the collections around it, this rail item is not ReadOnly and starts as Nothing,
        ''' so code must check it before use.
        ''' </summary>
        Private _scanRailItem As RailItem
        Private ReadOnly _activeTasks As New ObservableCollection(Of ActiveTaskRow)()
        Private ReadOnly _notifications As New ObservableCollection(Of NotificationRow)()
        Private ReadOnly _packages As New ObservableCollection(Of PackageBrowserRow)()
        Private ReadOnly _scanResults As New ObservableCollection(Of ScanResultRow)()
        Private ReadOnly _scanRecentTargets As New ObservableCollection(Of String)()
        Private ReadOnly _monitorSummaryRows As New ObservableCollection(Of MonitorSummaryCard)()
        Private ReadOnly _monitorAlertRows As New ObservableCollection(Of MonitorAlertRow)()
        Private ReadOnly _monitorTargetRows As New ObservableCollection(Of MonitorTargetRow)()
        Private ReadOnly _dashboardInsightCards As New ObservableCollection(Of DashboardInsightCardViewModel)()
        Private ReadOnly _dashboardCardOptions As New ObservableCollection(Of DashboardCardOptionViewModel)()
        Private ReadOnly _securityUsers As New ObservableCollection(Of SecurityUserDto)()
        Private ReadOnly _securityRoles As New ObservableCollection(Of SecurityRoleDto)()
        Private ReadOnly _securityPermissions As New ObservableCollection(Of SecurityPermissionDto)()
        Private ReadOnly _securityUserRows As New ObservableCollection(Of SecurityUserRow)()
        Private ReadOnly _securityRoleRows As New ObservableCollection(Of SecurityRoleRow)()
        Private ReadOnly _securityUserRoleRows As New ObservableCollection(Of SecurityAssignmentRow)()
        Private ReadOnly _securityRolePermissionRows As New ObservableCollection(Of SecurityAssignmentRow)()
        Private ReadOnly _externalToolRows As New ObservableCollection(Of ExternalToolRow)()
        Private ReadOnly _hardwareSupportLinkRows As New ObservableCollection(Of HardwareSupportLinkRow)()
        ''' <summary>
        ''' Controls without ReadOnly, such as this one and _deploymentsOverviewControl, start as
        ''' Nothing and can be created or replaced later, while ReadOnly panels below have no
        ''' initializer and can only be assigned in a constructor of this class.
        ''' </summary>
        Private _licensingSettingsControl As LicensingSettingsControl
        ''' <summary>
        ''' Open child windows are tracked in plain Lists, which raise no change notifications and
        ''' are not synchronized for access from several threads.
        ''' </summary>
        Private ReadOnly _deviceWindows As New List(Of DeviceWindow)()
        Private ReadOnly _packageEditorWindows As New List(Of PackageMetadataEditorWindow)()
        Private ReadOnly _localPackageEditorWindows As New List(Of PackageEditorWindow)()
        Private ReadOnly _consolePane As ConsolePaneControl
        Private _deploymentsOverviewControl As DeploymentsOverviewControl
        ''' <summary>
        ''' Each view has no initializer and is ReadOnly, so it can only be set in a constructor;
        ''' until then it is Nothing.
        ''' </summary>
        Private ReadOnly _deviceView As ICollectionView
        Private ReadOnly _scopeView As ICollectionView
        Private ReadOnly _activeTaskView As ICollectionView
        Private ReadOnly _activeTaskPaneView As ICollectionView
        Private ReadOnly _monitorView As ICollectionView
        Private ReadOnly _scanResultView As ICollectionView
        Private ReadOnly _dashboardInsightCardsView As ICollectionView
        ''' <summary>
        ''' These stores and services are created by field initializers, so they exist before the
        ''' constructor body runs and live as long as the window.
        ''' </summary>
        Private ReadOnly _settingsStore As New StudioSettingsStore()
        Private ReadOnly _studioServerTrustStore As New StudioServerTrustStore()
        Private ReadOnly _twoFactorTrustedDeviceStore As New StudioTrustedDeviceStore()
        Private ReadOnly _trustedServerRows As New ObservableCollection(Of TrustedServerRow)()
        Private ReadOnly _adminConnection As New StudioAdminConnection()
        Private ReadOnly _permissions As New StudioPermissionService()
        Private ReadOnly _scanSubnetService As New LocalIpv4SubnetService()
        Private ReadOnly _scanTargetParser As New ScanTargetParser()
        Private ReadOnly _icmpScanner As New IcmpLanScanner()
        Private ReadOnly _ouiService As New OuiManufacturerCacheService()
        Private ReadOnly _hostNameLookupService As New HostNameLookupService()
        Private ReadOnly _knownDeviceMatcher As New KnownDeviceScanMatcher()
        ''' <summary>
        ''' These services are ReadOnly without initializers, so only a constructor of this class
        ''' can create them.
        ''' </summary>
        Private ReadOnly _uploadService As StudioUploadService
        Private ReadOnly _fileSendService As StudioFileSendService
        Private ReadOnly _packageImportService As StudioPackageImportService
        Private ReadOnly _scriptsPanel As ScriptsRepositoryControl
        Private ReadOnly _securityPosturePanel As SecurityPostureOverviewControl
        Private ReadOnly _inventoryPanel As InventoryOverviewControl
        Private ReadOnly _serverFileCacheRows As New ObservableCollection(Of ServerFileCacheRow)()
        ''' <summary>
        ''' Two flags that start False: one records that the server file cache has loaded, the other
        ''' that a load is in progress.
        ''' </summary>
        Private _serverFileCacheLoaded As Boolean
        Private _serverFileCacheLoadInProgress As Boolean
        ''' <summary>
        ''' ConcurrentDictionary allows adds and removals from several threads without an external
        ''' lock; each maps an operation Guid to its running Task.
        ''' </summary>
        Private ReadOnly _activeCacheUploads As New ConcurrentDictionary(Of Guid, Task)()
        Private ReadOnly _activeFileSends As New ConcurrentDictionary(Of Guid, Task)()
        Private ReadOnly _activePackageImports As New ConcurrentDictionary(Of Guid, Task)()
        Private ReadOnly _packageSummaries As New List(Of PackageSummaryDto)()
        Private ReadOnly _draftPackageSummaries As New List(Of PackageDraftSummary)()
        ''' <summary>
        ''' Keys compare with OrdinalIgnoreCase, so product names differing only in case, such as
        ''' "Agent" and "AGENT", share one expansion flag.
        ''' </summary>
        Private ReadOnly _packageExpansionByProduct As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private _serverPackageSectionExpanded As Boolean
        Private _draftPackageSectionExpanded As Boolean
        ''' <summary>
        ''' DataGridColumn derives from DependencyObject, whose Equals is reference equality, so
        ''' keys are column instances; a rebuilt column with the same header is a new key.
        ''' </summary>
        Private ReadOnly _deviceGridColumnKeys As New Dictionary(Of DataGridColumn, String)()
        ''' <summary>
        ''' ReadOnly and never replaced, so once cancelled this token source stays cancelled for the
        ''' rest of the window's life; a CancellationTokenSource cannot be reset.
        ''' </summary>
        Private ReadOnly _connectionCancellation As New CancellationTokenSource()
        ''' <summary>
        ''' Initial and maximum count of 1 let one holder in at a time; the first wait succeeds at
        ''' once and later callers wait until Release.
        ''' </summary>
        Private ReadOnly _loginSemaphore As SemaphoreSlim = New SemaphoreSlim(1, 1)
        ''' <summary>
        ''' Not ReadOnly, so a new token source and Task can replace the previous ones when a
        ''' refresh loop is started again.
        ''' </summary>
        Private _autoRefreshCancellation As CancellationTokenSource
        Private _autoRefreshTask As Task
        Private _asyncNotificationCancellation As CancellationTokenSource
        Private _asyncNotificationTask As Task
        Private _mainWindowHwndSource As HwndSource
        ''' <summary>
        ''' Long sequence values start at 0 before any notification or login attempt has been seen.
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
        ''' <summary>
        ''' Nothing when no two-factor step is pending; holds the result of a login that still needs
        ''' a second factor.
        ''' </summary>
        Private _pendingTwoFactorLoginResult As AdminConnectionResult
        Private _loginAttemptSequence As Long
        Private _serverEndpointText As String
        Private _watchedScopeDisplayName As String
        Private _watchedObjectsFilter As String
        Private _selectedSettingsArea As String
        Private _isNotificationsExpanded As Boolean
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
        ''' Three console dock states kept apart so the current, preferred and last docked states
        ''' can differ.
        ''' </summary>
        Private _consoleState As ConsoleDockState
        Private _preferredConsoleState As ConsoleDockState
        Private _previousDockedState As ConsoleDockState
        Private _floatingConsoleWindow As ConsoleFloatingWindow
        Private _activeTasksCollapsed As Boolean
        Private _floatingActiveTasksWindow As Window
        ''' <summary>
        ''' Task detail windows are keyed by a string compared with OrdinalIgnoreCase, so two ids
        ''' differing only in case map to the same window.
        ''' </summary>
        Private ReadOnly _activeTaskDetailWindows As Dictionary(Of String, ActiveTaskDetailWindow) = New Dictionary(Of String, ActiveTaskDetailWindow)(StringComparer.OrdinalIgnoreCase)
        Private _activeTasksTemporarilyMinimizedForTasks As Boolean
        Private _activeTasksStateBeforeTasksModule As String
        ''' <summary>
        ''' DispatcherTimer fields start as Nothing; once created, their Tick handlers run on the
        ''' dispatcher thread that owns the timer.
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
        ''' Until assigned this holds the default DateTimeOffset, which equals
        ''' DateTimeOffset.MinValue, so any elapsed-time check against it sees a very large gap.
        ''' </summary>
        Private _activeTaskTypeSearchUtc As DateTimeOffset
        Private _packagesLoadedFromServer As Boolean
        Private _isLoadingPackages As Boolean
        Private _packageDetailsRequest As Integer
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
        ''' Nullable, so Nothing can mark that no scan start time is recorded, unlike the
        ''' non-nullable search time above.
        ''' </summary>
        Private _scanStartedAtUtc As DateTimeOffset?
        Private _scanResponsiveCount As Integer
        ''' <summary>
        ''' OrdinalIgnoreCase keys mean addresses written with upper- or lowercase hex digits map to
        ''' the same result row.
        ''' </summary>
        Private ReadOnly _scanResultRowsByIp As Dictionary(Of String, ScanResultRow) = New Dictionary(Of String, ScanResultRow)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' A ConcurrentQueue lets probe results be added from several threads and taken off later
        ''' in the order they were added.
        ''' </summary>
        Private ReadOnly _pendingScanResults As New ConcurrentQueue(Of ScanProbeResult)()
        ''' <summary>
        ''' A private object with no other role, suitable as a SyncLock target that code outside
        ''' this class cannot lock.
        ''' </summary>
        Private ReadOnly _scanProgressLock As New Object()
        Private _scanProgressTargetText As String
        Private _scanProgressDone As Integer
        Private _scanProgressTotal As Integer
        Private _scanProgressDirty As Boolean
        Private _scanKnownDeviceIndex As KnownDeviceScanIndex
        ''' <summary>
        ''' Lookup tasks keyed case-insensitively, so the same host name in different casing shares
        ''' one entry.
        ''' </summary>
        Private ReadOnly _hostNameLookupTasks As ConcurrentDictionary(Of String, Task) = New ConcurrentDictionary(Of String, Task)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' No initializer, so the semaphore is Nothing until assigned and must be created before
        ''' any wait.
        ''' </summary>
        Private _hostNameLookupSemaphore As SemaphoreSlim
        Private _hostNameLookupEnabled As Boolean
        Private _hostNameLookupTimeoutMilliseconds As Integer
        Private _isRefreshingOui As Boolean
        ''' <summary>
        ''' State recorded when the scope pane is hidden for a full-width module: whether it was
        ''' expanded and its width and splitter width at that time.
        ''' </summary>
        Private _scopeHiddenForFullWidthModule As Boolean
        Private _scopeExpandedBeforeFullWidthModule As Boolean
        Private _scopeWidthBeforeFullWidthModule As Double
        Private _scopeSplitterWidthBeforeFullWidthModule As Double
    End Class
End Namespace
