Imports System

Namespace Shell
Partial Public Class MainWindow
    Inherits Global.System.Windows.Window
    
    Friend WithEvents DeviceGridApproveAsRebuildMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridRejectMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridApprovalSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents DeviceGridAddToGroupMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridRemoveFromGroupMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridManageGroupsMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridGroupsSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents DeviceGridAddToMonitorMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridMonitorSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents DeviceGridSendFileMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridSendMessageMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridRemoteExecuteMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridRefreshInventoryMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridToolsMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridRenameDeviceMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridWindowsUpdateScanMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridWindowsUpdateInstallMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridSpeedTestMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridClearPrintQueueMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridFlushDnsCacheMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridRenewDhcpLeaseMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridConnectCShareMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridExternalToolsMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridSendFileSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents DeviceGridRebootMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridShutdownMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridLogoutMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridLockDeviceMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridPowerSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents DeviceGridWakeMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridWakeSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents DeviceGridRemoveWatchedUserMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridDeleteDeviceMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceGridPropertiesMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DeviceEmptyStateText As Global.System.Windows.Controls.TextBlock
    
    Friend WithEvents ActiveTasksPanel As Global.System.Windows.Controls.Border
    
    Friend WithEvents ActiveTaskFilterBox As Global.System.Windows.Controls.ComboBox
    
    Friend WithEvents ActiveTasksGrid As Global.System.Windows.Controls.DataGrid
    
    Friend WithEvents ActiveTasksEmptyStateText As Global.System.Windows.Controls.TextBlock
    
    Friend WithEvents MonitorWorkspacePanel As Global.System.Windows.Controls.Grid
    
    Friend WithEvents MonitorStatusFilterBox As Global.System.Windows.Controls.ComboBox
    
    Friend WithEvents MonitorCheckTypeFilterBox As Global.System.Windows.Controls.ComboBox
    
    Friend WithEvents MonitorSourceFilterBox As Global.System.Windows.Controls.ComboBox
    
    Friend WithEvents MonitorSearchBox As Global.System.Windows.Controls.TextBox
    
    Friend WithEvents MonitorFilteredCountText As Global.System.Windows.Controls.TextBlock
    
    Friend WithEvents MonitorSummaryCards As Global.System.Windows.Controls.ItemsControl
    
    Friend WithEvents MonitorTargetsGrid As Global.System.Windows.Controls.DataGrid
    
    Friend WithEvents MonitorContextAddMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorContextDetailsMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorContextEditMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorContextDeleteMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorContextManageSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents MonitorContextPauseMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorContextResumeMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorContextRefreshSeparator As Global.System.Windows.Controls.Separator
    
    Friend WithEvents MonitorContextRefreshMenuItem As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents MonitorEmptyStatePanel As Global.System.Windows.Controls.StackPanel
    
    Friend WithEvents MonitorEmptyStateTitleText As Global.System.Windows.Controls.TextBlock
    
    Friend WithEvents MonitorEmptyStateBodyText As Global.System.Windows.Controls.TextBlock
    
    Friend WithEvents MonitorAlertsSummaryText As Global.System.Windows.Controls.TextBlock
    
    Friend WithEvents MonitorAlertAcknowledgeSelectedButton As Global.System.Windows.Controls.Button
    
    Friend WithEvents MonitorAlertAcknowledgeAllButton As Global.System.Windows.Controls.Button
    
    Friend WithEvents MonitorAlertsToggle As Global.System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents MonitorAlertsContent As Global.System.Windows.Controls.Grid
    
    Friend WithEvents MonitorAlertsGrid As Global.System.Windows.Controls.DataGrid
End Class
End Namespace
