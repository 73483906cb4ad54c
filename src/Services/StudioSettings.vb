' Plain property bags that hold the studio's remembered settings: server connection, last
' navigation, auto-refresh and console hint options, window and dock layout, theme, device grid
' columns, scan targets and dashboard cards. The classes have no methods, so each default below is
' all the state a new instance carries. The main settings object nests the placement and column
' classes as its values.
Namespace Services
Public Class StudioSettings
    Public Property ServerHost As String = String.Empty
    ''' <summary>
    ''' Only the initializers set values; nothing here checks ranges, so zero or negative ports,
    ''' intervals and delays are accepted.
    ''' </summary>
    Public Property AdminPort As Integer = 45751
    Public Property LastUsername As String = String.Empty
    Public Property LastModuleName As String = "Dashboard"
    Public Property LastDeviceScopeKind As String = "SystemView"
    Public Property LastDeviceScopeSystemViewKey As String = "AllDevices"
    ''' <summary>
    ''' No initializer, so a new instance starts with Nothing here rather than an empty Guid.
    ''' </summary>
    Public Property LastDeviceGroupId As Guid?
    Public Property LastDeviceGroupName As String = String.Empty
    Public Property RememberCredentials As Boolean
    Public Property AutoRefreshEnabled As Boolean = True
    Public Property AutoRefreshIntervalSeconds As Integer = 15
    Public Property ConsoleCommandAutocompleteEnabled As Boolean = True
    Public Property ConsoleCommandHelpHintsEnabled As Boolean = True
    Public Property ConsoleCommandHelpHintDelayMs As Integer = 150
    ''' <summary>
    ''' The geometry values start as Nothing, which keeps "never recorded" apart from a real 0.
    ''' </summary>
    Public Property MainWindowLeft As Double?
    Public Property MainWindowTop As Double?
    Public Property MainWindowWidth As Double?
    Public Property MainWindowHeight As Double?
    Public Property MainWindowState As String = "Normal"
    Public Property MainWindowScreenDeviceName As String = String.Empty
    ''' <summary>
    ''' These record the screen's working area next to the window's position.
    ''' </summary>
    Public Property MainWindowScreenWorkingAreaLeft As Integer?
    Public Property MainWindowScreenWorkingAreaTop As Integer?
    Public Property MainWindowScreenWorkingAreaWidth As Integer?
    Public Property MainWindowScreenWorkingAreaHeight As Integer?
    ''' <summary>
    ''' Both placements start as Nothing, so readers must check for null before reading their
    ''' fields.
    ''' </summary>
    Public Property ConsoleFloatingWindow As StudioWindowPlacement
    Public Property ActiveTasksFloatingWindow As StudioWindowPlacement
    ''' <summary>
    ''' Dock states, window state and theme are free strings with defaults, not enums, so any text
    ''' is accepted.
    ''' </summary>
    Public Property ConsoleDockState As String = "DockedBottom"
    Public Property ActiveTasksDockState As String = "DockedBottom"
    Public Property BottomDockHeight As Double?
    Public Property ActiveTasksDockHeight As Double?
    Public Property ConsoleDockHeight As Double?
    Public Property NotificationsPaneWidth As Double?
    Public Property NotificationsPaneExpanded As Boolean = True
    Public Property ThemeMode As String = "System"
    Public Property DeviceGridColumns As List(Of StudioDeviceGridColumnSetting) = New List(Of StudioDeviceGridColumnSetting)()
    Public Property DeviceGridSortColumnKey As String = String.Empty
    Public Property DeviceGridSortDirection As String = String.Empty
    Public Property ShowSoftwareInventoryInstallLocationColumn As Boolean
    Public Property ShowSoftwareInventoryRegistryColumn As Boolean
    Public Property RecentScanTargets As List(Of String) = New List(Of String)()
    Public Property LastSuccessfulScanTarget As String = String.Empty
    ''' <summary>
    ''' Unlike the lists above, these two have no initializer and stay Nothing until assigned.
    ''' </summary>
    Public Property DashboardVisibleCardKeys As List(Of String)
    Public Property DashboardKnownCardKeys As List(Of String)
End Class

Public Class StudioWindowPlacement
    Public Property Left As Double?
    Public Property Top As Double?
    Public Property Width As Double?
    Public Property Height As Double?
End Class

''' <summary>
''' A new column setting has an empty Key, IsVisible False and DisplayIndex 0.
''' </summary>
Public Class StudioDeviceGridColumnSetting
    Public Property Key As String = String.Empty
    Public Property IsVisible As Boolean
    Public Property DisplayIndex As Integer
    Public Property Width As Double?
End Class
End Namespace
