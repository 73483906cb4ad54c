Namespace Protocol.Admin

#Region "Audit"

    Public Class AuditEventDto
        Public Property EventId As Guid
        Public Property TimestampUtc As DateTimeOffset
        Public Property EventType As String
        Public Property Category As String
        Public Property Severity As String
        Public Property Actor As String
        Public Property ActorUsername As String
        Public Property ActorDisplayName As String
        Public Property ActorUserId As String
        Public Property ActorSessionId As Guid?
        Public Property Source As String
        Public Property SourceIp As String
        Public Property Authenticated As Boolean?
        Public Property AuthMode As String
        Public Property WindowsIdentity As String
        Public Property OperatorUsername As String
        Public Property TargetType As String
        Public Property TargetId As String
        Public Property TargetName As String
        Public Property TargetDeviceId As Guid?
        Public Property TargetDeviceName As String
        Public Property TargetGroupId As String
        Public Property TargetGroupName As String
        Public Property TaskId As String
        Public Property CommandId As Guid?
        Public Property CommandName As String
        Public Property SanitisedCommand As String
        Public Property Action As String
        Public Property Result As String
        Public Property Reason As String
        Public Property ReasonPreview As String
        Public Property Message As String
        Public Property MessagePreview As String
        Public Property SentCount As Integer?
        Public Property SkippedCount As Integer?
        Public Property FailedCount As Integer?
        Public Property SensitiveDataRedacted As Boolean?
        Public Property DetailsJson As String
    End Class

    ''' <summary>Blank filters match everything; FromUtc unset means no lower time bound.</summary>
    Public Class AuditQueryRequestDto
        Public Property Actor As String
        Public Property EventType As String
        Public Property Category As String
        Public Property Target As String
        Public Property Result As String
        Public Property SearchText As String
        Public Property FromUtc As DateTimeOffset?
        Public Property Offset As Integer
        Public Property Limit As Integer
    End Class

    Public Class AuditQueryResponseDto
        Public Property Events As List(Of AuditEventDto) = New List(Of AuditEventDto)()
        Public Property ReturnedCount As Integer
        Public Property TotalCount As Integer
        Public Property HasMore As Boolean
    End Class

    Public Class AuditEventGetRequestDto
        Public Property EventId As Guid
    End Class

    Public Class AuditEventGetResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property [Event] As AuditEventDto
    End Class

    Public Class AuditExportCsvRequestDto
        Public Property Query As AuditQueryRequestDto
        Public Property MaxRows As Integer
    End Class

    Public Class AuditExportCsvResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property CsvContent As String
        Public Property RowCount As Integer
        Public Property TotalMatchingCount As Integer
        Public Property Truncated As Boolean
    End Class

    Public Class AuditReasonRequiredActionDto
        Public Property CommandName As String
    End Class

#End Region

#Region "External tools"

    Public Class ExternalToolDto
        Public Property ToolId As Guid
        Public Property Name As String
        Public Property CommandTemplate As String
        Public Property Visibility As String
        Public Property OwnerUserId As Guid?
        Public Property CreatedByUserId As Guid?
        Public Property Enabled As Boolean
        Public Property AvailableOnManagedDevices As Boolean
        Public Property AvailableOnNetworkScanResults As Boolean
        Public Property SortOrder As Integer
        Public Property UserSortOrder As Integer?
        Public Property Hidden As Boolean
        Public Property Favourite As Boolean
        Public Property IsReadOnly As Boolean
        Public Property CreatedUtc As DateTimeOffset
        Public Property UpdatedUtc As DateTimeOffset

        Public ReadOnly Property EffectiveSortOrder As Integer
            Get
                Return If(UserSortOrder, SortOrder)
            End Get
        End Property

        Public ReadOnly Property AvailableOnDisplay As String
            Get
                Dim targets As New List(Of String)()
                If AvailableOnManagedDevices Then targets.Add("Managed devices")
                If AvailableOnNetworkScanResults Then targets.Add("Network scan results")
                Return If(targets.Count = 0, "-", String.Join(", ", targets))
            End Get
        End Property

        Public ReadOnly Property HiddenDisplay As String
            Get
                Return If(Hidden, "Yes", "No")
            End Get
        End Property

        Public ReadOnly Property FavouriteDisplay As String
            Get
                Return If(Favourite, "Yes", "No")
            End Get
        End Property
    End Class

    Public Class ExternalToolMutationRequestDto
        Public Property Tool As ExternalToolDto
        Public Property Reason As String
    End Class

    Public Class ExternalToolDeleteRequestDto
        Public Property ToolId As Guid
        Public Property Reason As String
    End Class

    Public Class ExternalToolPreferenceSetRequestDto
        Public Property ToolId As Guid
        Public Property Hidden As Boolean
        Public Property Favourite As Boolean
        Public Property SortOrder As Integer?
    End Class

    Public Class ExternalToolMutationResponseDto
        Public Property ToolId As Guid
        Public Property Message As String
    End Class

    ''' <summary>The tools the signed-in user sees, each with that user's own hidden, favourite and order.</summary>
    Public Class ExternalToolListResponseDto
        Public Property Tools As List(Of ExternalToolDto) = New List(Of ExternalToolDto)()
    End Class

