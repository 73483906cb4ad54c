Imports Alverix.Common

Namespace Protocol.Admin

#Region "Device list and details"

    Public Class DeviceListResponseDto
        Public Property Devices As List(Of DeviceSummaryDto) = New List(Of DeviceSummaryDto)()
        Public Property ReturnedCount As Integer
    End Class

    Public Class DeviceSummaryDto
        Public Property DeviceId As Guid
        Public Property MachineName As String = String.Empty
        Public Property DeviceType As String = String.Empty
        Public Property OperatingSystem As String = String.Empty
        Public Property OperatingSystemDisplayName As String = String.Empty
        Public Property OsVersion As String = String.Empty
        Public Property OsBuild As String = String.Empty
        Public Property Architecture As String = String.Empty
        Public Property Manufacturer As String = String.Empty
        Public Property Model As String = String.Empty
        Public Property SerialNumber As String = String.Empty
        Public Property BiosVersion As String = String.Empty
        Public Property CpuSummary As String = String.Empty
        Public Property RamSummary As String = String.Empty
        Public Property RamBytes As Long?
        Public Property ApprovalStatus As String = String.Empty
        Public Property IsApproved As Boolean
        Public Property Status As String = String.Empty
        Public Property State As String = String.Empty
        Public Property CurrentUser As String = String.Empty
        Public Property CurrentUserDisplayName As String = String.Empty
        Public Property IpAddress As String = String.Empty
        Public Property MacAddresses As List(Of String) = New List(Of String)()
        Public Property DirectGroups As List(Of String) = New List(Of String)()
        Public Property DirectGroupIds As List(Of Guid) = New List(Of Guid)()
        Public Property GroupIds As List(Of Guid) = New List(Of Guid)()
        Public Property EffectiveGroupIds As List(Of Guid) = New List(Of Guid)()
        Public Property IsWatched As Boolean
        Public Property IsWatchedUserMatch As Boolean
        Public Property WatchedUserKey As String = String.Empty
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property LastBootUtc As DateTimeOffset?
        Public Property ClientVersion As String = String.Empty
        Public Property IdentityState As String = String.Empty
        Public Property IdentityProtocolVersion As String = String.Empty
        Public Property LastIdentityState As String = String.Empty
        Public Property LastIdentityStateUtc As DateTimeOffset?
        Public Property DeviceSecretBound As Boolean
        Public Property DeviceSecretRequired As Boolean
        Public Property DeviceSecretLastVerifiedUtc As DateTimeOffset?
        Public Property HardwareInventoryCollectedAtUtc As DateTimeOffset?
        Public Property HardwareInventoryReceivedAtUtc As DateTimeOffset?
        Public Property UserDefinedFields As UserDefinedInventoryFields
        Public Property WindowsUpdateState As WindowsUpdateStateDto
        Public Property ReassociationMatchType As String = String.Empty
        Public Property ReassociationCandidateDeviceId As Guid?
        Public Property ReassociationCandidateName As String = String.Empty
        Public Property ReassociationEvidence As String = String.Empty
        Public Property ReassociationValidMatchCount As Integer
        Public Property ReassociationExplanation As String = String.Empty
    End Class

    Public Class WindowsUpdateStateDto
        Public Property ScanStatus As String = String.Empty
        Public Property LastInstallStatus As String = String.Empty
        Public Property DisplayText As String = String.Empty
        Public Property IsStale As Boolean
        Public Property AvailableUpdateCount As Integer?
    End Class

    Public Class DeviceGetRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class DeviceGetResponseDto
        Public Property Device As DeviceDetailsDto
    End Class

    Public Class DeviceDetailsDto
        Public Property DeviceId As Guid
        Public Property MachineName As String = String.Empty
        Public Property DeviceType As String = String.Empty
        Public Property OperatingSystem As String = String.Empty
        Public Property OperatingSystemDisplayName As String = String.Empty
        Public Property OsVersion As String = String.Empty
        Public Property OsBuild As String = String.Empty
        Public Property Architecture As String = String.Empty
        Public Property Manufacturer As String = String.Empty
        Public Property Model As String = String.Empty
        Public Property SerialNumber As String = String.Empty
        Public Property BiosVersion As String = String.Empty
        Public Property IsApproved As Boolean
        Public Property Status As String = String.Empty
        Public Property State As String = String.Empty
        Public Property CurrentUser As String = String.Empty
        Public Property CurrentUserDisplayName As String = String.Empty
        Public Property IpAddress As String = String.Empty
        Public Property MacAddresses As List(Of String) = New List(Of String)()
        Public Property DirectGroups As List(Of String) = New List(Of String)()
        Public Property FirstSeenUtc As DateTimeOffset?
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property LastBootUtc As DateTimeOffset?
        Public Property LastHardwareInventoryUtc As DateTimeOffset?
        Public Property LastHardwareInventoryReceivedUtc As DateTimeOffset?
        Public Property ClientVersion As String = String.Empty
        Public Property IdentityState As String = String.Empty
        Public Property IdentitySecretCapable As Boolean
        Public Property IdentityProtocolVersion As String = String.Empty
        Public Property LastIdentityState As String = String.Empty
        Public Property LastIdentityStateUtc As DateTimeOffset?
        Public Property DeviceSecretRequired As Boolean
        Public Property DeviceSecretLastVerifiedUtc As DateTimeOffset?
        Public Property RdpPortOverride As Integer?
        Public Property EffectiveRdpPort As Integer
        Public Property EffectiveRdpPortSource As String = String.Empty
        Public Property EffectiveRdpPortSourceDisplayName As String = String.Empty
        Public Property AgentPolicyOverride As AgentPolicyOverride
        Public Property EffectiveAgentPolicy As AgentPolicy
        Public Property EffectiveAgentPolicySource As String = String.Empty
        Public Property EffectiveAgentPolicySourceDisplayName As String = String.Empty
        Public Property AvailableRemoteConsoleShells As List(Of String) = New List(Of String)()
        Public Property UserDefinedFields As UserDefinedInventoryFields
    End Class

    Public Class DeviceUpdatedAdminEventDto
        Public Property DeviceId As Guid
        Public Property ChangedFields As List(Of String) = New List(Of String)()
        Public Property ApprovalStatus As String = String.Empty
        Public Property DisplayStatus As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property LoggedInUser As String = String.Empty
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property HardwareInventoryCollectedAtUtc As DateTimeOffset?
        Public Property HardwareInventoryReceivedAtUtc As DateTimeOffset?
        Public Property WindowsUpdateState As WindowsUpdateStateDto
    End Class

