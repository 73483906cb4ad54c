Imports Alverix.Common

Namespace Protocol.Admin

#Region "Active tasks"

    Public Class ActiveTaskDto
        Public Property TaskId As String = String.Empty
        Public Property TaskType As String = String.Empty
        Public Property Direction As String = String.Empty
        Public Property TargetDeviceId As Guid
        Public Property Target As String = String.Empty
        Public Property ItemName As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property ProgressPercent As Decimal?
        Public Property BytesDone As Long?
        Public Property BytesTotal As Long?
        Public Property StartedAtUtc As DateTimeOffset?
        Public Property UpdatedAtUtc As DateTimeOffset?
        Public Property CompletedAtUtc As DateTimeOffset?
        Public Property ResultSummary As String = String.Empty
        Public Property IsActive As Boolean
        Public Property IsWaiting As Boolean
        Public Property IsFailed As Boolean
        Public Property IsCompleted As Boolean
        Public Property CanClear As Boolean
        Public Property CanRetry As Boolean
        Public Property RetryUnavailableReason As String = String.Empty
        Public Property Source As String = String.Empty
    End Class

    Public Class ActiveTasksListResponseDto
        Public Property Tasks As List(Of ActiveTaskDto) = New List(Of ActiveTaskDto)()
    End Class

    ''' <summary>Each reference is "Source|TaskId", as the task list builds it.</summary>
    Public Class ActiveTaskActionRequestDto
        Public Property TaskReferences As List(Of String) = New List(Of String)()
    End Class

    Public Class ActiveTaskActionResponseDto
        Public Property StatusMessage As String = String.Empty
        Public Property AffectedCount As Integer
    End Class

#End Region

#Region "Dashboard"

    Public Class DashboardSummaryDto
        Public Property GeneratedAtUtc As DateTimeOffset
        Public Property DeviceSummary As DeviceDashboardSummaryDto
        Public Property MonitorSummary As MonitorDashboardSummaryDto
        Public Property AlertSummary As AlertDashboardSummaryDto
        Public Property TaskSummary As TaskDashboardSummaryDto
        Public Property InventorySummary As InventoryDashboardSummaryDto
        Public Property WatchedObjectsSummary As WatchedObjectsDashboardSummaryDto
        Public Property ClientIdentitySummary As ClientIdentityDashboardSummaryDto
        Public Property ScanSummary As ScanDashboardSummaryDto
        Public Property EstateInsights As EstateInsightsDashboardDto
    End Class

    Public Class MonitorDashboardSummaryDto
        Public Property Total As Integer
        Public Property Up As Integer
        Public Property Warning As Integer
        Public Property Down As Integer
        Public Property Paused As Integer
        Public Property AverageAvailability24h As Double?
    End Class

    Public Class AlertDashboardSummaryDto
        Public Property Active As Integer
        Public Property Unacknowledged As Integer
        Public Property Warning As Integer
        Public Property DownOrCritical As Integer
    End Class

    Public Class TaskDashboardSummaryDto
        Public Property Running As Integer
        Public Property Pending As Integer
        Public Property Successful24h As Integer
        Public Property Failed24h As Integer
        Public Property Cancelled24h As Integer?
        Public Property SuccessRate24h As Double?
    End Class

    Public Class WatchedObjectsDashboardSummaryDto
        Public Property WatchedDevicesTotal As Integer
        Public Property WatchedDevicesOnline As Integer
        Public Property WatchedDevicesOfflineOrNotSeen As Integer
        Public Property WatchedUsersTotal As Integer
        Public Property WatchedUsersOnline As Integer
        Public Property WatchedUsersNotSeen As Integer
    End Class

    ''' <summary>The dashboard reads this section as DashboardSummaryDto.ScanSummary; no other name for it exists.</summary>
    Public Class ScanDashboardSummaryDto
        Public Property DevicesDiscovered As Integer?
        Public Property LastScanUtc As DateTimeOffset?
    End Class

    Public Class EstateInsightsDashboardDto
        Public Property OperatingSystems As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property WindowsVersions As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property WindowsBuilds As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property CpuModels As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property RamBuckets As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property DeviceManufacturers As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property DeviceModels As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
        Public Property DiskFreeSpaceBuckets As List(Of DashboardMetricBucketDto) = New List(Of DashboardMetricBucketDto)()
    End Class

    Public Class DashboardMetricBucketDto
        Public Property Label As String = String.Empty
        Public Property Count As Integer
        Public Property Percent As Double
        Public Property Category As String = String.Empty
    End Class

