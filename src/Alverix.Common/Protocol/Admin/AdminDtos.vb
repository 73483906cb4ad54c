Namespace Protocol.Admin

#Region "Sign-in and two-factor"

    Public Class AdminPasswordChallengeBeginRequestDto
        Public Property Username As String
    End Class

    ''' <summary>
    ''' The proof is an HMAC-SHA256 over Nonce, keyed with the PBKDF2-SHA256 key of the password, Salt and Iterations.
    ''' </summary>
    Public Class AdminPasswordChallengeBeginResponseDto
        Public Property ChallengeId As Guid
        Public Property Salt As Byte()
        Public Property Iterations As Integer
        Public Property Nonce As Byte()
    End Class

    Public Class AdminAuthenticateProofRequestDto
        Public Property Username As String = String.Empty
        Public Property ChallengeId As Guid
        Public Property Proof As Byte()
    End Class

    Public Class AdminAuthenticateResponseDto
        Public Property Authenticated As Boolean
        Public Property State As String
        Public Property Message As String
        Public Property ChallengeId As Guid?
        Public Property ChallengeExpiresUtc As DateTimeOffset?
        Public Property UserId As Guid
        Public Property Username As String
        Public Property DisplayName As String
        Public Property Roles As List(Of String) = New List(Of String)()
        Public Property EffectivePermissions As List(Of String) = New List(Of String)()
        Public Property IsProtected As Boolean
        Public Property IsFullAdmin As Boolean
        Public Property TwoFactorMethod As String
        Public Property RecoveryCodeAllowed As Boolean
        Public Property TrustedDevicesAllowed As Boolean
        Public Property TrustedDeviceDays As Integer
        Public Property RecoveryCodes As List(Of String) = New List(Of String)()
        Public Property TrustedDeviceId As String
        Public Property TrustedDeviceToken As String
        Public Property TrustedDeviceExpiresUtc As DateTimeOffset?
    End Class

    Public Class AdminTwoFactorVerifyTotpRequestDto
        Public Property ChallengeId As Guid
        Public Property Code As String
        Public Property TrustThisDevice As Boolean
        Public Property TrustedDeviceName As String
        Public Property TrustedDeviceWindowsUserName As String
        Public Property TrustedDeviceClientLabel As String
    End Class

    Public Class AdminTwoFactorVerifyRecoveryCodeRequestDto
        Public Property ChallengeId As Guid
        Public Property RecoveryCode As String
        Public Property TrustThisDevice As Boolean
        Public Property TrustedDeviceName As String
        Public Property TrustedDeviceWindowsUserName As String
        Public Property TrustedDeviceClientLabel As String
    End Class

    Public Class AdminTwoFactorTrustedDeviceVerifyRequestDto
        Public Property ChallengeId As Guid
        Public Property TrustedDeviceId As String
        Public Property Token As String
    End Class

    Public Class AdminTwoFactorSetupBeginRequestDto
        Public Property ChallengeId As Guid
    End Class

    Public Class AdminTwoFactorSetupBeginResponseDto
        Public Property OtpAuthUri As String
        Public Property ManualKey As String
    End Class

    Public Class AdminTwoFactorSetupCompleteRequestDto
        Public Property ChallengeId As Guid
        Public Property Code As String
    End Class

    Public Class AdminTwoFactorStatusGetRequestDto
    End Class

    Public Class AdminTwoFactorStatusResponseDto
        Public Property Success As Boolean
        Public Property TwoFactorEnabled As Boolean
        Public Property EnrolledUtc As DateTimeOffset?
        Public Property LastVerifiedUtc As DateTimeOffset?
        Public Property RecoveryCodesRemaining As Integer
        Public Property TrustedDevices As List(Of AdminTwoFactorTrustedDeviceDto) = New List(Of AdminTwoFactorTrustedDeviceDto)()
        Public Property CanEnable As Boolean
        Public Property CanRegenerateRecoveryCodes As Boolean
        Public Property CanRevokeTrustedDevices As Boolean
    End Class

    ''' <summary>
    ''' The program only counts these entries, so no field of them is read.
    ''' </summary>
    Public Class AdminTwoFactorTrustedDeviceDto
    End Class

    Public Class AdminTwoFactorCurrentSetupBeginRequestDto
    End Class

    Public Class AdminTwoFactorCurrentSetupCompleteRequestDto
        Public Property Code As String
    End Class

    Public Class AdminTwoFactorRecoveryCodesRegenerateRequestDto
        Public Property VerificationCode As String
        Public Property UseRecoveryCode As Boolean
    End Class

    Public Class AdminTwoFactorRecoveryCodesRegenerateResponseDto
        Public Property Success As Boolean
        Public Property RecoveryCodes As List(Of String) = New List(Of String)()
    End Class

    Public Class ServerStatusResponseDto
        Public Property MachineName As String
        Public Property Version As String
        Public Property ConnectedClientCount As Integer
        Public Property KnownDeviceCount As Integer
        Public Property UptimeSeconds As Long
    End Class