#End Region

#Region "Dashboard"

    Public Class DeviceDashboardSummaryDto
        Public Property Total As Integer
        Public Property Online As Integer
        Public Property Offline As Integer
        Public Property Stale As Integer
        Public Property Unknown As Integer
        Public Property RecentlySeen24h As Integer
    End Class

    Public Class ClientIdentityDashboardSummaryDto
        Public Property ApprovedDevices As Integer
        Public Property BoundDevices As Integer
        Public Property LegacyOrUnboundDevices As Integer
        Public Property RequiredDevices As Integer
        Public Property RecentVerificationFailures As Integer
    End Class

#End Region

#Region "Device actions"

    Public Class DeviceActionRequestDto
        Public Property DeviceIds As List(Of Guid) = New List(Of Guid)()
        Public Property Force As Boolean
        Public Property Reason As String = String.Empty
        Public Property InventoryType As InventoryType
        Public Property MessageText As String = String.Empty
        Public Property MessageIcon As String = String.Empty
        Public Property MessageTitle As String = String.Empty
        Public Property MessageOnTop As Boolean
    End Class

    Public Class DeviceActionResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property FailedCount As Integer
        Public Property Results As List(Of DeviceActionResultDto) = New List(Of DeviceActionResultDto)()
    End Class

    Public Class DeviceActionResultDto
        Public Property DeviceId As Guid
        Public Property MachineName As String = String.Empty
        Public Property Succeeded As Boolean
        Public Property Message As String = String.Empty
    End Class

    Public Class DeviceApproveResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property FailedCount As Integer
        Public Property Results As List(Of DeviceApproveResultDto) = New List(Of DeviceApproveResultDto)()
    End Class

    Public Class DeviceApproveResultDto
        Public Property DeviceId As Guid
        Public Property MachineName As String = String.Empty
        Public Property Approved As Boolean
        Public Property Message As String = String.Empty
    End Class

    Public Class DeviceRejectResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property FailedCount As Integer
        Public Property Results As List(Of DeviceRejectResultDto) = New List(Of DeviceRejectResultDto)()
    End Class

    Public Class DeviceRejectResultDto
        Public Property DeviceId As Guid
        Public Property MachineName As String = String.Empty
        Public Property Rejected As Boolean
        Public Property Message As String = String.Empty
    End Class

    Public Class DeviceDeleteResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property FailedCount As Integer
        Public Property Results As List(Of DeviceDeleteResultDto) = New List(Of DeviceDeleteResultDto)()
    End Class

    Public Class DeviceDeleteResultDto
        Public Property DeviceId As Guid
        Public Property MachineName As String = String.Empty
        Public Property Deleted As Boolean
        Public Property Message As String = String.Empty
    End Class

    Public Class DeviceApproveAsRebuildRequestDto
        Public Property PendingDeviceId As Guid
        Public Property ExistingDeviceId As Guid
    End Class

    Public Class DeviceRdpPortOverrideUpdateRequestDto
        Public Property DeviceId As Guid
        Public Property RdpPortOverride As Integer?
        Public Property Reason As String = String.Empty
    End Class

    Public Class DeviceRdpPortOverrideUpdateResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property Device As DeviceDetailsDto
    End Class

    Public Class DeviceAgentPolicyOverrideUpdateRequestDto
        Public Property DeviceId As Guid
        Public Property PolicyOverride As AgentPolicyOverride
        Public Property Reason As String = String.Empty
    End Class

    Public Class DeviceAgentPolicyOverrideUpdateResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property Device As DeviceDetailsDto
    End Class

    Public Class DeviceHardwareSupportLinksResolveRequestDto
        Public Property DeviceId As Guid
        Public Property Manufacturer As String = String.Empty
        Public Property Model As String = String.Empty
        Public Property Serial As String = String.Empty
    End Class