#End Region

#Region "Hardware support links"

    Public Class HardwareSupportLinkFormattingDto
        Public Property Lowercase As Boolean
        Public Property RemovePunctuation As Boolean
        Public Property SpaceHandling As String
    End Class

    Public Class HardwareSupportLinkRuleDto
        Public Property Id As Guid
        Public Property Name As String
        Public Property Enabled As Boolean
        Public Property ManufacturerMatch As String
        Public Property MatchMode As String
        Public Property ManufacturerUrlTemplate As String
        Public Property ModelUrlTemplate As String
        Public Property SerialUrlTemplate As String
        Public Property ManufacturerFormatting As HardwareSupportLinkFormattingDto
        Public Property ModelFormatting As HardwareSupportLinkFormattingDto
        Public Property SerialFormatting As HardwareSupportLinkFormattingDto
        Public Property CreatedUtc As DateTimeOffset
        Public Property UpdatedUtc As DateTimeOffset
    End Class

    Public Class HardwareSupportLinkListRequestDto
    End Class

    Public Class HardwareSupportLinkListResponseDto
        Public Property Rules As List(Of HardwareSupportLinkRuleDto) = New List(Of HardwareSupportLinkRuleDto)()
    End Class

    Public Class HardwareSupportLinkMutationRequestDto
        Public Property Rule As HardwareSupportLinkRuleDto
    End Class

    Public Class HardwareSupportLinkDeleteRequestDto
        Public Property RuleId As Guid
    End Class

    Public Class HardwareSupportLinkMutationResponseDto
        Public Property RuleId As Guid
        Public Property Message As String
    End Class

    ''' <summary>Previews a draft rule against the given values without saving it.</summary>
    Public Class HardwareSupportLinkPreviewRequestDto
        Public Property Rule As HardwareSupportLinkRuleDto
        Public Property Manufacturer As String
        Public Property Model As String
        Public Property Serial As String
    End Class

    ''' <summary>One support page URL per device value; blank where no rule matched.</summary>
    Public Class HardwareSupportLinkResolveResponseDto
        Public Property ManufacturerUrl As String
        Public Property ModelUrl As String
        Public Property SerialUrl As String
    End Class

#End Region

#Region "Licences"

    Public Class LicenceSummaryGetRequestDto
    End Class

    Public Class LicenceSummaryDto
        Public Property ComplianceState As String
        Public Property FreeAllowance As Integer
        Public Property PaidAllowance As Integer
        Public Property TotalAllowance As Integer
        Public Property ApprovedActiveDeviceCount As Integer
        Public Property OverLimitBy As Integer
        Public Property RemainingCapacity As Integer
        Public Property CanManageLicensing As Boolean
        Public Property InstalledLicences As List(Of InstalledLicenceDto) = New List(Of InstalledLicenceDto)()
    End Class

    Public Class LicenceAddRequestDto
        Public Property RawToken As String
    End Class

    Public Class LicenceRemoveRequestDto
        Public Property LicenceId As String
    End Class

    Public Class LicenceMutationResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Summary As LicenceSummaryDto
    End Class

