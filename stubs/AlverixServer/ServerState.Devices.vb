' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The devices it knows, with what their agents last reported; there are no agents, so
' nothing here changes unless an administrator's request changes it.
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property Devices As New List(Of DeviceRecord)()
    Public Property GlobalAgentPolicy As New AgentPolicy()
End Class

''' <summary>
''' One device: the summary the device list shows (the base class), the settings administrators
''' put on it, and the data its agent reported (inventories, posture, services, processes, event
''' logs). Other areas read and extend these lists: packages record tasks against devices,
''' inventory and posture views aggregate them.
''' </summary>
Public Class DeviceRecord
    Inherits DeviceSummaryDto

    Public Property FirstSeenUtc As DateTimeOffset?
    Public Property RdpPortOverride As Integer?
    Public Property AgentPolicyOverride As AgentPolicyOverride
    Public Property IdentitySecretCapable As Boolean = True
    Public Property AvailableRemoteConsoleShells As New List(Of String)()
    Public Property HardwareInventory As DeviceHardwareInventoryResponseDto
    Public Property SoftwareInventory As New List(Of DeviceSoftwareInventoryItemDto)()
    Public Property SoftwareInventoryCollectedAtUtc As DateTimeOffset?
    Public Property SecurityPosture As SecurityPostureSnapshotMessage
    Public Property SecurityFindings As New List(Of SecurityPostureFindingDto)()
    Public Property Services As New List(Of DeviceServiceRecordDto)()
    Public Property Processes As New List(Of DeviceProcessDto)()

    ''' <summary>
    ''' Every event of every log; each record names its log.
    ''' </summary>
    Public Property Events As New List(Of DeviceEventRecordDto)()

    ''' <summary>
    ''' Remote console commands run on the device, by command id, for cancel requests.
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property ConsoleCommands As New Dictionary(Of Guid, String)()

    Public ReadOnly Property IsOnline As Boolean
        Get
            Return String.Equals(Status, ServerState.DeviceOnline, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
End Class

Partial Public NotInheritable Class ServerState

    Public Const DeviceApproved As String = "Approved"
    Public Const DevicePending As String = "Pending"
    Public Const DeviceRejected As String = "Rejected"
    Public Const DeviceOnline As String = "Online"
    Public Const DeviceOffline As String = "Offline"
    Public Const DefaultRdpPort As Integer = 3389

    ''' <summary>
    ''' Every device the server knows, approved, pending and rejected; deleted ones are removed.
    ''' </summary>
    Public ReadOnly Property Devices As New List(Of DeviceRecord)()

    Public Property GlobalAgentPolicy As New AgentPolicy()

    ''' <summary>
    ''' Loads the seed sections of devices, groups, notifications and monitors.
    ''' </summary>
    Private Sub LoadDeviceAreas(seed As SeedData)
        LoadGroups(seed)
        LoadDevices(seed)
        LoadNotifications(seed)
        LoadMonitors(seed)
    End Sub

    Private Sub LoadDevices(seed As SeedData)
        GlobalAgentPolicy = If(seed.GlobalAgentPolicy, New AgentPolicy())
        For Each device In If(seed.Devices, New List(Of DeviceRecord)())
            If device.DeviceId = Guid.Empty Then device.DeviceId = Guid.NewGuid()
            device.IsApproved = String.Equals(device.ApprovalStatus, DeviceApproved, StringComparison.OrdinalIgnoreCase)
            If Not device.FirstSeenUtc.HasValue Then device.FirstSeenUtc = device.LastSeenUtc
            Devices.Add(device)
        Next
    End Sub

    Public Function FindDevice(deviceId As Guid) As DeviceRecord
        Return Devices.FirstOrDefault(Function(d) d.DeviceId = deviceId)
    End Function

    ''' <summary>
    ''' The approved devices, for areas that act only on managed devices.
    ''' </summary>
    Public Function ApprovedDevices() As IEnumerable(Of DeviceRecord)
        Return Devices.Where(Function(d) d.IsApproved)
    End Function

    Public Shared Sub SetApproval(device As DeviceRecord, approvalStatus As String)
        device.ApprovalStatus = approvalStatus
        device.IsApproved = String.Equals(approvalStatus, DeviceApproved, StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' The agent policy in force on a device: the global policy, then the overrides of its groups
    ''' from the root down, then the device's own override; the source is the last that set a value.
    ''' </summary>
    Public Function GetEffectiveAgentPolicy(device As DeviceRecord, ByRef source As String, ByRef sourceName As String) As AgentPolicy
        Dim policy = JsonProtocolSerializer.DeserializeObject(Of AgentPolicy)(JsonProtocolSerializer.SerializeObject(GlobalAgentPolicy))
        source = "Global"
        sourceName = "Global policy"
        For Each group In GetDeviceGroupChain(device)
            If ApplyAgentPolicyOverride(policy, group.AgentPolicyOverride) Then
                source = "Group"
                sourceName = group.Name
            End If
        Next
        If ApplyAgentPolicyOverride(policy, device.AgentPolicyOverride) Then
            source = "Device"
            sourceName = device.MachineName
        End If
        Return policy
    End Function

    Public Function GetEffectiveRdpPort(device As DeviceRecord, ByRef source As String, ByRef sourceName As String) As Integer
        source = "Default"
        sourceName = "Default"
        Dim port = DefaultRdpPort
        For Each group In GetDeviceGroupChain(device)
            If group.RdpPortOverride.HasValue Then
                port = group.RdpPortOverride.Value
                source = "Group"
                sourceName = group.Name
            End If
        Next
        If device.RdpPortOverride.HasValue Then
            port = device.RdpPortOverride.Value
            source = "Device"
            sourceName = device.MachineName
        End If
        Return port
    End Function

    Public Shared Function ApplyAgentPolicyOverride(policy As AgentPolicy, policyOverride As AgentPolicyOverride) As Boolean
        If policyOverride Is Nothing OrElse Not policyOverride.HasAnyValue() Then Return False
        policy.ShowTrayIcon = policyOverride.ShowTrayIcon.GetValueOrDefault(policy.ShowTrayIcon)
        policy.AllowTrayExit = policyOverride.AllowTrayExit.GetValueOrDefault(policy.AllowTrayExit)
        policy.AllowAgentOpen = policyOverride.AllowAgentOpen.GetValueOrDefault(policy.AllowAgentOpen)
        policy.AllowRemoteView = policyOverride.AllowRemoteView.GetValueOrDefault(policy.AllowRemoteView)
        policy.AllowRemoteControl = policyOverride.AllowRemoteControl.GetValueOrDefault(policy.AllowRemoteControl)
        policy.ShowRemoteViewNotification = policyOverride.ShowRemoteViewNotification.GetValueOrDefault(policy.ShowRemoteViewNotification)
        policy.ShowRemoteControlNotification = policyOverride.ShowRemoteControlNotification.GetValueOrDefault(policy.ShowRemoteControlNotification)
        policy.AllowUserRemoteViewDecline = policyOverride.AllowUserRemoteViewDecline.GetValueOrDefault(policy.AllowUserRemoteViewDecline)
        policy.AllowUserRemoteControlDecline = policyOverride.AllowUserRemoteControlDecline.GetValueOrDefault(policy.AllowUserRemoteControlDecline)
        Return True
    End Function

    ''' <summary>
    ''' Fills the fields of the summary that come from other state (group names, effective groups,
    ''' watched users) just before the device is sent.
    ''' </summary>
    Public Sub RefreshDerivedFields(device As DeviceRecord)
        device.DirectGroupIds = device.DirectGroupIds.Where(Function(id) FindGroup(id) IsNot Nothing).Distinct().ToList()
        device.GroupIds = device.DirectGroupIds.ToList()
        device.DirectGroups = device.DirectGroupIds.Select(Function(id) FindGroup(id).Name).ToList()
        device.EffectiveGroupIds = device.DirectGroupIds.SelectMany(Function(id) GetGroupAncestry(id)).Select(Function(g) g.GroupId).Distinct().ToList()
        Dim watchedUser = WatchedUsers.FirstOrDefault(Function(u) u.IsEnabled AndAlso Not String.IsNullOrWhiteSpace(device.CurrentUser) AndAlso
                                                                 String.Equals(u.UserKey, device.CurrentUser, StringComparison.OrdinalIgnoreCase))
        device.IsWatchedUserMatch = watchedUser IsNot Nothing
        device.WatchedUserKey = If(watchedUser?.UserKey, String.Empty)
    End Sub

    ''' <summary>
    ''' The device's details as Device.Get sends them: its own fields plus the effective settings.
    ''' </summary>
    Public Function ToDeviceDetails(device As DeviceRecord) As DeviceDetailsDto
        RefreshDerivedFields(device)
        Dim details = JsonProtocolSerializer.DeserializeObject(Of DeviceDetailsDto)(JsonProtocolSerializer.SerializeObject(device))
        details.LastHardwareInventoryUtc = device.HardwareInventoryCollectedAtUtc
        details.LastHardwareInventoryReceivedUtc = device.HardwareInventoryReceivedAtUtc
        details.EffectiveRdpPort = GetEffectiveRdpPort(device, details.EffectiveRdpPortSource, details.EffectiveRdpPortSourceDisplayName)
        details.EffectiveAgentPolicy = GetEffectiveAgentPolicy(device, details.EffectiveAgentPolicySource, details.EffectiveAgentPolicySourceDisplayName)
        Return details
    End Function

    ''' <summary>
    ''' The findings that count: active and not suppressed.
    ''' </summary>
    Public Shared Function GetActiveFindings(device As DeviceRecord) As List(Of SecurityPostureFindingDto)
        Return device.SecurityFindings.Where(Function(f) f.IsActive AndAlso Not f.IsSuppressed).ToList()
    End Function

    ''' <summary>
    ''' Unknown without a snapshot; otherwise the worst active finding decides: Critical, AtRisk
    ''' (High), AttentionNeeded (Warning) or Healthy.
    ''' </summary>
    Public Shared Function GetPostureStatus(device As DeviceRecord) As String
        If device.SecurityPosture Is Nothing Then Return "Unknown"
        Dim severities = GetActiveFindings(device).Select(Function(f) If(f.Severity, String.Empty)).ToList()
        If severities.Contains("Critical", StringComparer.OrdinalIgnoreCase) Then Return "Critical"
        If severities.Contains("High", StringComparer.OrdinalIgnoreCase) Then Return "AtRisk"
        If severities.Contains("Warning", StringComparer.OrdinalIgnoreCase) Then Return "AttentionNeeded"
        Return "Healthy"
    End Function

    ''' <summary>
    ''' The posture of a set of devices: device counts by status, finding counts by severity and
    ''' category, and the findings that affect most devices.
    ''' </summary>
    Public Function BuildPostureSummary(devices As IEnumerable(Of DeviceRecord)) As SecurityPostureSummaryResponseDto
        Dim list = devices.ToList()
        Dim statuses = list.Select(AddressOf GetPostureStatus).ToList()
        Dim findings = list.SelectMany(Function(d) GetActiveFindings(d).Select(Function(f) (Device:=d, Finding:=f))).ToList()
        Dim countStatus = Function(status As String) statuses.Where(Function(s) s = status).Count()
        Dim countSeverity = Function(severity As String) findings.Where(Function(f) String.Equals(f.Finding.Severity, severity, StringComparison.OrdinalIgnoreCase)).Count()
        Return New SecurityPostureSummaryResponseDto With {
            .GeneratedUtc = DateTimeOffset.UtcNow,
            .TotalDevices = list.Count,
            .DevicesWithPosture = list.Where(Function(d) d.SecurityPosture IsNot Nothing).Count(),
            .DevicesWithoutPosture = countStatus("Unknown"),
            .CriticalDevices = countStatus("Critical"),
            .AtRiskDevices = countStatus("AtRisk"),
            .AttentionNeededDevices = countStatus("AttentionNeeded"),
            .HealthyDevices = countStatus("Healthy"),
            .UnknownDevices = countStatus("Unknown"),
            .ActiveFindingsTotal = findings.Count,
            .CriticalFindings = countSeverity("Critical"),
            .HighFindings = countSeverity("High"),
            .WarningFindings = countSeverity("Warning"),
            .InfoFindings = countSeverity("Info"),
            .CategorySummaries = findings.GroupBy(Function(f) If(f.Finding.Category, String.Empty), StringComparer.OrdinalIgnoreCase).Select(Function(g) New SecurityPostureCategorySummaryDto With {
                .Category = g.Key,
                .ActiveFindingCount = g.Count(),
                .AffectedDeviceCount = g.Select(Function(f) f.Device).Distinct().Count(),
                .WorstSeverity = g.Select(Function(f) f.Finding.Severity).OrderBy(AddressOf SeverityRank).First()
            }).ToList(),
            .TopFindings = SearchPostureFindings(Nothing, Nothing, Nothing, 10, list)
        }
    End Function

    ''' <summary>
    ''' Critical 0, High 1, Warning 2, Info 3, anything else 4.
    ''' </summary>
    Public Shared Function SeverityRank(severity As String) As Integer
        Dim index = Array.FindIndex({"Critical", "High", "Warning", "Info"}, Function(s) String.Equals(s, severity, StringComparison.OrdinalIgnoreCase))
        Return If(index < 0, 4, index)
    End Function

End Class