#End Region

#Region "Hardware inventory"

    Public Class DeviceHardwareInventoryGetRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class DeviceHardwareInventoryResponseDto
        Public Property HasInventory As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property MachineName As String = String.Empty
        Public Property CollectedAtUtc As DateTimeOffset?
        Public Property ReceivedAtUtc As DateTimeOffset?
        Public Property Summary As DeviceHardwareSummaryDto
        Public Property NetworkAdapters As List(Of DeviceNetworkAdapterDto) = New List(Of DeviceNetworkAdapterDto)()
        Public Property Disks As List(Of DeviceDiskInventoryDto) = New List(Of DeviceDiskInventoryDto)()
        Public Property MemoryModules As List(Of DeviceMemoryModuleDto) = New List(Of DeviceMemoryModuleDto)()
        Public Property PhysicalDisks As List(Of DevicePhysicalDiskDto) = New List(Of DevicePhysicalDiskDto)()
        Public Property VideoCards As List(Of DeviceVideoCardDto) = New List(Of DeviceVideoCardDto)()
        Public Property Monitors As List(Of DeviceMonitorDto) = New List(Of DeviceMonitorDto)()
        Public Property Printers As List(Of DevicePrinterDto) = New List(Of DevicePrinterDto)()
        Public Property Batteries As List(Of DeviceBatteryDto) = New List(Of DeviceBatteryDto)()
        Public Property DriverWarnings As List(Of DeviceDriverWarningDto) = New List(Of DeviceDriverWarningDto)()
    End Class

    Public Class DeviceHardwareSummaryDto
        Public Property Manufacturer As String = String.Empty
        Public Property Model As String = String.Empty
        Public Property SerialNumber As String = String.Empty
        Public Property BiosVersion As String = String.Empty
        Public Property OperatingSystem As String = String.Empty
        Public Property OperatingSystemDisplayName As String = String.Empty
        Public Property OsVersion As String = String.Empty
        Public Property OsBuild As String = String.Empty
        Public Property Architecture As String = String.Empty
        Public Property WindowsInstallDateUtc As DateTimeOffset?
        Public Property LastBootUtc As DateTimeOffset?
        Public Property CpuSummary As String = String.Empty
        Public Property RamSummary As String = String.Empty
        Public Property RamBytes As Long?
        Public Property MalwareProtectionActive As Boolean?
        Public Property MalwareProtectionProductName As String = String.Empty
        Public Property UserDefinedFields As UserDefinedInventoryFields
    End Class

    Public Class DeviceNetworkAdapterDto
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        ''' <summary>Operational status as Windows reports it: Up, Down, ...</summary>
        Public Property Status As String = String.Empty
        ''' <summary>Interface type as Windows reports it: Ethernet, Wireless80211, Loopback, Tunnel, ...</summary>
        Public Property AdapterType As String = String.Empty
        Public Property MacAddress As String = String.Empty
        Public Property LinkSpeedBitsPerSecond As Long?
        Public Property WifiSsid As String = String.Empty
        Public Property DhcpEnabled As Boolean?
        Public Property IpAddresses As List(Of String) = New List(Of String)()
        Public Property Ipv4Addresses As List(Of String) = New List(Of String)()
        Public Property Ipv4SubnetMasks As List(Of String) = New List(Of String)()
        Public Property Ipv6Addresses As List(Of String) = New List(Of String)()
        Public Property DefaultGateways As List(Of String) = New List(Of String)()
        Public Property DnsServers As List(Of String) = New List(Of String)()
        Public Property DhcpServers As List(Of String) = New List(Of String)()
    End Class

    Public Class DeviceDiskInventoryDto
        Public Property Name As String = String.Empty
        Public Property FileSystem As String = String.Empty
        Public Property SizeBytes As Long?
        Public Property FreeBytes As Long?
    End Class

    Public Class DeviceMemoryModuleDto
        Public Property Slot As String = String.Empty
        Public Property CapacityBytes As Long?
        Public Property SpeedMHz As Integer?
        Public Property Manufacturer As String = String.Empty
        Public Property PartNumber As String = String.Empty
    End Class

    Public Class DevicePhysicalDiskDto
        Public Property Model As String = String.Empty
        Public Property SizeBytes As Long?
        Public Property MediaType As String = String.Empty
        Public Property BusType As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property SerialNumber As String = String.Empty
    End Class

    Public Class DeviceVideoCardDto
        Public Property Name As String = String.Empty
        Public Property RamBytes As Long?
        Public Property DriverVersion As String = String.Empty
        Public Property Resolution As String = String.Empty
    End Class

    Public Class DeviceMonitorDto
        Public Property Name As String = String.Empty
        Public Property Manufacturer As String = String.Empty
        Public Property Model As String = String.Empty
        Public Property Resolution As String = String.Empty
        Public Property RefreshRateHz As Integer?
    End Class

    Public Class DevicePrinterDto
        Public Property Name As String = String.Empty
        Public Property IsDefault As Boolean?
        Public Property IsNetwork As Boolean?
        Public Property DriverName As String = String.Empty
        Public Property PortName As String = String.Empty
    End Class

    Public Class DeviceBatteryDto
        Public Property Status As String = String.Empty
        Public Property ChargePercent As Integer?
        Public Property HealthPercent As Integer?
        Public Property DesignCapacityMWh As Long?
        Public Property FullChargeCapacityMWh As Long?
    End Class

    Public Class DeviceDriverWarningDto
        Public Property Name As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property ProblemCode As Integer?
    End Class