#End Region

#Region "Security posture"

    Public Class SecurityPostureSummaryGetRequestDto
    End Class

    Public Class SecurityPostureSummaryResponseDto
        Public Property GeneratedUtc As DateTimeOffset
        Public Property TotalDevices As Integer
        Public Property DevicesWithPosture As Integer
        Public Property DevicesWithoutPosture As Integer
        Public Property CriticalDevices As Integer
        Public Property AtRiskDevices As Integer
        Public Property AttentionNeededDevices As Integer
        Public Property HealthyDevices As Integer
        Public Property UnknownDevices As Integer
        Public Property ActiveFindingsTotal As Integer
        Public Property CriticalFindings As Integer
        Public Property HighFindings As Integer
        Public Property WarningFindings As Integer
        Public Property InfoFindings As Integer
        Public Property CategorySummaries As List(Of SecurityPostureCategorySummaryDto) = New List(Of SecurityPostureCategorySummaryDto)()
        Public Property TopFindings As List(Of SecurityPostureFindingSummaryDto) = New List(Of SecurityPostureFindingSummaryDto)()
    End Class

    Public Class SecurityPostureCategorySummaryDto
        Public Property Category As String
        Public Property ActiveFindingCount As Integer
        Public Property AffectedDeviceCount As Integer
        Public Property WorstSeverity As String
    End Class

    Public Class SecurityPostureFindingSummaryDto
        Public Property FindingKey As String
        Public Property Severity As String
        Public Property Category As String
        Public Property Title As String
        Public Property Recommendation As String
        Public Property AffectedDeviceCount As Integer
        Public Property OccurrenceCount As Integer
        Public Property FirstSeenUtc As DateTimeOffset?
        Public Property LastSeenUtc As DateTimeOffset?
    End Class

    Public Class SecurityPostureDeviceSearchResultDto
        Public Property DeviceId As Guid
        Public Property DeviceName As String
        Public Property PostureStatus As String
        Public Property WorstFindingTitle As String
        Public Property ActiveFindingCount As Integer
        Public Property LastPostureCollectedUtc As DateTimeOffset?
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property CurrentUser As String
        Public Property Status As String
        Public Property OccurrenceCount As Integer
        Public Property InventoryCollectedUtc As DateTimeOffset?
        Public Property WingetPackageCount As Integer
    End Class

    Public Class SecurityPostureFindingsSearchRequestDto
        Public Property Severity As String
        Public Property Category As String
        Public Property TextSearch As String
        Public Property Limit As Integer
    End Class

    Public Class SecurityPostureFindingsSearchResponseDto
        Public Property Findings As List(Of SecurityPostureFindingSummaryDto) = New List(Of SecurityPostureFindingSummaryDto)()
    End Class

    Public Class SecurityPostureDevicesSearchRequestDto
        Public Property Severity As String
        Public Property Category As String
        Public Property Status As String
        Public Property TextSearch As String
        Public Property IncludeUnknownDevices As Boolean
        Public Property Limit As Integer
    End Class

    Public Class SecurityPostureDevicesSearchResponseDto
        Public Property Devices As List(Of SecurityPostureDeviceSearchResultDto) = New List(Of SecurityPostureDeviceSearchResultDto)()
    End Class

    ''' <summary>ContextKind is "Category", "Finding" or "Device" and says which key applies.</summary>
    Public Class SecurityPostureDrilldownGetRequestDto
        Public Property ContextKind As String
        Public Property Category As String
        Public Property FindingKey As String
        Public Property DeviceId As Guid
        Public Property Severity As String
        Public Property Status As String
        Public Property TextSearch As String
    End Class

    Public Class SecurityPostureDrilldownResponseDto
        Public Property ContextKind As String
        Public Property Title As String
        Public Property Severity As String
        Public Property Category As String
        Public Property Recommendation As String
        Public Property SampleEvidence As String
        Public Property ActiveFindingCount As Integer
        Public Property AffectedDeviceCount As Integer
        Public Property LatestLastSeenUtc As DateTimeOffset?
        Public Property Findings As List(Of SecurityPostureFindingSummaryDto) = New List(Of SecurityPostureFindingSummaryDto)()
        Public Property Devices As List(Of SecurityPostureDeviceSearchResultDto) = New List(Of SecurityPostureDeviceSearchResultDto)()
        Public Property DeviceFindings As List(Of SecurityPostureFindingDto) = New List(Of SecurityPostureFindingDto)()
    End Class

#End Region

#Region "Security users, roles and permissions"

    Public Class SecurityUserDto
        Public Property UserId As Guid
        Public Property Username As String
        Public Property DisplayName As String
        Public Property IsEnabled As Boolean
        Public Property IsProtected As Boolean
        Public Property IsFullAdmin As Boolean
        Public Property MustChangePassword As Boolean
        Public Property CreatedUtc As DateTimeOffset
        Public Property LastLoginUtc As DateTimeOffset?
        Public Property Roles As List(Of String) = New List(Of String)()
        Public Property EffectivePermissions As List(Of String) = New List(Of String)()
        Public Property TwoFactorEnabled As Boolean
        Public Property TwoFactorSetupPending As Boolean
        Public Property TwoFactorRecoveryCodesRemaining As Integer
        Public Property TwoFactorEnrolledUtc As DateTimeOffset?
    End Class

    Public Class SecurityUserListRequestDto
    End Class

    Public Class SecurityUserListResponseDto
        Public Property Users As List(Of SecurityUserDto) = New List(Of SecurityUserDto)()
    End Class

    Public Class SecurityUserCreateRequestDto
        Public Property Username As String
        Public Property DisplayName As String
        Public Property Password As String
    End Class

    ''' <summary>Shared by the user update, enable, delete, password and role requests; each sets only its fields.</summary>
    Public Class SecurityUserMutationRequestDto
        Public Property Username As String
        Public Property NewUsername As String
        Public Property DisplayName As String
        Public Property IsEnabled As Boolean
        Public Property CurrentPassword As String
        Public Property Password As String
        Public Property RoleName As String
        Public Property Add As Boolean
        Public Property Reason As String
    End Class

    Public Class SecurityUserTwoFactorResetRequestDto
        Public Property Username As String
        Public Property Reason As String
    End Class

    Public Class SecurityUserMutationResponseDto
        Public Property Message As String
    End Class

    Public Class SecurityUserRoleAssignmentRequestDto
        Public Property RoleId As Guid
        Public Property Assigned As Boolean
    End Class

    Public Class SecurityRoleDto
        Public Property RoleId As Guid
        Public Property Id As Guid
        Public Property Name As String
        Public Property Description As String
        Public Property RoleType As String
        Public Property IsBuiltIn As Boolean
        Public Property IsEnabled As Boolean
        Public Property IsProtectedSystemRole As Boolean
        Public Property AssignedUserCount As Integer
        Public Property CreatedUtc As DateTimeOffset
        Public Property PermissionKeys As List(Of String) = New List(Of String)()
        Public Property Permissions As List(Of String) = New List(Of String)()
    End Class

    Public Class SecurityRoleListRequestDto
    End Class

    Public Class SecurityRoleListResponseDto
        Public Property Roles As List(Of SecurityRoleDto) = New List(Of SecurityRoleDto)()
    End Class

    Public Class SecurityRoleCreateRequestDto
        Public Property RoleName As String
        Public Property Name As String
        Public Property Description As String
        Public Property Permissions As List(Of String) = New List(Of String)()
    End Class

    Public Class SecurityRoleUpdateRequestDto
        Public Property Name As String
        Public Property Description As String
        Public Property Permissions As List(Of String) = New List(Of String)()
    End Class

    ''' <summary>Shared by the role delete, rename, copy, description and permission requests; each sets only its fields.</summary>
    Public Class SecurityRoleMutationRequestDto
        Public Property RoleName As String
        Public Property NewRoleName As String
        Public Property Description As String
        Public Property PermissionKey As String
        Public Property Add As Boolean
        Public Property Reason As String
    End Class

    Public Class SecurityRolePermissionAssignmentRequestDto
        Public Property Key As String
        Public Property Assigned As Boolean
    End Class

    Public Class SecurityRoleMutationResponseDto
    End Class

    Public Class SecurityPermissionDto
        Public Property PermissionKey As String
        Public Property DisplayName As String
        Public Property Description As String
        Public Property Category As String
        Public Property IsDangerous As Boolean
        Public Property IsBuiltIn As Boolean
    End Class

    Public Class SecurityPermissionListRequestDto
    End Class

    Public Class SecurityPermissionListResponseDto
        Public Property Permissions As List(Of SecurityPermissionDto) = New List(Of SecurityPermissionDto)()
    End Class

    Public Class SecurityConfirmationRequestDto
        Public Property Reason As String
    End Class

#End Region

End Namespace

Namespace Protocol

    ''' <summary>One finding on one device. In Alverix.Protocol beside the snapshot: DeviceWindow imports only that namespace.</summary>
    Public Class SecurityPostureFindingDto
        Public Property Severity As String
        Public Property Category As String
        Public Property Title As String
        Public Property Evidence As String
        Public Property Recommendation As String
        Public Property Source As String
        Public Property IsActive As Boolean
        Public Property IsSuppressed As Boolean
        Public Property LastSeenUtc As DateTimeOffset
    End Class

    ''' <summary>The posture a device's agent collected; unknown values stay Nothing.</summary>
    Public Class SecurityPostureSnapshotMessage
        Public Property MachineName As String
        Public Property CollectedUtc As DateTimeOffset
        Public Property CollectorVersion As String
        Public Property CollectionSucceeded As Boolean
        Public Property CollectionError As String
        Public Property CollectionWarnings As List(Of String) = New List(Of String)()
        Public Property AntivirusProductName As String
        Public Property AntivirusEnabled As Boolean?
        Public Property RealTimeProtectionEnabled As Boolean?
        Public Property AntimalwareDefinitionsLastUpdatedUtc As DateTimeOffset?
        Public Property AntimalwareDefinitionsAgeDays As Integer?
        Public Property LastQuickScanUtc As DateTimeOffset?
        Public Property FirewallDomainEnabled As Boolean?
        Public Property FirewallPrivateEnabled As Boolean?
        Public Property FirewallPublicEnabled As Boolean?
        Public Property BitLockerSystemDriveProtectionStatus As String
        Public Property SecureBootEnabled As Boolean?
        Public Property TpmPresent As Boolean?
        Public Property TpmReady As Boolean?
        Public Property PendingReboot As Boolean?
        Public Property LastInstalledUpdateUtc As DateTimeOffset?
        Public Property RdpEnabled As Boolean?
        Public Property Smb1Enabled As Boolean?
        Public Property LocalAdministrators As List(Of String) = New List(Of String)()
        Public Property LocalAdministratorsCount As Integer?
    End Class

End Namespace

Namespace Common

    ''' <summary>
    ''' The rules a new or reset password must meet. Validate returns the first failure as text
    ''' for the dialog, or an empty string when the password is acceptable.
    ''' </summary>
    Public NotInheritable Class SecurityPasswordPolicy
        Public Const MinimumLength As Integer = 12

        Private Sub New()
        End Sub

        Public Shared Function Validate(username As String,
                                        password As String,
                                        confirmPassword As String,
                                        missingPasswordMessage As String) As String
            If String.IsNullOrWhiteSpace(password) Then
                Return If(String.IsNullOrWhiteSpace(missingPasswordMessage), "Enter a password.", missingPasswordMessage)
            End If

            If password.Length < MinimumLength Then
                Return $"The password must be at least {MinimumLength} characters long."
            End If

            Dim trimmedUsername = If(username, String.Empty).Trim()
            If trimmedUsername.Length > 0 AndAlso password.IndexOf(trimmedUsername, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "The password must not contain the username."
            End If

            If Not String.Equals(password, If(confirmPassword, String.Empty), StringComparison.Ordinal) Then
                Return "Passwords do not match."
            End If

            Return String.Empty
        End Function
    End Class

End Namespace
