Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls.RemoteDesktop
Imports Alverix.Studio.Services

Namespace Shell
    <Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Public Class DeviceWindow
        Inherits Window

        ''' <summary>
        ''' This is the Win32 WM_MOUSEHWHEEL (horizontal mouse wheel) message number. Raw window
        ''' messages can only be seen through a native window handle, which is what _hwndSource
        ''' holds.
        ''' </summary>
        Private Const WmMouseHWheel As Integer = &H20E
        ''' <summary>
        ''' This is a width in WPF layout units. It is the same 760 as the narrower software-table
        ''' minimum below, so changing one does not change the other.
        ''' </summary>
        Private Const SummarySingleColumnThreshold As Double = 760.0
        ''' <summary>
        ''' Subtracting the next constant gives the width given to the optional software columns:
        ''' 1100 - 760 = 340.
        ''' </summary>
        Private Const SoftwareTableMinimumWidth As Double = 1100.0
        ''' <summary>
        ''' This minimum pairs with the two flags _showSoftwareInstallLocationColumn and
        ''' _showSoftwareRegistryColumn.
        ''' </summary>
        Private Const SoftwareTableMinimumWidthWithoutOptionalColumns As Double = 760.0
        ''' <summary>
        ''' This caps the number of commands kept in _remoteConsoleHistory. Raising it raises the
        ''' memory held for the window's lifetime.
        ''' </summary>
        Private Const RemoteConsoleMaxHistoryEntries As Integer = 100
        ''' <summary>
        ''' This is a character count, not a byte count. 4096 characters of UTF-16 text take 8192
        ''' bytes in memory.
        ''' </summary>
        Private Const RemoteConsoleMaxHistoryCommandLength As Integer = 4096

        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _permissions As StudioPermissionService
        Private ReadOnly _deviceId As Guid
        Private ReadOnly _initialDeviceName As String
        Private ReadOnly _brandingCatalog As BrandingCatalog
        ''' <summary>
        ''' The *Loading and *InFlight flags are plain Booleans with no locking. They only hold as
        ''' guards if every read and write happens on the UI thread.
        ''' </summary>
        Private _isLoading As Boolean
        Private _hardwareNavigationExpanded As Boolean
        Private _isSelectingNavigationFromScroll As Boolean
        Private _isScrollingToSection As Boolean
        Private _showSoftwareInstallLocationColumn As Boolean
        Private _showSoftwareRegistryColumn As Boolean
        Private _isUpdatingSoftwareHorizontalScroll As Boolean
        Private _hwndSource As System.Windows.Interop.HwndSource
        ''' <summary>
        ''' Each inventory kind keeps two timestamps: when the agent collected the data and when it
        ''' arrived. Nothing means not yet known, so callers must check HasValue before using
        ''' .Value.
        ''' </summary>
        Private _hardwareInventoryCollectedAtUtc As DateTimeOffset?
        Private _hardwareInventoryReceivedAtUtc As DateTimeOffset?
        ''' <summary>
        ''' This is a separate nullable slot from _hardwareInventoryReceivedAtUtc. Setting it does
        ''' not change the received time that is currently shown.
        ''' </summary>
        Private _pendingHardwareInventoryReceivedAtUtc As DateTimeOffset?
        Private _softwareInventoryCollectedAtUtc As DateTimeOffset?
        Private _softwareInventoryReceivedAtUtc As DateTimeOffset?
        ''' <summary>
        ''' Integer, Boolean and reference fields all start as 0, False and Nothing in VB. The
        ''' collections without ReadOnly stay Nothing until assigned, so reading them before load
        ''' has to allow for that.
        ''' </summary>
        Private _inventoryRefreshRequestInProgress As Boolean
        Private _securityPostureLoading As Boolean
        Private _currentManufacturerBrandEntry As BrandingEntry
        Private _currentOperatingSystemBrandEntry As BrandingEntry
        Private _remoteDesktopHost As RemoteDesktopActiveXHost
        ''' <summary>
        ''' Nothing means no per-device override is stored. That is different from an override of 0,
        ''' which HasValue still reports as set.
        ''' </summary>
        Private _remoteDesktopPortOverride As Integer?
        Private _remoteDesktopLoaded As Boolean
        ''' <summary>
        ''' These three flags are independent Booleans, so the code must keep them consistent
        ''' itself. For example, Connecting and Connected should not both be True.
        ''' </summary>
        Private _remoteDesktopConnecting As Boolean
        Private _remoteDesktopConnected As Boolean
        Private _remoteDesktopFullscreenWindow As Window
        ''' <summary>
        ''' A Windows Forms control can have only one parent at a time. Moving the remote desktop
        ''' control between this fullscreen host and RemoteDesktopWindowsFormsHost requires
        ''' detaching it from one before attaching it to the other.
        ''' </summary>
        Private _remoteDesktopFullscreenHost As System.Windows.Forms.Integration.WindowsFormsHost
        Private _isReturningRemoteDesktopFromFullscreen As Boolean
        Private _remoteViewControl As DeviceRemoteViewControl
        Private _remoteConsolePromptStartIndex As Integer
        Private _remoteConsoleInputStartIndex As Integer
        Private _remoteConsoleRunning As Boolean
        ''' <summary>
        ''' The cancel flag only records that cancellation was requested. It is separate from
        ''' _remoteConsoleRunning, so both must be reset when a command ends.
        ''' </summary>
        Private _remoteConsoleCancelRequested As Boolean
        ''' <summary>
        ''' This identifies the one console command currently tracked. Only one command is tracked
        ''' at a time.
        ''' </summary>
        Private _currentRemoteConsoleCommandId As Guid
        Private _remoteConsoleDisconnectedDuringCommand As Boolean
        Private _remoteAccessReasonRequired As Boolean
        Private _remoteAccessReasonStateLoaded As Boolean
        Private _eventLogCatalogLoaded As Boolean
        Private _eventLogCatalogLoading As Boolean
        Private _eventViewerLoading As Boolean
        Private _auditLogLoading As Boolean
        Private _taskListLoading As Boolean
        Private _servicesLoading As Boolean
        Private _serviceActionRunning As Boolean
        ''' <summary>
        ''' The two flags work as a pair. InFlight blocks a second request, and Pending records that
        ''' another one is wanted once the current request finishes.
        ''' </summary>
        Private _devicePackageRefreshInFlight As Boolean
        Private _devicePackageRefreshPending As Boolean

        ''' <summary>
        ''' Each control field is Friend WithEvents. Assigning a new object to one of them detaches
        ''' its Handles-clause handlers from the old object and attaches them to the new one.
        ''' </summary>
        Friend WithEvents DeviceStatusOrb As Ellipse
        Friend WithEvents DeviceTitleText As TextBlock
        Friend WithEvents NavigationList As ListBox
        Friend WithEvents SummaryHardwareNavItem As ListBoxItem
        Friend WithEvents SummaryDiskUsageNavItem As ListBoxItem
        Friend WithEvents SummaryNetworkNavItem As ListBoxItem
        Friend WithEvents SummaryUserNavItem As ListBoxItem
        Friend WithEvents SummaryUptimeNavItem As ListBoxItem
        Friend WithEvents SummaryOperatingSystemNavItem As ListBoxItem
        Friend WithEvents SummarySecurityNavItem As ListBoxItem
        Friend WithEvents SummaryAlverixNavItem As ListBoxItem
        Friend WithEvents SummaryGroupsNavItem As ListBoxItem
        Friend WithEvents HardwareSystemNavItem As ListBoxItem
        Friend WithEvents HardwareOsNavItem As ListBoxItem
        Friend WithEvents HardwareCpuMemoryNavItem As ListBoxItem
        Friend WithEvents HardwareMemoryModulesNavItem As ListBoxItem
        Friend WithEvents HardwarePhysicalDisksNavItem As ListBoxItem
        Friend WithEvents HardwareDisksNavItem As ListBoxItem
        Friend WithEvents HardwareNetworkNavItem As ListBoxItem
        Friend WithEvents HardwareVideoCardsNavItem As ListBoxItem
        Friend WithEvents HardwareMonitorsNavItem As ListBoxItem
        Friend WithEvents HardwarePrintersNavItem As ListBoxItem
        Friend WithEvents HardwareBatteryNavItem As ListBoxItem
        Friend WithEvents HardwareSecurityNavItem As ListBoxItem
        Friend WithEvents HardwareDriverWarningsNavItem As ListBoxItem
        Friend WithEvents HardwareMetadataNavItem As ListBoxItem
        Friend WithEvents ContentHeadingText As TextBlock
        Friend WithEvents RefreshButton As Button
        Friend WithEvents HardwareInventoryRefreshButton As Button
        Friend WithEvents SoftwareInventoryRefreshButton As Button
        Friend WithEvents SummaryPanel As Border
        Friend WithEvents SummaryScrollViewer As ScrollViewer
        Friend WithEvents SummarySectionsGrid As Grid
        Friend WithEvents SummarySecondColumn As ColumnDefinition
        Friend WithEvents SummaryColumn0Stack As StackPanel
        Friend WithEvents HardwareSection As Border
        Friend WithEvents SummaryHardwareDetailsGrid As Grid
        Friend WithEvents SummaryDeviceNameValue As TextBox
        Friend WithEvents SummaryDeviceTypeValue As TextBox
        Friend WithEvents SummaryManufacturerValue As TextBox
        Friend WithEvents SummaryModelValue As TextBox
        Friend WithEvents SummarySerialNumberValue As TextBox
        Friend WithEvents SummaryAssetTagValue As TextBox
        Friend WithEvents SummaryBiosLabelText As TextBlock
        Friend WithEvents SummaryBiosValue As TextBox
        Friend WithEvents SummaryBrandingPanel As StackPanel
        Friend WithEvents OperatingSystemLogoImage As Image
        Friend WithEvents ManufacturerLogoImage As Image
        Friend WithEvents DiskSummarySection As Border
        Friend WithEvents SummaryDiskEmptyText As TextBlock
        Friend WithEvents SummaryDiskUsagePanel As StackPanel
        Friend WithEvents UserSection As Border
        Friend WithEvents SummaryLastKnownUserValue As TextBox
        Friend WithEvents SummaryFullNameValue As TextBox
        Friend WithEvents SummaryLocationValue As TextBox
        Friend WithEvents NetworkSection As Border
        Friend WithEvents SummaryAlverixIpAddressValue As TextBox
        Friend WithEvents SummarySubnetValue As TextBox
        Friend WithEvents SummaryDefaultGatewayValue As TextBox
        Friend WithEvents SummaryDnsServersValue As TextBox
        Friend WithEvents SummaryDhcpServerValue As TextBox
        Friend WithEvents SummaryMacAddressValue As TextBox
        Friend WithEvents SummaryAdapterNameValue As TextBox
        Friend WithEvents SummaryWifiNameValue As TextBox
        Friend WithEvents SecuritySection As Border
        Friend WithEvents SummaryMalwareProtectionValue As TextBox
        Friend WithEvents SummaryProductNameValue As TextBox
        Friend WithEvents SummaryFirewallValue As TextBox
        Friend WithEvents UptimeSection As Border
        Friend WithEvents SummaryLastBootLabelText As TextBlock
        Friend WithEvents SummaryLastBootValue As TextBox
        Friend WithEvents SummaryUptimeValue As TextBox
        Friend WithEvents OperatingSystemSection As Border
        Friend WithEvents SummaryOsNameValue As TextBox
        Friend WithEvents SummaryOsVersionValue As TextBox
        Friend WithEvents SummaryOsBuildValue As TextBox
        Friend WithEvents SummaryOsArchitectureValue As TextBox
        Friend WithEvents SummaryOsInstallDateValue As TextBox
        Friend WithEvents AlverixSection As Border
        Friend WithEvents SummaryDeviceIdValue As TextBox
        Friend WithEvents SummaryApprovalStatusValue As TextBox
        Friend WithEvents SummaryFirstSeenValue As TextBox
        Friend WithEvents SummaryLastSeenValue As TextBox
        Friend WithEvents SummaryClientVersionValue As TextBox
        Friend WithEvents SummaryInventoryCollectedValue As TextBox
        Friend WithEvents SummaryInventoryReceivedValue As TextBox
        Friend WithEvents SummaryStudioRefreshedValue As TextBox
        Friend WithEvents SummaryIdentityStateValue As TextBox
        Friend WithEvents SummaryIdentityRequiredValue As TextBox
        Friend WithEvents SummaryIdentityCapableValue As TextBox
        Friend WithEvents SummaryIdentityProtocolValue As TextBox
        Friend WithEvents SummaryIdentityLastStateValue As TextBox
        Friend WithEvents SummaryIdentityLastVerifiedValue As TextBox
        Friend WithEvents ClientIdentityStatusText As TextBlock
        Friend WithEvents ClientIdentityActionsPanel As WrapPanel
        Friend WithEvents RequireIdentitySecretButton As Button
        Friend WithEvents MakeIdentityOptionalButton As Button
        Friend WithEvents ResetIdentitySecretButton As Button
        Friend WithEvents AllowIdentityRebindButton As Button
        Friend WithEvents GroupsSection As Border
        Friend WithEvents SummaryGroupsValue As TextBox
        Friend WithEvents UserDefinedFieldsSection As Border
        Friend WithEvents SummaryUserDefinedFieldsItems As ItemsControl
        Friend WithEvents SummaryColumn1Stack As StackPanel
        Friend WithEvents HardwarePanel As Border
        Friend WithEvents HardwareScrollViewer As ScrollViewer
        Friend WithEvents HardwareEmptyText As TextBlock
        Friend WithEvents HardwareContent As StackPanel
        Friend WithEvents HardwareSystemSection As Border
        Friend WithEvents HardwareMachineNameValue As TextBox
        Friend WithEvents HardwareManufacturerValue As TextBox
        Friend WithEvents HardwareModelValue As TextBox
        Friend WithEvents HardwareSerialValue As TextBox
        Friend WithEvents HardwareBiosValue As TextBox
        Friend WithEvents HardwareOsSection As Border
        Friend WithEvents HardwareOsValue As TextBox
        Friend WithEvents HardwareOsVersionValue As TextBox
        Friend WithEvents HardwareArchitectureValue As TextBox
        Friend WithEvents HardwareInstallDateValue As TextBox
        Friend WithEvents HardwareLastBootValue As TextBox
        Friend WithEvents HardwareCpuMemorySection As Border
        Friend WithEvents HardwareCpuValue As TextBox
        Friend WithEvents HardwareRamValue As TextBox
        Friend WithEvents HardwareMemoryModulesSection As Border
        Friend WithEvents HardwareMemoryModulesEmptyText As TextBlock
        Friend WithEvents HardwareMemoryModulesGrid As ItemsControl
        Friend WithEvents HardwarePhysicalDisksSection As Border
        Friend WithEvents HardwarePhysicalDisksEmptyText As TextBlock
        Friend WithEvents HardwarePhysicalDisksGrid As ItemsControl
        Friend WithEvents HardwareVolumesSection As Border
        Friend WithEvents HardwareVolumesEmptyText As TextBlock
        Friend WithEvents HardwareDiskGrid As ItemsControl
        Friend WithEvents HardwareNetworkSection As Border
        Friend WithEvents HardwareNetworkEmptyText As TextBlock
        Friend WithEvents HardwareNetworkGrid As ItemsControl
        Friend WithEvents HardwareVideoCardsSection As Border
        Friend WithEvents HardwareVideoCardsEmptyText As TextBlock
        Friend WithEvents HardwareVideoCardsGrid As ItemsControl
        Friend WithEvents HardwareMonitorsSection As Border
        Friend WithEvents HardwareMonitorsEmptyText As TextBlock
        Friend WithEvents HardwareMonitorsGrid As ItemsControl
        Friend WithEvents HardwarePrintersSection As Border
        Friend WithEvents HardwarePrintersEmptyText As TextBlock
        Friend WithEvents HardwarePrintersGrid As ItemsControl
        Friend WithEvents HardwareBatterySection As Border
        Friend WithEvents HardwareBatteryEmptyText As TextBlock
        Friend WithEvents HardwareBatteryGrid As ItemsControl
        Friend WithEvents HardwareSecuritySection As Border
        Friend WithEvents HardwareMalwareProtectionValue As TextBox
        Friend WithEvents HardwareMalwareProductsValue As TextBox
        Friend WithEvents HardwareDriverWarningsSection As Border
        Friend WithEvents HardwareDriverWarningsEmptyText As TextBlock
        Friend WithEvents HardwareDriverWarningsGrid As ItemsControl
        Friend WithEvents HardwareMetadataSection As Border
        Friend WithEvents HardwareCollectedValue As TextBox
        Friend WithEvents HardwareReceivedValue As TextBox
        Friend WithEvents SoftwarePanel As Border
        Friend WithEvents SoftwareScrollViewer As ScrollViewer
        Friend WithEvents SoftwareEmptyText As TextBlock
        Friend WithEvents SoftwareContent As StackPanel
        Friend WithEvents SoftwareSearchBox As TextBox
        Friend WithEvents SoftwareCountValue As TextBox
        Friend WithEvents SoftwareFilteredEmptyText As TextBlock
        Friend WithEvents SoftwareTableScrollViewer As ScrollViewer
        Friend WithEvents SoftwareInventoryGrid As DataGrid
        Friend WithEvents SoftwareInstallLocationColumn As DataGridTemplateColumn
        Friend WithEvents SoftwareRegistryColumn As DataGridTemplateColumn
        Friend WithEvents SoftwareHorizontalScrollBar As ScrollBar
        Friend WithEvents SecurityPosturePanel As Border
        Friend WithEvents SecurityPostureScrollViewer As ScrollViewer
        Friend WithEvents SecurityPostureStatusText As TextBlock
        Friend WithEvents SecurityPostureEmptyText As TextBlock
        Friend WithEvents SecurityPostureContent As StackPanel
        Friend WithEvents SecurityPostureStatusValue As TextBox
        Friend WithEvents SecurityPostureCollectedValue As TextBox
        Friend WithEvents SecurityPostureCollectorValue As TextBox
        Friend WithEvents SecurityPostureCollectionValue As TextBox
        Friend WithEvents SecurityPostureDeviceValue As TextBox
        Friend WithEvents SecurityPostureFindingsValue As TextBox
        Friend WithEvents SecurityPostureErrorValue As TextBox
        Friend WithEvents SecurityPostureAntivirusValue As TextBox
        Friend WithEvents SecurityPostureRealTimeValue As TextBox
        Friend WithEvents SecurityPostureDefinitionsValue As TextBox
        Friend WithEvents SecurityPostureQuickScanValue As TextBox
        Friend WithEvents SecurityPostureFirewallDomainValue As TextBox
        Friend WithEvents SecurityPostureFirewallPrivateValue As TextBox
        Friend WithEvents SecurityPostureFirewallPublicValue As TextBox
        Friend WithEvents SecurityPostureBitLockerValue As TextBox
        Friend WithEvents SecurityPostureSecureBootValue As TextBox
        Friend WithEvents SecurityPostureTpmValue As TextBox
        Friend WithEvents SecurityPosturePendingRebootValue As TextBox
        Friend WithEvents SecurityPostureLastUpdateValue As TextBox
        Friend WithEvents SecurityPostureRdpValue As TextBox
        Friend WithEvents SecurityPostureSmb1Value As TextBox
        Friend WithEvents SecurityPostureLocalAdminsValue As TextBox
        Friend WithEvents SecurityPostureFindingsEmptyText As TextBlock
        Friend WithEvents SecurityPostureFindingsGrid As DataGrid
        Friend WithEvents SecurityPostureWarningsEmptyText As TextBlock
        Friend WithEvents SecurityPostureWarningsList As ItemsControl
        Friend WithEvents TaskListPanel As Border
        Friend WithEvents TaskListStatusText As TextBlock
        Friend WithEvents TaskListRunNewTaskButton As Button
        Friend WithEvents TaskListSearchTextBox As TextBox
        Friend WithEvents TaskListRefreshButton As Button
        Friend WithEvents TaskListGrid As DataGrid
        Friend WithEvents TaskListKillTaskMenuItem As MenuItem
        Friend WithEvents TaskListRunNewTaskMenuItem As MenuItem
        Friend WithEvents TaskListEmptyText As TextBlock
        Friend WithEvents TaskListDetailsText As TextBlock
        Friend WithEvents ServicesPanel As Border
        Friend WithEvents ServicesStatusText As TextBlock
        Friend WithEvents ServicesStatusFilterComboBox As ComboBox
        Friend WithEvents ServicesSearchTextBox As TextBox
        Friend WithEvents ServicesRefreshButton As Button
        Friend WithEvents ServicesGrid As DataGrid
        Friend WithEvents ServicesStartMenuItem As MenuItem
        Friend WithEvents ServicesStopMenuItem As MenuItem
        Friend WithEvents ServicesRestartMenuItem As MenuItem
        Friend WithEvents ServicesEmptyText As TextBlock
        Friend WithEvents ServicesDetailsHeaderText As TextBlock
        Friend WithEvents ServiceStartupTypeComboBox As ComboBox
        Friend WithEvents ServiceApplyStartupTypeButton As Button
        Friend WithEvents ServicesDetailsText As TextBlock
        Friend WithEvents PackagesPanel As Border
        Friend WithEvents PackagesStatusText As TextBlock
        Friend WithEvents DevicePackagesSectionList As ListBox
        Friend WithEvents DevicePackageActionsView As Grid
        Friend WithEvents PackageInstallButton As Button
        Friend WithEvents PackageUninstallButton As Button
        Friend WithEvents PackageRetryButton As Button
        Friend WithEvents PackageResetFailureButton As Button
        Friend WithEvents PackageRefreshButton As Button
        Friend WithEvents DevicePackageGrid As DataGrid
        Friend WithEvents DevicePackageInstallMenuItem As MenuItem
        Friend WithEvents DevicePackageUninstallMenuItem As MenuItem
        Friend WithEvents DevicePackageRetryMenuItem As MenuItem
        Friend WithEvents DevicePackageResetFailureMenuItem As MenuItem
        Friend WithEvents DevicePackagePolicyView As Grid
        Friend WithEvents PackagesAddButton As Button
        Friend WithEvents PackagesEditButton As Button
        Friend WithEvents PackagesRemoveButton As Button
        Friend WithEvents PackagesExcludeButton As Button
        Friend WithEvents PackagesPreviewButton As Button
        Friend WithEvents PackagesApplyButton As Button
        Friend WithEvents PackagesRetryButton As Button
        Friend WithEvents PackagesResetFailureButton As Button
        Friend WithEvents PackagesRefreshButton As Button
        Friend WithEvents PackagesCopyDiagnosticsButton As Button
        Friend WithEvents PackagesStateGrid As DataGrid
        Friend WithEvents PackagesEditMenuItem As MenuItem
        Friend WithEvents PackagesRemoveMenuItem As MenuItem
        Friend WithEvents PackagesExcludeMenuItem As MenuItem
        Friend WithEvents PackagesRetryMenuItem As MenuItem
        Friend WithEvents PackagesResetFailureMenuItem As MenuItem
        Friend WithEvents EventViewerPanel As Border
        Friend WithEvents EventViewerStatusText As TextBlock
        Friend WithEvents EventViewerLogDropDownButton As Button
        Friend WithEvents EventViewerSelectedLogText As TextBlock
        Friend WithEvents EventViewerLogPopup As Popup
        Friend WithEvents EventViewerLogFilterTextBox As TextBox
        Friend WithEvents EventViewerLogTree As TreeView
        Friend WithEvents EventViewerLevelComboBox As ComboBox
        Friend WithEvents EventViewerMaxComboBox As ComboBox
        Friend WithEvents EventViewerSearchTextBox As TextBox
        Friend WithEvents EventViewerRefreshButton As Button
        Friend WithEvents EventViewerGrid As DataGrid
        Friend WithEvents EventViewerEmptyText As TextBlock
        Friend WithEvents EventViewerDetailsSeverityBadge As Border
        Friend WithEvents EventViewerDetailsSeverityGlyph As TextBlock
        Friend WithEvents EventViewerDetailsHeaderText As TextBlock
        Friend WithEvents EventViewerDetailsSearchTextBox As TextBox
        Friend WithEvents EventViewerDetailsText As TextBlock
        Friend WithEvents AuditLogPanel As Border
        Friend WithEvents AuditLogStatusText As TextBlock
        Friend WithEvents AuditLogMaxComboBox As ComboBox
        Friend WithEvents AuditLogSearchTextBox As TextBox
        Friend WithEvents AuditLogRefreshButton As Button
        Friend WithEvents AuditLogGrid As DataGrid
        Friend WithEvents AuditLogEmptyText As TextBlock
        Friend WithEvents AuditLogDetailsSeverityBadge As Border
        Friend WithEvents AuditLogDetailsSeverityGlyph As TextBlock
        Friend WithEvents AuditLogDetailsHeaderText As TextBlock
        Friend WithEvents AuditLogDetailsSearchTextBox As TextBox
        Friend WithEvents AuditLogDetailsText As TextBlock
        Friend WithEvents SettingsPanel As Border
        Friend WithEvents RemoteDesktopPortOverrideTextBox As TextBox
        Friend WithEvents RemoteDesktopPortSettingsStatusText As TextBlock
        Friend WithEvents RemoteDesktopPortSaveButton As Button
        Friend WithEvents DeviceAgentPolicyEffectiveText As TextBlock
        Friend WithEvents DeviceAgentPolicyShowTrayIconComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyAllowTrayExitComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyAllowAgentOpenComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyAllowRemoteViewComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyAllowRemoteControlComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyShowRemoteViewNotificationComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyShowRemoteControlNotificationComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyAllowUserRemoteViewDeclineComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyAllowUserRemoteControlDeclineComboBox As ComboBox
        Friend WithEvents DeviceAgentPolicyStatusText As TextBlock
        Friend WithEvents DeviceAgentPolicySaveButton As Button
        Friend WithEvents RemoteDesktopPanel As Border
        Friend WithEvents RemoteDesktopStatusText As TextBlock
        Friend WithEvents RemoteDesktopTargetText As TextBlock
        Friend WithEvents RemoteDesktopConnectButton As Button
        Friend WithEvents RemoteDesktopDisconnectButton As Button
        Friend WithEvents RemoteDesktopFullscreenButton As Button
        Friend WithEvents RemoteDesktopViewportGrid As Grid
        Friend WithEvents RemoteDesktopReasonPanel As Border
        Friend WithEvents RemoteDesktopReasonBox As TextBox
        Friend WithEvents RemoteDesktopReasonErrorText As TextBlock
        Friend WithEvents RemoteDesktopReasonContinueButton As Button
        ''' <summary>
        ''' Content inside a WindowsFormsHost is drawn in its own native window. WPF elements cannot
        ''' be drawn over it in the same area, so overlays must be shown with the host collapsed or
        ''' placed outside it.
        ''' </summary>
        Friend WithEvents RemoteDesktopWindowsFormsHost As System.Windows.Forms.Integration.WindowsFormsHost
        Friend WithEvents RemoteDesktopEmptyText As TextBlock
        Friend WithEvents RemoteViewPanel As Border
        Friend WithEvents RemoteViewHostGrid As Grid
        Friend WithEvents RemoteConsolePanel As Border
        Friend WithEvents RemoteConsoleStatusText As TextBlock
        Friend WithEvents RemoteConsoleDeviceText As TextBlock
        Friend WithEvents RemoteConsoleRunsAsText As TextBlock
        Friend WithEvents RemoteConsoleShellText As TextBlock
        Friend WithEvents RemoteConsoleShellSelector As ComboBox
        ''' <summary>
        ''' This field exists so this one shell choice can be reached from code, apart from the rest
        ''' of RemoteConsoleShellSelector's items.
        ''' </summary>
        Friend WithEvents RemoteConsolePowerShell7Item As ComboBoxItem
        Friend WithEvents RemoteConsoleReasonPanel As Border
        Friend WithEvents RemoteConsoleReasonBox As TextBox
        Friend WithEvents RemoteConsoleReasonErrorText As TextBlock
        Friend WithEvents RemoteConsoleReasonContinueButton As Button
        Friend WithEvents RemoteConsoleOutputBox As TextBox
        Friend WithEvents PlaceholderPanel As Border
        Friend WithEvents PlaceholderHeadingText As TextBlock
        Friend WithEvents PlaceholderBodyText As TextBlock
        Friend WithEvents StatusText As TextBlock
    End Class
End Namespace
