Namespace Protocol.Admin

#Region "Uploads and file cache"

    Public Class UploadBeginRequestDto
        Public Property OriginalFileName As String
        Public Property OriginalStudioPath As String
        Public Property SizeBytes As Long
        Public Property Sha256 As String
    End Class

    Public Class UploadBeginResponseDto
        Public Property Status As String
        Public Property StatusMessage As String
        Public Property PayloadId As Guid
        Public Property UploadId As Guid
        Public Property ChunkSizeBytes As Integer
    End Class

    Public Class UploadChunkRequestDto
        Public Property UploadId As Guid
        Public Property Offset As Long
        Public Property Bytes As Byte()
    End Class

    Public Class UploadChunkResponseDto
        Public Property Status As String
        Public Property StatusMessage As String
    End Class

    Public Class UploadCompleteRequestDto
        Public Property UploadId As Guid
    End Class

    Public Class UploadCompleteResponseDto
        Public Property Status As String
        Public Property StatusMessage As String
        Public Property PayloadId As Guid
        Public Property OriginalFileName As String
        Public Property SizeBytes As Long
        Public Property Sha256 As String
    End Class

    Public Class UploadCancelRequestDto
        Public Property UploadId As Guid
        Public Property Reason As String
    End Class

    Public Class FileCacheItemDto
        Public Property PayloadId As Guid
        Public Property OriginalFileName As String
        Public Property SizeBytes As Long
        Public Property Status As String
        Public Property UploadedBy As String
        Public Property CreatedAtUtc As DateTimeOffset
        Public Property CompletedAtUtc As DateTimeOffset?
        Public Property LastUsedAtUtc As DateTimeOffset?
        Public Property Sha256 As String
        Public Property ActiveReferenceCount As Integer
        Public Property ReferenceDetail As String
    End Class

    Public Class FileSendFromPayloadRequestDto
        Public Property PayloadId As Guid
        Public Property Target As String
        Public Property DestinationPath As String
        Public Property Overwrite As Boolean
        Public Property DelayMs As Integer
        Public Property StopAfterBytes As Long?
        Public Property ServerUploadCacheReused As Boolean
        Public Property OriginalCommandText As String
        Public Property Reason As String
    End Class

    Public Class FileSendFromPayloadResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property PayloadId As Guid
        Public Property TransferId As Integer
        Public Property TransferGuid As Guid
        Public Property Target As String
        Public Property SourceFileName As String
        Public Property DestinationPath As String
        Public Property Overwrite As Boolean
    End Class

    Public Class FileCacheListRequestDto
    End Class

    Public Class FileCacheListResponseDto
        Public Property Items As List(Of FileCacheItemDto) = New List(Of FileCacheItemDto)()
    End Class

    Public Class FileCacheDeleteRequestDto
        Public Property PayloadIds As List(Of Guid) = New List(Of Guid)()
        Public Property Reason As String
    End Class

    Public Class FileCacheDeleteResponseDto
        Public Property DeletedCount As Integer
        Public Property StatusMessage As String
    End Class

#End Region