#End Region

#Region "Software inventory"

    Public Class DeviceSoftwareInventoryGetRequestDto
        Public Property DeviceId As Guid
        Public Property SearchText As String = String.Empty
    End Class

    Public Class DeviceSoftwareInventoryResponseDto
        Public Property HasInventory As Boolean
        Public Property CollectedAtUtc As DateTimeOffset?
        Public Property ReceivedAtUtc As DateTimeOffset?
        Public Property TotalCount As Integer
        Public Property Items As List(Of DeviceSoftwareInventoryItemDto) = New List(Of DeviceSoftwareInventoryItemDto)()
    End Class

    ''' <summary>InstallDate is the raw registry text (yyyyMMdd), parsed by the caller.</summary>
    Public Class DeviceSoftwareInventoryItemDto
        Public Property Name As String = String.Empty
        Public Property Publisher As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property InstallDate As String = String.Empty
        Public Property InstallLocation As String = String.Empty
        Public Property UninstallString As String = String.Empty
        Public Property RegistryKey As String = String.Empty
        Public Property Architecture As String = String.Empty
        Public Property Source As String = String.Empty
    End Class

#End Region

#Region "Security posture"

    Public Class DeviceSecurityPostureGetRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class DeviceSecurityPostureResponseDto
        Public Property HasSnapshot As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property MachineName As String = String.Empty
        Public Property Snapshot As SecurityPostureSnapshotMessage
        Public Property Findings As List(Of SecurityPostureFindingDto) = New List(Of SecurityPostureFindingDto)()
        Public Property CriticalCount As Integer
        Public Property HighCount As Integer
        Public Property WarningCount As Integer
        Public Property InfoCount As Integer
    End Class

    ''' <summary>Reply to Device.SecurityPosture.Findings.Get; no caller reads a member yet.</summary>
    Public Class DeviceSecurityPostureFindingsResponseDto
    End Class

