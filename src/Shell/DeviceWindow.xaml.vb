' Holds the constants and per-window state for a WPF window about one device, identified by a
' Guid. The state covers hardware and software inventory, security posture, remote desktop and
' remote view, a remote console, event logs, audit log, task list, services and device packages.
' Most of it is Boolean loading or running flags and nullable timestamps.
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
    Partial Public Class DeviceWindow
        Inherits Window

        ''' <summary>
        ''' Matches the Win32 message identifier for horizontal mouse-wheel input.
        ''' </summary>
        Private Const WmMouseHWheel As Integer = &H20E
        ''' <summary>
        ''' A width in WPF device-independent units; it has the same value as the narrower
        ''' software-table minimum.
        ''' </summary>
        Private Const SummarySingleColumnThreshold As Double = 760.0
        Private Const SoftwareTableMinimumWidth As Double = 1100.0
        ''' <summary>
        ''' With both optional columns (the flags declared below) off, the minimum width falls from
        ''' 1100 to 760.
        ''' </summary>
        Private Const SoftwareTableMinimumWidthWithoutOptionalColumns As Double = 760.0
        ''' <summary>
        ''' These cap the console history at 100 entries and each stored command at 4096 characters.
        ''' </summary>
        Private Const RemoteConsoleMaxHistoryEntries As Integer = 100
        Private Const RemoteConsoleMaxHistoryCommandLength As Integer = 4096

        ''' <summary>
        ''' VB ReadOnly fields can only be assigned in a constructor or initializer, so these fixed
        ''' dependencies never change for the window's lifetime.
        ''' </summary>
        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _permissions As StudioPermissionService
        Private ReadOnly _deviceId As Guid
        Private ReadOnly _initialDeviceName As String
        Private ReadOnly _brandingCatalog As BrandingCatalog
        Private _isLoading As Boolean
        Private _hardwareNavigationExpanded As Boolean
        Private _isSelectingNavigationFromScroll As Boolean
        Private _isScrollingToSection As Boolean
        Private _showSoftwareInstallLocationColumn As Boolean
        Private _showSoftwareRegistryColumn As Boolean
        Private _isUpdatingSoftwareHorizontalScroll As Boolean
        Private _hwndSource As System.Windows.Interop.HwndSource
        ''' <summary>
        ''' Each timestamp is nullable; Nothing means no value is known yet, and collected and
        ''' received times are kept apart.
        ''' </summary>
        Private _hardwareInventoryCollectedAtUtc As DateTimeOffset?
        Private _hardwareInventoryReceivedAtUtc As DateTimeOffset?
        Private _pendingHardwareInventoryReceivedAtUtc As DateTimeOffset?
        Private _softwareInventoryCollectedAtUtc As DateTimeOffset?
        Private _softwareInventoryReceivedAtUtc As DateTimeOffset?
        Private _inventoryRefreshRequestInProgress As Boolean
        Private _securityPostureLoading As Boolean
        Private _currentManufacturerBrandEntry As BrandingEntry
        Private _currentOperatingSystemBrandEntry As BrandingEntry
        Private _remoteDesktopHost As RemoteDesktopActiveXHost
        ''' <summary>
        ''' Nothing means no port override is set.
        ''' </summary>
        Private _remoteDesktopPortOverride As Integer?
        Private _remoteDesktopLoaded As Boolean
        Private _remoteDesktopConnecting As Boolean
        Private _remoteDesktopConnected As Boolean
        Private _remoteDesktopFullscreenWindow As Window
        Private _remoteDesktopFullscreenHost As System.Windows.Forms.Integration.WindowsFormsHost
        Private _isReturningRemoteDesktopFromFullscreen As Boolean
        Private _remoteViewControl As DeviceRemoteViewControl
        Private _remoteConsolePromptStartIndex As Integer
        Private _remoteConsoleInputStartIndex As Integer
        Private _remoteConsoleRunning As Boolean
        Private _remoteConsoleCancelRequested As Boolean
        ''' <summary>
        ''' A Guid field starts as Guid.Empty until it is assigned.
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
        Private _devicePackageRefreshInFlight As Boolean
        Private _devicePackageRefreshPending As Boolean
    End Class
End Namespace