#Region "Packages"

    Public Class PackageListRequestDto
    End Class

    Public Class PackageListResponseDto
        Public Property Packages As List(Of PackageSummaryDto) = New List(Of PackageSummaryDto)()
        Public Property PackageCount As Integer
        Public Property VersionCount As Integer
        Public Property StatusMessage As String
    End Class

    Public Class PackageSummaryDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property LatestApprovedVersion As String
        Public Property Versions As List(Of PackageVersionSummaryDto) = New List(Of PackageVersionSummaryDto)()
    End Class

    Public Class PackageVersionSummaryDto
        Public Property Version As String
        Public Property ApprovalState As String
        Public Property PackageType As String
        Public Property Architecture As String
    End Class

    Public Class PackageMetadataDto
        Public Property SchemaVersion As Integer
        Public Property Product As String
        Public Property PackageId As String
        Public Property Name As String
        Public Property Notes As String
        Public Property Version As String
        Public Property Description As String
        Public Property Publisher As String
        Public Property PackageType As String
        Public Property Architecture As String
        Public Property ApprovalState As String
        Public Property ContentRoot As String
        Public Property InstallCommand As String
        Public Property InstallExpectedExitCodes As List(Of Integer) = New List(Of Integer)()
        Public Property UninstallCommand As String
        Public Property UninstallExpectedExitCodes As List(Of Integer) = New List(Of Integer)()
        Public Property DetectionJson As String
        Public Property RebootJson As String
        Public Property DeliveryJson As String
        Public Property DependenciesJson As String
        Public Property CreatedUtc As DateTimeOffset
        Public Property UpdatedUtc As DateTimeOffset
    End Class

    Public Class PackageGetRequestDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
    End Class

    Public Class PackageGetResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Package As PackageMetadataDto
    End Class

    Public Class PackageContentListRequestDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
    End Class

    Public Class PackageContentListResponseDto
        Public Property Success As Boolean
        Public Property Entries As List(Of PackageContentEntryDto) = New List(Of PackageContentEntryDto)()
    End Class

    ''' <summary>One file of a package version's content; the path uses forward slashes.</summary>
    Public Class PackageContentEntryDto
        Public Property RelativePath As String
    End Class

    Public Class PackageMetadataUpdateRequestDto
        Public Property OriginalProduct As String
        Public Property OriginalPackageId As String
        Public Property OriginalVersion As String
        Public Property Metadata As PackageMetadataDto
        Public Property Reason As String
    End Class

    Public Class PackageMetadataUpdateResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
        Public Property Package As PackageMetadataDto
    End Class

    Public Class PackageAddFromPayloadRequestDto
        Public Property PayloadId As Guid
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
        Public Property OverwriteExisting As Boolean
        Public Property OriginalCommandText As String
        Public Property Reason As String
    End Class

    Public Class PackageAddFromPayloadResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Status As String
        Public Property PayloadId As Guid
        Public Property Product As String
        Public Property PackageId As String
        Public Property Name As String
        Public Property Notes As String
        Public Property Version As String
        Public Property PackageType As String
        Public Property Architecture As String
        Public Property Sha256 As String
        Public Property SizeBytes As Long
    End Class

    Public Class PackageDownloadChunkRequestDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
        Public Property Offset As Long
        Public Property MaxBytes As Integer
    End Class

    Public Class PackageDownloadChunkResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Offset As Long
        Public Property SizeBytes As Long
        Public Property Sha256 As String
        Public Property ChunkBytes As Byte()
        Public Property IsLastChunk As Boolean
    End Class

    Public Class PackageDeleteVersionRequestDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
        Public Property Force As Boolean
        Public Property Reason As String
    End Class

    Public Class PackageDeleteVersionResponseDto
        Public Property Success As Boolean
        Public Property Message As String
    End Class

    Public Class PackageDeleteProductRequestDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property Force As Boolean
        Public Property Reason As String
    End Class

    Public Class PackageDeleteProductResponseDto
        Public Property Success As Boolean
        Public Property Message As String
    End Class

    Public Class PackageRenameProductRequestDto
        Public Property OldProduct As String
        Public Property OldPackageId As String
        Public Property NewProduct As String
        Public Property NewPackageId As String
        Public Property Reason As String
    End Class

    Public Class PackageRenameProductResponseDto
        Public Property Success As Boolean
        Public Property Message As String
    End Class

    Public Class PackageApprovalStateSetRequestDto
        Public Property Product As String
        Public Property PackageId As String
        Public Property Version As String
        Public Property ApprovalState As String
    End Class

    Public Class PackageApprovalStateSetResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property NewApprovalState As String
        Public Property Package As PackageMetadataDto
    End Class

    Public Class PackageListChangedAdminEventDto
        Public Property Product As String
        Public Property Version As String
    End Class

    Public Class PackageTaskChangedAdminEventDto
        Public Property DeviceId As Guid
    End Class

#End Region

#Region "Package policy"

    Public Class PackageAssignmentDto
        Public Property AssignmentId As Guid
        Public Property AssignmentType As String
        Public Property TargetType As String
        Public Property TargetId As String
        Public Property TargetName As String
        Public Property SourceGroup As String
        Public Property PackageId As String
        Public Property Intent As String
        Public Property VersionMode As String
        Public Property PackageVersion As String
        Public Property Enabled As Boolean
        Public Property Explanation As String
    End Class

    Public Class PackageAssignmentListRequestDto
        Public Property TargetType As String
        Public Property TargetId As String
        Public Property IncludeDisabled As Boolean
    End Class

    Public Class PackageAssignmentListResponseDto
        Public Property Assignments As List(Of PackageAssignmentDto) = New List(Of PackageAssignmentDto)()
    End Class

    Public Class PackageAssignmentMutationRequestDto
        Public Property Assignment As PackageAssignmentDto
    End Class

    Public Class PackageAssignmentMutationResponseDto
        Public Property Message As String
    End Class

    Public Class PackageAssignmentDeleteRequestDto
        Public Property AssignmentId As Guid
    End Class

    Public Class PackageAssignmentDeleteResponseDto
        Public Property Message As String
    End Class

    Public Class PackageDesiredStateGetRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class PackageDesiredStateGetResponseDto
    End Class

    Public Class PackageReconciliationRequestDto
        Public Property DeviceId As Guid
    End Class

    Public Class PackageReconciliationResponseDto
        Public Property Success As Boolean
        Public Property Message As String
        Public Property CreatedCount As Integer
        Public Property AlreadyCompliantCount As Integer
        Public Property DeferredCount As Integer
        Public Property FailedCount As Integer
        Public Property NoActionCount As Integer
        Public Property Rows As List(Of PackageReconciliationRowDto) = New List(Of PackageReconciliationRowDto)()
    End Class

    Public Class PackageReconciliationRowDto
        Public Property Product As String
        Public Property DesiredIntent As String
        Public Property DesiredVersion As String
        Public Property ActualState As String
        Public Property ActualVersion As String
        Public Property Decision As String
        Public Property Reason As String
        Public Property SourceDescription As String
        Public Property SourceAssignmentId As Guid?
        Public Property TaskId As Guid?
        Public Property FailureRetry As PackageFailureRetrySummaryDto
    End Class

    Public Class PackageFailureRetrySummaryDto
        Public Property Product As String
        Public Property PackageVersion As String
        Public Property Action As String
        Public Property Source As String
        Public Property Status As String
        Public Property FailureSummary As String
        Public Property AttemptCount As Integer
        Public Property MaxAttempts As Integer
        Public Property NextRetryUtc As DateTimeOffset?
        Public Property RelatedTaskId As Guid?
        Public Property RetryAllowed As Boolean
        Public Property ResetAllowed As Boolean
    End Class

    Public Class PackageFailureActionRequestDto
        Public Property DeviceId As Guid
        Public Property Product As String
        Public Property Version As String
        Public Property Action As String
        Public Property Source As String
    End Class

    Public Class PackageFailureActionResponseDto
        Public Property Message As String
    End Class

#End Region

#Region "Remote execute and script repository"

    Public Class RemoteExecuteStartRequestDto
        Public Property ExecutionMode As String
        Public Property CommandLine As String
        Public Property ScriptId As Guid?
        Public Property TemplateId As Guid?
        Public Property RunContext As String
        Public Property WaitForCompletion As Boolean
        Public Property TimeoutSeconds As Integer?
        Public Property WorkingDirectory As String
        Public Property Hidden As Boolean
        Public Property SuccessExitCodes As String
        Public Property FailureExitCodes As String
        Public Property ConditionEnabled As Boolean
        Public Property ConditionField As String
        Public Property ConditionOperator As String
        Public Property ConditionValue As String
        ''' <summary>The devices to run on, or else the group; set by the connection, not the dialog.</summary>
        Public Property DeviceIds As List(Of Guid) = New List(Of Guid)()
        Public Property GroupId As Guid?
        Public Property Reason As String
    End Class

    Public Class RemoteExecuteTemplateDto
        Public Property TemplateId As Guid
        Public Property Name As String
        Public Property CommandLine As String
        Public Property RunContext As String
        Public Property WaitForCompletion As Boolean
        Public Property TimeoutSeconds As Integer?
        Public Property WorkingDirectory As String
        Public Property Hidden As Boolean
    End Class

    Public Class RemoteExecuteTemplateListRequestDto
    End Class

    Public Class RemoteExecuteTemplateListResponseDto
        Public Property Templates As List(Of RemoteExecuteTemplateDto) = New List(Of RemoteExecuteTemplateDto)()
    End Class

    Public Class RemoteExecuteTemplateMutationRequestDto
        Public Property TemplateId As Guid
        Public Property Template As RemoteExecuteTemplateDto
    End Class

    Public Class RemoteExecuteTemplateMutationResponseDto
        Public Property Template As RemoteExecuteTemplateDto
    End Class

    Public Class ScriptFolderDto
        Public Property FolderId As Guid
        Public Property ParentFolderId As Guid?
        Public Property Name As String
        Public Property SortOrder As Integer
    End Class

    Public Class ScriptFolderListRequestDto
    End Class

    Public Class ScriptFolderListResponseDto
        Public Property Folders As List(Of ScriptFolderDto) = New List(Of ScriptFolderDto)()
    End Class

    Public Class ScriptFolderMutationRequestDto
        Public Property FolderId As Guid
        Public Property ParentFolderId As Guid?
        Public Property Name As String
    End Class

    Public Class ScriptFolderMutationResponseDto
        Public Property Folder As ScriptFolderDto
    End Class

    Public Class ScriptFolderDeleteRequestDto
        Public Property FolderId As Guid
    End Class

    Public Class ScriptRepositoryMutationResponseDto
    End Class

    Public Class ScriptSummaryDto
        Public Property ScriptId As Guid
        Public Property FolderId As Guid?
        Public Property Name As String
        Public Property Description As String
        Public Property ScriptType As String
        Public Property RunContext As String
        Public Property SortOrder As Integer
        Public Property ModifiedUtc As DateTimeOffset
        Public Property ModifiedDateText As String
    End Class

    Public Class ScriptDto
        Public Property ScriptId As Guid
        Public Property Name As String
        Public Property Description As String
        Public Property ScriptType As String
        Public Property RunContext As String
        Public Property CreatedBy As String
        Public Property CreatedDateText As String
        Public Property ModifiedDateText As String
        Public Property Content As String
    End Class

    Public Class ScriptListRequestDto
        Public Property FolderId As Guid?
    End Class

    Public Class ScriptListResponseDto
        Public Property Scripts As List(Of ScriptSummaryDto) = New List(Of ScriptSummaryDto)()
    End Class

    ''' <summary>One request shape for get, create, save, rename, duplicate, move and delete; each kind reads its own fields.</summary>
    Public Class ScriptMutationRequestDto
        Public Property ScriptId As Guid
        Public Property FolderId As Guid?
        Public Property Name As String
        Public Property ScriptType As String
        Public Property RunContext As String
        Public Property Script As ScriptDto
    End Class

    Public Class ScriptResponseDto
        Public Property Script As ScriptDto
    End Class

#End Region

End Namespace

Namespace Protocol

#Region "Remote View"

    Public Enum RemoteViewFrameMode
        TileDelta
    End Enum

    Public Enum RemoteViewMode
        ViewOnly
    End Enum

    Public Enum RemoteViewMonitorMode
        P1
    End Enum

    ''' <summary>None: the device starts Remote View without asking its user.</summary>
    Public Enum RemoteViewConsentMode
        None
        UserRequired
    End Enum

    ''' <summary>Pending: requested, neither ready for a viewer nor ended yet.</summary>
    Public Enum RemoteViewSessionState
        Pending
        Waiting
        Active
        ControlDenied
        ControlActive
        Declined
        TimedOut
        Blocked
        Rejected
        Interrupted
        UnsupportedSecureDesktop
        Ended
    End Enum

    Public Class RemoteViewSessionStatus
        Public Property SessionId As Guid
        Public Property State As RemoteViewSessionState
        Public Property ConsentMode As RemoteViewConsentMode
        Public Property ViewerPort As Integer?
        Public Property MediaCertificateFingerprint As String
        Public Property LastMessage As String
    End Class

    ''' <summary>The 4-byte markers that open each message of the Remote View media stream.</summary>
    Public NotInheritable Class RemoteViewMediaProtocol
        Public Shared ReadOnly HandshakeMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVHS")
        Public Shared ReadOnly HandshakeResponseMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVHA")
        Public Shared ReadOnly FrameMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVFR")
        Public Shared ReadOnly TileDeltaMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVTD")
        Public Shared ReadOnly CursorMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVCU")
        Public Shared ReadOnly ControlEnableMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVCE")
        Public Shared ReadOnly MouseInputMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVMI")
        Public Shared ReadOnly KeyboardInputMagic As Byte() = System.Text.Encoding.ASCII.GetBytes("RVKI")

        Private Sub New()
        End Sub
    End Class