#End Region

#Region "Packages"

    Public Class DevicePackageListRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class DevicePackageListResponseDto
        Public Property Packages As List(Of DevicePackageRowDto) = New List(Of DevicePackageRowDto)()
    End Class

    Public Class DevicePackageRowDto
        Public Property Product As String = String.Empty
        Public Property PackageType As String = String.Empty
        Public Property Installed As Boolean
        Public Property InstalledVersion As String = String.Empty
        Public Property LatestApprovedVersion As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property DesiredIntent As String = String.Empty
        Public Property DesiredSource As String = String.Empty
        Public Property DesiredSourceName As String = String.Empty
        Public Property RequiredByDesiredState As Boolean
        Public Property LastActionResult As String = String.Empty
        Public Property FailureRetry As PackageFailureRetrySummaryDto
    End Class

    Public Class DevicePackageActionRequestDto
        Public Property DeviceId As Guid
        Public Property Product As String = String.Empty
        Public Property Version As String = String.Empty
    End Class

    Public Class DevicePackageActionResponseDto
        Public Property Message As String = String.Empty
    End Class

#End Region

#Region "Live device queries"

    Public Class DeviceServicesQueryResponseDto
        Public Property Success As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property UnavailableReason As String = String.Empty
        Public Property CollectedAtUtc As DateTimeOffset
        Public Property Services As List(Of DeviceServiceRecordDto) = New List(Of DeviceServiceRecordDto)()
    End Class

    Public Class DeviceServiceRecordDto
        Public Property ServiceName As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property StartupType As String = String.Empty
        Public Property ServiceAccount As String = String.Empty
        Public Property ExecutablePath As String = String.Empty
        Public Property ServiceType As String = String.Empty
        Public Property CanStop As Boolean
        Public Property CanPauseAndContinue As Boolean
        Public Property Dependencies As List(Of String) = New List(Of String)()
        Public Property Dependents As List(Of String) = New List(Of String)()
    End Class

    ''' <summary>Reply to service start, stop, restart and startup-type changes.</summary>
    Public Class DeviceServiceActionResponseDto
        Public Property Success As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property PreviousStatus As String = String.Empty
        Public Property CurrentStatus As String = String.Empty
        Public Property PreviousStartupType As String = String.Empty
        Public Property CurrentStartupType As String = String.Empty
    End Class

    Public Class DeviceProcessListResponseDto
        Public Property Success As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property UnavailableReason As String = String.Empty
        Public Property CollectedAtUtc As DateTimeOffset
        Public Property Processes As List(Of DeviceProcessDto) = New List(Of DeviceProcessDto)()
    End Class

    Public Class DeviceProcessDto
        Public Property ProcessId As Integer
        Public Property ProcessName As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property SessionId As Integer?
        Public Property WorkingSetBytes As Long?
        Public Property PrivateMemoryBytes As Long?
        Public Property TotalProcessorTimeSeconds As Double?
        Public Property StartedAtUtc As DateTimeOffset?
        Public Property Path As String = String.Empty
        Public Property CommandLine As String = String.Empty
        Public Property MainWindowTitle As String = String.Empty
    End Class

    Public Class DeviceProcessKillResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property UnavailableReason As String = String.Empty
        Public Property SucceededCount As Integer
        Public Property Results As List(Of DeviceProcessKillResultDto) = New List(Of DeviceProcessKillResultDto)()
    End Class

    Public Class DeviceProcessKillResultDto
        Public Property ProcessId As Integer
        Public Property Success As Boolean
        Public Property Status As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
    End Class

    Public Class DeviceEventLogDto
        Public Property LogName As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property FolderPath As String = String.Empty
    End Class

    Public Class DeviceEventsQueryResponseDto
        Public Property Success As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property UnavailableReason As String = String.Empty
        Public Property LogName As String = String.Empty
        Public Property SearchText As String = String.Empty
        Public Property CollectedAtUtc As DateTimeOffset
        Public Property Events As List(Of DeviceEventRecordDto) = New List(Of DeviceEventRecordDto)()
    End Class

    Public Class DeviceEventRecordDto
        Public Property RecordId As Long?
        Public Property EventId As UInteger
        Public Property Level As Integer?
        Public Property LevelDisplayName As String = String.Empty
        Public Property TimeCreatedUtc As DateTimeOffset?
        Public Property ProviderName As String = String.Empty
        Public Property TaskDisplayName As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property LogName As String = String.Empty
        Public Property MachineName As String = String.Empty
    End Class

    ''' <summary>Names one device, for Device.Service.List and Device.Process.List.</summary>
    Public Class DeviceQueryRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class DeviceServiceActionRequestDto
        Public Property DeviceId As Guid
        Public Property ServiceName As String = String.Empty
        Public Property StartupType As String = String.Empty
        Public Property Force As Boolean
        Public Property Reason As String = String.Empty
    End Class

    Public Class DeviceProcessKillRequestDto
        Public Property DeviceId As Guid
        Public Property ProcessIds As List(Of Integer) = New List(Of Integer)()
        Public Property Reason As String = String.Empty
    End Class

    ''' <summary>RunAs is "System" or "LoggedInUser".</summary>
    Public Class DeviceProcessStartRequestDto
        Public Property DeviceId As Guid
        Public Property CommandText As String = String.Empty
        Public Property Arguments As String = String.Empty
        Public Property WorkingDirectory As String = String.Empty
        Public Property RunAs As String = String.Empty
        Public Property Reason As String = String.Empty
    End Class

    Public Class DeviceProcessStartResponseDto
        Public Property Success As Boolean
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property ProcessId As Integer?
    End Class

    ''' <summary>Level is "All", "Error", "Warning" or "Information".</summary>
    Public Class DeviceEventsQueryRequestDto
        Public Property DeviceId As Guid
        Public Property LogName As String = String.Empty
        Public Property Level As String = String.Empty
        Public Property MaxEvents As Integer
        Public Property SearchText As String = String.Empty
    End Class

    ''' <summary>CommandId is chosen by Studio so that a running command can be cancelled.</summary>
    Public Class DeviceRemoteConsoleExecuteRequestDto
        Public Property DeviceId As Guid
        Public Property CommandId As Guid
        Public Property ShellKind As String = String.Empty
        Public Property CommandText As String = String.Empty
        Public Property CurrentDirectory As String = String.Empty
        Public Property Reason As String = String.Empty
    End Class

    Public Class DeviceRemoteConsoleCancelRequestDto
        Public Property DeviceId As Guid
        Public Property CommandId As Guid
        Public Property Reason As String = String.Empty
    End Class

    ''' <summary>State is "Cancelled", "AlreadyCompleted" or "NotFound".</summary>
    Public Class DeviceRemoteConsoleCancelResponseDto
        Public Property Cancelled As Boolean
        Public Property State As String = String.Empty
        Public Property StatusMessage As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
    End Class

    Public Class DeviceRemoteConsoleExecuteResponseDto
        Public Property ShellKind As String = String.Empty
        Public Property UpdatedCurrentDirectory As String = String.Empty
        Public Property DirectoryErrorMessage As String = String.Empty
        Public Property StdOut As String = String.Empty
        Public Property StdErr As String = String.Empty
        Public Property ExitCode As Integer?
        Public Property TimedOut As Boolean
        Public Property TimeoutSeconds As Integer
        Public Property Cancelled As Boolean
        Public Property ProcessStopped As Boolean
        Public Property Truncated As Boolean
        Public Property ErrorMessage As String = String.Empty
    End Class