#End Region

#Region "Agent policy"

    Public Class AgentPolicyGlobalGetRequestDto
    End Class

    Public Class AgentPolicyGlobalUpdateRequestDto
        Public Property PolicyOverride As Common.AgentPolicyOverride
        Public Property Reason As String
    End Class

    Public Class AgentPolicyGlobalResponseDto
        Public Property EffectivePolicy As Common.AgentPolicy
        Public Property StatusMessage As String
    End Class

#End Region

#Region "Console"

    Public Class ConsoleExecuteRequestDto
        Public Property CommandText As String
    End Class

    Public Class ConsoleIntellisenseGetRequestDto
        Public Property InputText As String
        Public Property CaretIndex As Integer
    End Class

    Public Class ConsoleExecuteResponseDto
        Public Property Output As ConsoleOutputDto
        Public Property StatusMessage As String
        Public Property ExitCode As Integer?
    End Class

    Public Class ConsoleOutputDto
        Public Property Lines As List(Of ConsoleOutputLineDto) = New List(Of ConsoleOutputLineDto)()

        ''' <summary>
        ''' The text of every line without colours, one line per row; derived, so it is not sent.
        ''' </summary>
        <System.Text.Json.Serialization.JsonIgnore>
        Public ReadOnly Property PlainText As String
            Get
                Return String.Join(Environment.NewLine,
                    If(Lines, New List(Of ConsoleOutputLineDto)()).Select(
                        Function(line) String.Concat(If(line?.Segments, New List(Of ConsoleOutputSegmentDto)()).Select(Function(segment) segment?.Text))))
            End Get
        End Property
    End Class

    Public Class ConsoleOutputLineDto
        Public Property Segments As List(Of ConsoleOutputSegmentDto) = New List(Of ConsoleOutputSegmentDto)()
    End Class

    Public Class ConsoleOutputSegmentDto
        Public Property Text As String
        Public Property ForegroundColor As String
        Public Property BackgroundColor As String
        Public Property IsBold As Boolean
    End Class

    Public Class ConsoleIntellisenseGetResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property SuggestedCompletion As String
        Public Property IsKnownCommand As Boolean
        Public Property MatchedCommand As String
        Public Property CommandSuggestion As String
        Public Property HelpSummary As String
        Public Property SyntaxHint As String
        Public Property Suggestions As List(Of ConsoleCommandSuggestionDto) = New List(Of ConsoleCommandSuggestionDto)()
    End Class

    Public Class ConsoleCommandSuggestionDto
        Public Property CommandName As String
        Public Property HelpSummary As String
    End Class

#End Region

#Region "Inventory"

    Public Class InventoryDashboardSummaryDto
        Public Property HardwareCoveragePercent As Double?
        Public Property SoftwareCoveragePercent As Double?
        Public Property DevicesMissingHardwareInventory As Integer
        Public Property DevicesMissingSoftwareInventory As Integer
        Public Property StaleHardwareInventory As Integer
        Public Property StaleSoftwareInventory As Integer
    End Class

    Public Class InventorySoftwareAggregateRequestDto
        Public Property SearchText As String
        Public Property StatusFilter As String
        Public Property ViewMode As String
    End Class

    Public Class InventorySoftwareAggregateResponseDto
        Public Property Items As List(Of InventorySoftwareAggregateItemDto) = New List(Of InventorySoftwareAggregateItemDto)()
    End Class

    Public Class InventorySoftwareAggregateItemDto
        Public Property Software As String
        Public Property Publisher As String
        Public Property Version As String
        Public Property Versions As String
        Public Property VersionCount As Integer
        Public Property Devices As Integer
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property Status As String
    End Class

    Public Class InventorySoftwareDevicesRequestDto
        Public Property Software As String
        Public Property Publisher As String
        Public Property Version As String
        Public Property StatusFilter As String
    End Class

    Public Class InventorySoftwareDevicesResponseDto
        Public Property Items As List(Of InventorySoftwareDeviceItemDto) = New List(Of InventorySoftwareDeviceItemDto)()
    End Class

    Public Class InventorySoftwareDeviceItemDto
        Public Property DeviceId As Guid
        Public Property Device As String
        Public Property Group As String
        Public Property Version As String
        Public Property InstallDate As String
        Public Property Status As String
        Public Property LastSeenUtc As DateTimeOffset?
    End Class

    Public Class InventoryHardwareAggregateRequestDto
        Public Property ComponentType As String
        Public Property SearchText As String
    End Class

    Public Class InventoryHardwareAggregateResponseDto
        Public Property Items As List(Of InventoryHardwareAggregateItemDto) = New List(Of InventoryHardwareAggregateItemDto)()
    End Class

    Public Class InventoryHardwareAggregateItemDto
        Public Property ComponentType As String
        Public Property Component As String
        Public Property Manufacturer As String
        Public Property Model As String
        Public Property Value1 As String
        Public Property Value2 As String
        Public Property Devices As Integer
        Public Property LastSeenUtc As DateTimeOffset?
    End Class

    Public Class InventoryHardwareDevicesRequestDto
        Public Property ComponentType As String
        Public Property Component As String
        Public Property Manufacturer As String
        Public Property Model As String
        Public Property Value1 As String
        Public Property Value2 As String
    End Class

    Public Class InventoryHardwareDevicesResponseDto
        Public Property Items As List(Of InventoryHardwareDeviceItemDto) = New List(Of InventoryHardwareDeviceItemDto)()
    End Class

    Public Class InventoryHardwareDeviceItemDto
        Public Property DeviceId As Guid
        Public Property Device As String
        Public Property Group As String
        Public Property Manufacturer As String
        Public Property Model As String
        Public Property OperatingSystem As String
        Public Property Component As String
        Public Property Value1 As String
        Public Property Value2 As String
        Public Property LastSeenUtc As DateTimeOffset?
    End Class

    Public Class InventoryChangesRequestDto
        Public Property FromUtc As DateTimeOffset?
        Public Property ToUtc As DateTimeOffset?
        Public Property Area As String
        Public Property ChangeType As String
        Public Property SearchText As String
    End Class

    Public Class InventoryChangesResponseDto
        Public Property Items As List(Of InventoryChangeItemDto) = New List(Of InventoryChangeItemDto)()
    End Class

    Public Class InventoryChangeItemDto
        Public Property EventId As Guid
        Public Property EventUtc As DateTimeOffset
        Public Property DeviceId As Guid
        Public Property Device As String
        Public Property Group As String
        Public Property Area As String
        Public Property Change As String
        Public Property Item As String
        Public Property Previous As String
        Public Property Current As String
    End Class

    Public Class InventoryExposureLookupRequestDto
        Public Property SoftwareContains As String
        Public Property PublisherContains As String
        Public Property VersionText As String
        Public Property VersionMatchMode As String
        Public Property GroupContains As String
        Public Property FromUtc As DateTimeOffset
        Public Property ToUtc As DateTimeOffset
        Public Property IncludeCurrent As Boolean
        Public Property IncludeRemoved As Boolean
    End Class

    Public Class InventoryExposureLookupResponseDto
        Public Property Items As List(Of InventoryExposureLookupItemDto) = New List(Of InventoryExposureLookupItemDto)()
    End Class

    Public Class InventoryExposureLookupItemDto
        Public Property DeviceId As Guid
        Public Property Device As String
        Public Property Group As String
        Public Property Software As String
        Public Property Publisher As String
        Public Property Version As String
        Public Property ExposureStartUtc As DateTimeOffset?
        Public Property ExposureEndUtc As DateTimeOffset?
        Public Property FirstSeenUtc As DateTimeOffset?
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property RemovedUtc As DateTimeOffset?
        Public Property ExposureStatus As String
    End Class

    Public Class InventoryCsvExportRequestDto
        Public Property ExportKind As String
        Public Property HardwareDevicesRequest As InventoryHardwareDevicesRequestDto
        Public Property SoftwareDevicesRequest As InventorySoftwareDevicesRequestDto
    End Class

    Public Class InventoryCsvExportResponseDto
        Public Property FileName As String
        Public Property CsvText As String
        Public Property TotalRows As Integer
    End Class

#End Region

#Region "Server settings and diagnostics"

    Public Class ServerSettingsMetadataGetRequestDto
    End Class

    Public Class ServerSettingsMetadataResponseDto
        Public Property Groups As List(Of ServerSettingsMetadataGroupDto) = New List(Of ServerSettingsMetadataGroupDto)()
        Public Property AuditReasonPolicy As AuditReasonPolicyDto
    End Class

    Public Class ServerSettingsMetadataGroupDto
        Public Property Key As String
        Public Property Settings As List(Of ServerSettingMetadataDto) = New List(Of ServerSettingMetadataDto)()
    End Class

    Public Class ServerSettingMetadataDto
        Public Property Key As String
        Public Property DisplayName As String
        Public Property CurrentValue As String
        Public Property Description As String
    End Class

    ''' <summary>
    ''' Which actions need an audit reason; the program names no type for it, only its members.
    ''' </summary>
    Public Class AuditReasonPolicyDto
        Public Property RequireReasonForSensitiveActions As Boolean
        Public Property MinimumReasonLength As Integer
        Public Property RequiredActions As List(Of AuditReasonRequiredActionDto) = New List(Of AuditReasonRequiredActionDto)()
    End Class

    Public Class ServerSettingsUpdateRequestDto
        Public Property ApplyMode As String
        Public Property Settings As List(Of ServerSettingsUpdateItemDto) = New List(Of ServerSettingsUpdateItemDto)()
        Public Property Reason As String
    End Class

    Public Class ServerSettingsUpdateItemDto
        Public Property Key As String
        Public Property Value As String
    End Class

    Public Class ServerSettingsUpdateResponseDto
        Public Property Metadata As ServerSettingsMetadataResponseDto
        Public Property StatusMessage As String
        Public Property Warnings As List(Of String) = New List(Of String)()
        Public Property Errors As List(Of String) = New List(Of String)()
    End Class

    Public Class ServerStartupConfigGetRequestDto
    End Class

    Public Class ServerStartupConfigResponseDto
        Public Property Content As String
        Public Property StartupFilePath As String
        Public Property FileExists As Boolean
        Public Property LastModifiedUtc As DateTimeOffset?
        Public Property FileSizeBytes As Long?
        Public Property ContentHashSha256 As String
        Public Property StatusMessage As String
        Public Property ErrorMessage As String
    End Class

    Public Class ServerStartupConfigSaveRequestDto
        Public Property Content As String
        Public Property PreviousContentHashSha256 As String
        Public Property Reason As String
    End Class

    Public Class ServerStartupConfigSaveResponseDto
        Public Property Success As Boolean
        Public Property StartupFilePath As String
        Public Property LastModifiedUtc As DateTimeOffset?
        Public Property FileSizeBytes As Long?
        Public Property ContentHashSha256 As String
        Public Property BackupPath As String
        Public Property StatusMessage As String
        Public Property Warnings As List(Of String) = New List(Of String)()
        Public Property Errors As List(Of String) = New List(Of String)()
    End Class

    Public Class SettingsDiagnosticsGetRequestDto
    End Class

    Public Class SettingsDiagnosticsResponseDto
        Public Property Network As SettingsNetworkDiagnosticsDto
        Public Property Startup As SettingsStartupDiagnosticsDto
        Public Property Audit As SettingsAuditDiagnosticsDto
        Public Property Storage As SettingsStorageDiagnosticsDto
        Public Property Paths As SettingsServerPathsDiagnosticsDto
        Public Property Certificate As SettingsCertificateDiagnosticsDto
    End Class

    Public Class SettingsNetworkDiagnosticsDto
        Public Property ClientListenerPort As Integer
        Public Property AdminListenerPort As Integer
        Public Property ClientListenerEndpoint As String
        Public Property AdminListenerEndpoint As String
        Public Property IsClientListenerRunning As Boolean
        Public Property IsAdminListenerRunning As Boolean
        Public Property ClientListenerStatus As String
        Public Property AdminListenerStatus As String
        Public Property SourceNotes As String
        Public Property Warning As String
    End Class

    Public Class SettingsStartupDiagnosticsDto
        Public Property StartupScriptPath As String
        Public Property Exists As Boolean
        Public Property Status As String
        Public Property Warning As String
        Public Property LastModifiedUtc As DateTimeOffset?
        Public Property SizeBytes As Long?
        Public Property RecognizedLineCount As Integer?
        Public Property UnknownLineCount As Integer?
        Public Property CommentOrBlankLineCount As Integer?
    End Class

    Public Class SettingsAuditDiagnosticsDto
        Public Property AuditStoreType As String
        Public Property AuditDatabasePath As String
        Public Property Exists As Boolean
        Public Property Status As String
        Public Property Warning As String
        Public Property AuditMode As String
        Public Property AuditRetentionDays As Integer
        Public Property RetentionCleanupStatus As String
        Public Property RetentionCleanupEligibleRows As Integer?
        Public Property RetentionCleanupCutoffUtc As DateTimeOffset?
        Public Property RequireReasonForSensitiveActions As Boolean
        Public Property MinimumReasonLength As Integer
        Public Property EventCount As Long
        Public Property OldestEventUtc As DateTimeOffset?
        Public Property NewestEventUtc As DateTimeOffset?
        Public Property LegacyJsonMirrorEnabled As Boolean
        Public Property LegacyJsonMirrorStatus As String
        Public Property LastWriteTimeUtc As DateTimeOffset?
        Public Property SizeBytes As Long?
    End Class

    Public Class SettingsStorageDiagnosticsDto
        Public Property Items As List(Of SettingsDiagnosticPathDto) = New List(Of SettingsDiagnosticPathDto)()
        Public Property Warning As String
    End Class

    Public Class SettingsServerPathsDiagnosticsDto
        Public Property Items As List(Of SettingsDiagnosticPathDto) = New List(Of SettingsDiagnosticPathDto)()
        Public Property Warning As String
    End Class

    Public Class SettingsDiagnosticPathDto
        Public Property DisplayName As String
        Public Property Path As String
        Public Property Exists As Boolean
        Public Property Status As String
        Public Property Warning As String
        Public Property LastWriteTimeUtc As DateTimeOffset?
        Public Property SizeBytes As Long?
    End Class

    Public Class SettingsCertificateDiagnosticsDto
        Public Property CertificateStore As String
        Public Property CertificatePath As String
        Public Property CertificateThumbprintPath As String
        Public Property Exists As Boolean
        Public Property Status As String
        Public Property Warning As String
        Public Property Subject As String
        Public Property Thumbprint As String
        Public Property NotBeforeUtc As DateTimeOffset?
        Public Property NotAfterUtc As DateTimeOffset?
    End Class