#End Region

#Region "Groups"

    Public Class GroupListRequestDto
        Public Property IncludeEmptyGroups As Boolean
    End Class

    Public Class GroupListResponseDto
        Public Property Groups As List(Of GroupSummaryDto) = New List(Of GroupSummaryDto)()
        Public Property ReturnedCount As Integer
    End Class

    Public Class GroupSummaryDto
        Public Property GroupId As Guid
        Public Property ParentGroupId As Guid?
        Public Property Name As String = String.Empty
        Public Property FullPath As String = String.Empty
        Public Property IsSystemOwned As Boolean
        Public Property IsDynamicMembership As Boolean
        Public Property SystemViewKey As String = String.Empty
        Public Property MemberCount As Integer
        Public Property RecursiveMemberCount As Integer
    End Class

    Public Class GroupDetailsGetRequestDto
        Public Property GroupId As Guid
    End Class

    Public Class GroupDetailsResponseDto
        Public Property Name As String = String.Empty
        Public Property FullPath As String = String.Empty
        Public Property ParentGroupName As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property DirectDeviceCount As Integer
        Public Property EffectiveDeviceCount As Integer
        Public Property ChildGroupCount As Integer
        Public Property IsDynamicMembership As Boolean
        Public Property IsSystemOwned As Boolean
        Public Property CreatedAtUtc As DateTimeOffset?
        Public Property UpdatedAtUtc As DateTimeOffset?
        Public Property RdpPortOverride As Integer?
        Public Property EffectiveRdpPort As Integer
        Public Property EffectiveRdpPortSource As String = String.Empty
        Public Property EffectiveRdpPortSourceDisplayName As String = String.Empty
        Public Property AgentPolicyOverride As AgentPolicyOverride
        Public Property EffectiveAgentPolicy As AgentPolicy
        Public Property EffectiveAgentPolicySource As String = String.Empty
        Public Property EffectiveAgentPolicySourceDisplayName As String = String.Empty
    End Class

    Public Class GroupRdpPortOverrideUpdateRequestDto
        Public Property GroupId As Guid
        Public Property RdpPortOverride As Integer?
        Public Property Reason As String = String.Empty
    End Class

    Public Class GroupRdpPortOverrideUpdateResponseDto
        Public Property Group As GroupDetailsResponseDto
        Public Property StatusMessage As String = String.Empty
    End Class

    Public Class GroupAgentPolicyOverrideUpdateRequestDto
        Public Property GroupId As Guid
        Public Property PolicyOverride As AgentPolicyOverride
        Public Property Reason As String = String.Empty
    End Class

    Public Class GroupAgentPolicyOverrideUpdateResponseDto
        Public Property Group As GroupDetailsResponseDto
        Public Property StatusMessage As String = String.Empty
    End Class

    Public Class GroupDevicesGetRequestDto
        Public Property GroupId As Guid
        Public Property IncludeNested As Boolean
        Public Property Limit As Integer
    End Class

    Public Class GroupDevicesResponseDto
        Public Property Devices As List(Of GroupDeviceDto) = New List(Of GroupDeviceDto)()
    End Class

    Public Class GroupDeviceDto
        Public Property DeviceId As Guid
        Public Property DeviceName As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property ApprovalStatus As String = String.Empty
        Public Property CurrentUser As String = String.Empty
        Public Property MembershipKind As String = String.Empty
        Public Property LastSeenUtc As DateTimeOffset?
    End Class

    Public Class GroupSecurityPostureSummaryGetRequestDto
        Public Property GroupId As Guid
    End Class

    Public Class GroupSecurityPostureSummaryResponseDto
        Public Property Summary As SecurityPostureSummaryResponseDto
        Public Property DevicesNeedingAttention As List(Of SecurityPostureDeviceSearchResultDto) = New List(Of SecurityPostureDeviceSearchResultDto)()
    End Class

    Public Class GroupCreateRequestDto
        Public Property Name As String = String.Empty
        Public Property ParentGroupId As Guid?
    End Class

    Public Class GroupRenameRequestDto
        Public Property GroupId As Guid
        Public Property NewName As String = String.Empty
    End Class

    Public Class GroupMoveRequestDto
        Public Property GroupId As Guid
        Public Property ParentGroupId As Guid?
    End Class

    Public Class GroupDeleteRequestDto
        Public Property GroupId As Guid
    End Class

    Public Class GroupMutationResponseDto
        Public Property Group As GroupSummaryDto
        Public Property StatusMessage As String = String.Empty
    End Class

    ''' <summary>Addresses either a group (GroupId) or a system view such as the watched list (TargetKind "SystemView" with SystemViewKey).</summary>
    Public Class GroupMembershipChangeRequestDto
        Public Property GroupId As Guid
        Public Property TargetKind As String = String.Empty
        Public Property SystemViewKey As String = String.Empty
        Public Property DeviceIds As List(Of Guid) = New List(Of Guid)()
    End Class

    Public Class GroupMembershipChangeResponseDto
        Public Property StatusMessage As String = String.Empty
    End Class

    Public Class GroupPackageListRequestDto
        Public Property GroupId As Guid
    End Class

    Public Class GroupPackageListResponseDto
        Public Property Packages As List(Of GroupPackageRowDto) = New List(Of GroupPackageRowDto)()
        Public Property Message As String = String.Empty
    End Class

    Public Class GroupPackageRowDto
        Public Property Product As String = String.Empty
        Public Property PackageType As String = String.Empty
        Public Property LatestApprovedVersion As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property LastActionResult As String = String.Empty
        Public Property PendingOperation As String = String.Empty
        Public Property RequiredByPolicy As Boolean
        Public Property DeviceCount As Integer?
        Public Property InstalledCount As Integer?
        Public Property MissingCount As Integer?
        Public Property UpdateAvailableCount As Integer?
        Public Property PendingCount As Integer?
        Public Property FailedCount As Integer?
    End Class

    Public Class GroupPackageActionRequestDto
        Public Property GroupId As Guid
        Public Property Product As String = String.Empty
        Public Property Version As String = String.Empty
    End Class

    Public Class GroupPackageActionResponseDto
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
    End Class

#End Region

#Region "Monitors"

    Public Class MonitorTargetDto
        Public Property MonitorId As Guid
        Public Property Name As String = String.Empty
        Public Property TargetHost As String = String.Empty
        Public Property CheckType As String = String.Empty
        Public Property TargetType As String = String.Empty
        Public Property MonitorKind As String = String.Empty
        Public Property Port As Integer?
        Public Property IntervalSeconds As Integer
        Public Property TimeoutMilliseconds As Integer
        Public Property WarningThresholdMs As Integer?
        Public Property DownAfterFailures As Integer
        Public Property IsEnabled As Boolean
        Public Property LinkedDeviceId As Guid?
        Public Property CurrentStatus As String = String.Empty
        Public Property ConsecutiveFailures As Integer
        Public Property LastResponseTimeMs As Integer?
        Public Property LastCheckedUtc As DateTimeOffset?
        Public Property LastSuccessUtc As DateTimeOffset?
        Public Property LastFailureUtc As DateTimeOffset?
        Public Property LastFailureReason As String = String.Empty
        Public Property AvailabilityPercent As Double?
    End Class

    ''' <summary>The editable settings of a monitor, sent on create and update.</summary>
    Public Class MonitorTargetMutationDto
        Public Property Name As String = String.Empty
        Public Property TargetHost As String = String.Empty
        Public Property CheckType As String = String.Empty
        Public Property TargetType As String = String.Empty
        Public Property MonitorKind As String = String.Empty
        Public Property Port As Integer?
        Public Property IntervalSeconds As Integer
        Public Property TimeoutMilliseconds As Integer
        Public Property WarningThresholdMs As Integer?
        Public Property DownAfterFailures As Integer
        Public Property IsEnabled As Boolean
        Public Property LinkedDeviceId As Guid?
    End Class

    Public Class MonitorListRequestDto
        Public Property IncludeDisabled As Boolean
    End Class

    Public Class MonitorListResponseDto
        Public Property Monitors As List(Of MonitorTargetDto) = New List(Of MonitorTargetDto)()
        Public Property Message As String = String.Empty
    End Class

    Public Class MonitorGetRequestDto
        Public Property MonitorId As Guid
    End Class

    Public Class MonitorGetResponseDto
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property Monitor As MonitorTargetDto
    End Class

    Public Class MonitorCreateRequestDto
        Public Property Monitor As MonitorTargetMutationDto
    End Class

    Public Class MonitorCreateResponseDto
        Public Property Message As String = String.Empty
    End Class

    Public Class MonitorUpdateRequestDto
        Public Property MonitorId As Guid
        Public Property Monitor As MonitorTargetMutationDto
        Public Property Reason As String = String.Empty
    End Class

    Public Class MonitorUpdateResponseDto
        Public Property Message As String = String.Empty
    End Class

    Public Class MonitorDeleteRequestDto
        Public Property MonitorId As Guid
        Public Property Reason As String = String.Empty
    End Class

    Public Class MonitorDeleteResponseDto
    End Class

    Public Class MonitorGetHistoryRequestDto
        Public Property MonitorId As Guid
        Public Property Limit As Integer
    End Class

    Public Class MonitorGetHistoryResponseDto
        Public Property Points As List(Of MonitorHistoryPointDto) = New List(Of MonitorHistoryPointDto)()
    End Class

    Public Class MonitorHistoryPointDto
        Public Property CheckedUtc As DateTimeOffset
        Public Property Status As String = String.Empty
        Public Property Success As Boolean
        Public Property ResponseTimeMs As Integer?
        Public Property FailureReason As String = String.Empty
    End Class

    Public Class MonitorGetStatusEventsRequestDto
        Public Property MonitorId As Guid
        Public Property Limit As Integer
    End Class

    Public Class MonitorGetStatusEventsResponseDto
        Public Property Events As List(Of MonitorStatusEventDto) = New List(Of MonitorStatusEventDto)()
    End Class

    Public Class MonitorStatusEventDto
        Public Property ChangedUtc As DateTimeOffset
        Public Property PreviousStatus As String = String.Empty
        Public Property NewStatus As String = String.Empty
        Public Property Reason As String = String.Empty
        Public Property ResponseTimeMs As Integer?
    End Class

    Public Class MonitorGetSummaryRequestDto
    End Class

    Public Class MonitorGetSummaryResponseDto
        Public Property Summary As MonitorSummaryDto
    End Class

    Public Class MonitorSummaryDto
        Public Property Total As Integer
        Public Property Up As Integer
        Public Property Warning As Integer
        Public Property Down As Integer
        Public Property Paused As Integer
    End Class

    Public Class MonitorAlertsListRequestDto
        Public Property IncludeAcknowledged As Boolean
        Public Property Limit As Integer
    End Class

    Public Class MonitorAlertsListResponseDto
        Public Property Alerts As List(Of MonitorAlertDto) = New List(Of MonitorAlertDto)()
    End Class

    Public Class MonitorAlertDto
        Public Property AlertId As Guid
        Public Property MonitorId As Guid
        Public Property MonitorName As String = String.Empty
        Public Property CreatedUtc As DateTimeOffset
        Public Property Severity As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property IsAcknowledged As Boolean
    End Class

    Public Class MonitorAlertAcknowledgeRequestDto
        Public Property AlertId As Guid
    End Class

    Public Class MonitorAlertAcknowledgeManyRequestDto
        Public Property AlertIds As List(Of Guid) = New List(Of Guid)()
    End Class

    Public Class MonitorAlertAcknowledgeResponseDto
    End Class