#End Region

#Region "Remote View sessions"

    ''' <summary>Asks the Server to start Remote View on a device; port 0 lets the device choose.</summary>
    Public Class RemoteViewSessionRequestDto
        Public Property DeviceId As Guid
        Public Property DeviceName As String = String.Empty
        Public Property TargetHost As String = String.Empty
        Public Property TargetPort As Integer
        Public Property Fps As Integer
        Public Property JpegQuality As Integer
        Public Property ScalePercent As Integer
        Public Property FrameMode As RemoteViewFrameMode
        Public Property Mode As RemoteViewMode
        Public Property RequestControl As Boolean
        Public Property MonitorMode As RemoteViewMonitorMode
        Public Property MonitorIndex As Integer?
        Public Property Reason As String = String.Empty
    End Class

    Public Class RemoteViewSessionActionRequestDto
        Public Property SessionId As Guid
        Public Property Reason As String = String.Empty
    End Class

    ''' <summary>SessionToken is sent only when the session is created; the viewer presents it to the device.</summary>
    Public Class RemoteViewSessionResponseDto
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property SessionToken As String = String.Empty
        Public Property Status As RemoteViewSessionStatus
    End Class

#End Region

#Region "Licences"

    Public Class InstalledLicenceDto
        Public Property LicenceId As String = String.Empty
        Public Property CompanyName As String = String.Empty
        Public Property OrderNumber As String = String.Empty
        Public Property DeviceAllowance As Integer
        Public Property IssuedAtUtc As DateTimeOffset
        Public Property ExpiresAtUtc As DateTimeOffset?
        Public Property ValidationStatus As String = String.Empty
        Public Property RawToken As String = String.Empty
    End Class