#End Region

#Region "File transfer"

    ''' <summary>Device-side destination policy for file.send; an empty path means the device's default folder.</summary>
    Public NotInheritable Class FileTransferDestinationValidator
        Private Shared ReadOnly InvalidCharacters As Char() = {"<"c, ">"c, """"c, "|"c, "?"c, "*"c}

        Private Sub New()
        End Sub

        Public Shared Function ValidateDestination(path As String, ByRef errorMessage As String, allowFullPath As Boolean) As Boolean
            errorMessage = String.Empty
            If String.IsNullOrEmpty(path) Then Return True
            If String.IsNullOrWhiteSpace(path) Then
                errorMessage = "Destination path cannot be blank."
                Return False
            End If
            If path.Any(Function(ch) Char.IsControl(ch)) OrElse path.IndexOfAny(InvalidCharacters) >= 0 Then
                errorMessage = $"Destination path contains invalid characters: {path}"
                Return False
            End If

            Dim isUnc = path.StartsWith("\\", StringComparison.Ordinal) OrElse path.StartsWith("//", StringComparison.Ordinal)
            Dim hasDrive = path.Length >= 2 AndAlso path(1) = ":"c AndAlso Char.IsLetter(path(0))
            Dim isDriveRooted = hasDrive AndAlso path.Length >= 3 AndAlso (path(2) = "\"c OrElse path(2) = "/"c)
            If path.IndexOf(":"c, If(hasDrive, 2, 0)) >= 0 OrElse (hasDrive AndAlso Not isDriveRooted) Then
                errorMessage = $"Destination path has a misplaced ':': {path}"
                Return False
            End If

            Dim isRooted = isUnc OrElse hasDrive OrElse path(0) = "\"c OrElse path(0) = "/"c
            If isRooted AndAlso Not allowFullPath Then
                errorMessage = $"Destination must be a path relative to the device's transfer folder: {path}. Full paths are disabled by config.transfers.allowFullClientDestinationPaths."
                Return False
            End If
            If isRooted AndAlso Not isUnc AndAlso Not isDriveRooted Then
                errorMessage = $"Destination must be a full path with a drive or share: {path}"
                Return False
            End If

            Dim segments = path.Split({"\"c, "/"c})
            If segments.Any(Function(segment) segment = "..") Then
                errorMessage = $"Destination path may not contain '..' segments: {path}"
                Return False
            End If
            Return True
        End Function
    End Class

#End Region

End Namespace