#End Region

End Namespace

Namespace Protocol

    ''' <summary>
    ''' Fifteen free-text inventory fields, numbered 1 to 15.
    ''' </summary>
    Public Class UserDefinedInventoryFields
        Public Property UserDef01 As String = String.Empty
        Public Property UserDef02 As String = String.Empty
        Public Property UserDef03 As String = String.Empty
        Public Property UserDef04 As String = String.Empty
        Public Property UserDef05 As String = String.Empty
        Public Property UserDef06 As String = String.Empty
        Public Property UserDef07 As String = String.Empty
        Public Property UserDef08 As String = String.Empty
        Public Property UserDef09 As String = String.Empty
        Public Property UserDef10 As String = String.Empty
        Public Property UserDef11 As String = String.Empty
        Public Property UserDef12 As String = String.Empty
        Public Property UserDef13 As String = String.Empty
        Public Property UserDef14 As String = String.Empty
        Public Property UserDef15 As String = String.Empty

        ''' <summary>
        ''' Never Nothing: an empty slot or a slot outside 1 to 15 gives an empty string.
        ''' </summary>
        Public Function GetValue(slot As Integer) As String
            Dim value As String
            Select Case slot
                Case 1 : value = UserDef01
                Case 2 : value = UserDef02
                Case 3 : value = UserDef03
                Case 4 : value = UserDef04
                Case 5 : value = UserDef05
                Case 6 : value = UserDef06
                Case 7 : value = UserDef07
                Case 8 : value = UserDef08
                Case 9 : value = UserDef09
                Case 10 : value = UserDef10
                Case 11 : value = UserDef11
                Case 12 : value = UserDef12
                Case 13 : value = UserDef13
                Case 14 : value = UserDef14
                Case 15 : value = UserDef15
                Case Else : value = Nothing
            End Select
            Return If(value, String.Empty)
        End Function

        Public Function HasAnyValue() As Boolean
            Return Enumerable.Range(1, 15).Any(Function(slot) Not String.IsNullOrWhiteSpace(GetValue(slot)))
        End Function

        ''' <summary>
        ''' A copy whose values are trimmed, with control characters turned into spaces; Nothing gives an empty set.
        ''' </summary>
        Public Shared Function CreateSanitized(source As UserDefinedInventoryFields) As UserDefinedInventoryFields
            If source Is Nothing Then Return New UserDefinedInventoryFields()
            Dim clean = Function(slot As Integer) New String(source.GetValue(slot).Select(Function(ch) If(Char.IsControl(ch), " "c, ch)).ToArray()).Trim()
            Return New UserDefinedInventoryFields() With {
                .UserDef01 = clean(1), .UserDef02 = clean(2), .UserDef03 = clean(3), .UserDef04 = clean(4), .UserDef05 = clean(5),
                .UserDef06 = clean(6), .UserDef07 = clean(7), .UserDef08 = clean(8), .UserDef09 = clean(9), .UserDef10 = clean(10),
                .UserDef11 = clean(11), .UserDef12 = clean(12), .UserDef13 = clean(13), .UserDef14 = clean(14), .UserDef15 = clean(15)
            }
        End Function
    End Class

End Namespace

Namespace Common

    ''' <summary>
    ''' The agent behaviour in force for a device. A new policy is the default one: everything on.
    ''' </summary>
    Public Class AgentPolicy
        Public Property ShowTrayIcon As Boolean = True
        Public Property AllowTrayExit As Boolean = True
        Public Property AllowAgentOpen As Boolean = True
        Public Property AllowRemoteView As Boolean = True
        Public Property AllowRemoteControl As Boolean = True
        Public Property ShowRemoteViewNotification As Boolean = True
        Public Property ShowRemoteControlNotification As Boolean = True
        Public Property AllowUserRemoteViewDecline As Boolean = True
        Public Property AllowUserRemoteControlDecline As Boolean = True

        Public Shared Function CreateDefault() As AgentPolicy
            Return New AgentPolicy()
        End Function
    End Class

    ''' <summary>
    ''' One level's changes to the inherited policy; Nothing in a setting means inherit.
    ''' </summary>
    Public Class AgentPolicyOverride
        Public Property ShowTrayIcon As Boolean?
        Public Property AllowTrayExit As Boolean?
        Public Property AllowAgentOpen As Boolean?
        Public Property AllowRemoteView As Boolean?
        Public Property AllowRemoteControl As Boolean?
        Public Property ShowRemoteViewNotification As Boolean?
        Public Property ShowRemoteControlNotification As Boolean?
        Public Property AllowUserRemoteViewDecline As Boolean?
        Public Property AllowUserRemoteControlDecline As Boolean?

        Public Function HasAnyValue() As Boolean
            Return ShowTrayIcon.HasValue OrElse AllowTrayExit.HasValue OrElse AllowAgentOpen.HasValue OrElse
                   AllowRemoteView.HasValue OrElse AllowRemoteControl.HasValue OrElse
                   ShowRemoteViewNotification.HasValue OrElse ShowRemoteControlNotification.HasValue OrElse
                   AllowUserRemoteViewDecline.HasValue OrElse AllowUserRemoteControlDecline.HasValue
        End Function
    End Class

    ''' <summary>
    ''' A module, so that InventoryType is reached both through Imports Alverix.Common and Imports Alverix.Common.AgentInventoryTypes.
    ''' </summary>
    Public Module AgentInventoryTypes
        ''' <summary>
        ''' Sent as its number inside device action requests.
        ''' </summary>
        Public Enum InventoryType
            Unknown = 0
            Hardware = 1
            Software = 2
        End Enum
    End Module

End Namespace