#End Region

End Namespace

Namespace Protocol

    Public Class ComputerNameValidationResult
        Public Property IsValid As Boolean
        Public Property ErrorMessage As String = String.Empty
        Public Property NormalizedName As String = String.Empty
    End Class

    ''' <summary>
    ''' Checks a new Windows computer name against the NetBIOS limits that a rename must meet:
    ''' 1 to 15 characters, only ASCII letters, digits and hyphens, no leading or trailing hyphen,
    ''' and not made of digits alone. Surrounding white space is trimmed first.
    ''' </summary>
    Public NotInheritable Class ComputerNameValidator

        Public Const MaxLength As Integer = 15

        Private Sub New()
        End Sub

        Public Shared Function Validate(name As String) As ComputerNameValidationResult
            Dim normalized = If(name, String.Empty).Trim()
            Dim result As New ComputerNameValidationResult() With {.NormalizedName = normalized}

            If normalized.Length = 0 Then
                result.ErrorMessage = "Enter a computer name."
            ElseIf normalized.Length > MaxLength Then
                result.ErrorMessage = $"The computer name can be at most {MaxLength} characters long."
            ElseIf Not normalized.All(Function(c) (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c) Then
                result.ErrorMessage = "The computer name can contain only letters (A-Z), digits (0-9) and hyphens."
            ElseIf normalized.StartsWith("-", StringComparison.Ordinal) OrElse normalized.EndsWith("-", StringComparison.Ordinal) Then
                result.ErrorMessage = "The computer name cannot start or end with a hyphen."
            ElseIf normalized.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
                result.ErrorMessage = "The computer name cannot consist of digits only."
            Else
                result.IsValid = True
            End If

            Return result
        End Function

    End Class

End Namespace