#End Region

#Region "Notifications"

    Public Class NotificationDto
        Public Property NotificationId As Guid
        Public Property CreatedUtc As DateTimeOffset
        Public Property Category As String = String.Empty
        Public Property Severity As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property IsRead As Boolean
        Public Property ReadUtc As DateTimeOffset?
        Public Property PayloadJson As String = String.Empty
    End Class

    Public Class NotificationCreatedAdminEventDto
        Public Property Notification As NotificationDto
    End Class

    Public Class NotificationListRecentRequestDto
        Public Property Limit As Integer
        Public Property IncludeRead As Boolean
    End Class

    Public Class NotificationListRecentResponseDto
        Public Property Notifications As List(Of NotificationDto) = New List(Of NotificationDto)()
    End Class

    ''' <summary>Without ids (Notification.MarkAllRead) it applies to every notification; IsRead False marks unread.</summary>
    Public Class NotificationMarkReadRequestDto
        Public Property NotificationIds As List(Of Guid) = New List(Of Guid)()
        Public Property IsRead As Boolean = True
    End Class

    Public Class NotificationMarkReadResponseDto
    End Class

    Public Class NotificationDeleteRequestDto
        Public Property NotificationIds As List(Of Guid) = New List(Of Guid)()
    End Class

    Public Class NotificationDeleteResponseDto
    End Class

    Public Class NotificationSettingsGetRequestDto
    End Class

    Public Class NotificationSettingsSetRequestDto
        Public Property WatchedNotificationsEnabled As Boolean
        Public Property WatchedNotifyInStudio As Boolean
        Public Property WatchedPopupEnabled As Boolean
        Public Property TransferNotificationsEnabled As Boolean
        Public Property PackageNotificationsEnabled As Boolean
    End Class

    Public Class NotificationSettingsResponseDto
        Public Property WatchedNotificationsEnabled As Boolean
        Public Property WatchedNotifyInStudio As Boolean
        Public Property WatchedPopupEnabled As Boolean
        Public Property TransferNotificationsEnabled As Boolean
        Public Property PackageNotificationsEnabled As Boolean
        Public Property StatusMessage As String = String.Empty
    End Class

#End Region

#Region "Watched users"

    Public Class WatchedUserDto
        Public Property UserKey As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property IsEnabled As Boolean
        Public Property IsOnline As Boolean
        Public Property CurrentDeviceName As String = String.Empty
        Public Property LastSeenUtc As DateTimeOffset?
    End Class

    Public Class WatchedUserListRequestDto
        Public Property IncludeDisabled As Boolean
    End Class

    Public Class WatchedUserListResponseDto
        Public Property Users As List(Of WatchedUserDto) = New List(Of WatchedUserDto)()
    End Class

    Public Class WatchedUserAddRequestDto
        Public Property UserKey As String = String.Empty
        Public Property DisplayName As String = String.Empty
    End Class

    Public Class WatchedUserRemoveRequestDto
        Public Property UserKey As String = String.Empty
    End Class

    Public Class WatchedUserMutationResponseDto
    End Class

#End Region

End Namespace
