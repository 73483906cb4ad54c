' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Device requests: the list and details, approval, actions, settings, inventories,
' posture, services, processes and event logs. With no agents, each action changes the device's
' state here as the agent would report it, and is recorded as an active task.
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly DeviceViewPermissions As String() = {"devices.view", "studio.module.devices", "device.summary.view"}
    Private Shared ReadOnly ServiceStartupTypes As String() = {"Automatic", "AutomaticDelayedStart", "Manual", "Disabled"}

    ''' <summary>
    ''' Registers the kinds of every device-side area: devices, groups, tasks, notifications,
    ''' monitors, consoles and remote view.
    ''' </summary>
    Private Sub RegisterDevicesKinds()
        Register(Of Object)("Device.List", AddressOf ListDevices, DeviceViewPermissions)
        Register(Of DeviceGetRequestDto)("Device.Get", AddressOf GetDevice, DeviceViewPermissions)
        Register(Of DeviceActionRequestDto)("Device.Approve", AddressOf ApproveDevices, "devices.manage")
        Register(Of DeviceApproveAsRebuildRequestDto)("Device.ApproveAsRebuild", AddressOf ApproveDeviceAsRebuild, "devices.manage")
        Register(Of DeviceActionRequestDto)("Device.Reject", AddressOf RejectDevices, "devices.manage")
        Register(Of DeviceActionRequestDto)("Device.Delete", AddressOf DeleteDevices, "devices.delete")
        RegisterDeviceAction("Device.Reboot", "Reboot", AddressOf RebootDevice, "devices.reboot")
        RegisterDeviceAction("Device.Shutdown", "Shutdown", AddressOf ShutdownDevice, "devices.shutdown")
        RegisterDeviceAction("Device.Logout", "Logout", AddressOf LogoutDevice, "devices.logoff")
        RegisterDeviceAction("Device.Lock", "Lock Device", AddressOf RequireOnline, "devices.lock")
        RegisterDeviceAction("Device.Wake", "Wake Up", AddressOf WakeDevice, "devices.wake")
        RegisterDeviceAction("Device.Inventory.Refresh", "Refresh Inventory", AddressOf RefreshInventory, "device.hardware_inventory.refresh", "device.software_inventory.refresh")
        RegisterDeviceAction("Device.DnsCache.Flush", "Flush DNS Cache", AddressOf RequireOnline, "devices.flush_dns")
        RegisterDeviceAction("Device.DhcpLease.Renew", "Renew DHCP Lease", AddressOf RequireOnline, "devices.renew_dhcp")
        RegisterDeviceAction("Device.PrintQueue.Clear", "Clear Print Queue", AddressOf RequireOnline, "devices.clear_print_queue")
        RegisterDeviceAction("Device.SpeedTest.Start", "Speed Test", AddressOf RequireOnline, "device.speed_test.run")
        RegisterDeviceAction("Device.Message.Show", "Message", AddressOf RequireOnline, "devices.send_message")
        RegisterDeviceAction("Device.Identity.Secret.Require", "Require Identity Secret", AddressOf RequireIdentitySecret, "devices.manage")
        RegisterDeviceAction("Device.Identity.Secret.Optional", "Make Identity Secret Optional", AddressOf MakeIdentitySecretOptional, "devices.manage")
        RegisterDeviceAction("Device.Identity.Secret.Reset", "Reset Identity Secret", AddressOf ResetIdentitySecret, "devices.manage")
        RegisterDeviceAction("Device.Identity.Rebind.Allow", "Allow Identity Rebind", AddressOf AllowIdentityRebind, "devices.manage")
        Register(Of DeviceRdpPortOverrideUpdateRequestDto)("Device.RdpPortOverride.Update", AddressOf UpdateDeviceRdpPort, "devices.rename")
        Register(Of DeviceAgentPolicyOverrideUpdateRequestDto)("Device.AgentPolicyOverride.Update", AddressOf UpdateDeviceAgentPolicy, "agent.policy.manage")
        Register(Of AgentPolicyGlobalGetRequestDto)("AgentPolicy.Global.Get", Function(s, r) Ok(New AgentPolicyGlobalResponseDto With {.EffectivePolicy = State.GlobalAgentPolicy}), "agent.policy.manage", "Settings.View", "Settings.Agent.View")
        Register(Of AgentPolicyGlobalUpdateRequestDto)("AgentPolicy.Global.Update", AddressOf UpdateGlobalAgentPolicy, "agent.policy.manage")
        Register(Of DeviceHardwareInventoryGetRequestDto)("Device.Inventory.Hardware.Get", AddressOf GetHardwareInventory, "device.hardware_inventory.view", "devices.view")
        Register(Of DeviceSoftwareInventoryGetRequestDto)("Device.Inventory.Software.Get", AddressOf GetSoftwareInventory, "device.software_inventory.view", "devices.view")
        Register(Of DeviceSecurityPostureGetRequestDto)("Device.SecurityPosture.Get", AddressOf GetDeviceSecurityPosture, "security.posture.view")
        Register(Of DeviceSecurityPostureGetRequestDto)("Device.SecurityPosture.Findings.Get", AddressOf GetDeviceSecurityPostureFindings, "security.posture.view")
        Register(Of DeviceQueryRequestDto)("Device.Service.List", AddressOf ListServices, "device.services.view")
        Register(Of DeviceServiceActionRequestDto)("Device.Service.Start", Function(s, r) ChangeService(r, "Start"), "device.services.start")
        Register(Of DeviceServiceActionRequestDto)("Device.Service.Stop", Function(s, r) ChangeService(r, "Stop"), "device.services.stop")
        Register(Of DeviceServiceActionRequestDto)("Device.Service.Restart", Function(s, r) ChangeService(r, "Restart"), "device.services.restart")
        Register(Of DeviceServiceActionRequestDto)("Device.Service.StartupType.Set", Function(s, r) ChangeService(r, "StartupType"), "device.services.edit_startup_type")
        Register(Of DeviceQueryRequestDto)("Device.Process.List", AddressOf ListProcesses, "device.task_list.view")
        Register(Of DeviceProcessKillRequestDto)("Device.Process.Kill", AddressOf KillProcesses, "device.task_list.kill")
        Register(Of DeviceProcessStartRequestDto)("Device.Process.Start", AddressOf StartProcess, "device.task_list.start_process")
        Register(Of DeviceEventsQueryRequestDto)("Device.Events.Query", AddressOf QueryEvents, "device.event_viewer.view")
        RegisterGroupKinds()
        RegisterTaskKinds()
        RegisterNotificationKinds()
        RegisterMonitorKinds()
        RegisterConsoleKinds()
        RegisterRemoteViewKinds()
    End Sub

#Region "List, details and approval"

    Private Function ListDevices(session As AdminSession, request As Object) As AdminResponseEnvelope
        Dim devices = State.Devices.Where(Function(d) Not String.Equals(d.ApprovalStatus, ServerState.DeviceRejected, StringComparison.OrdinalIgnoreCase)).ToList()
        devices.ForEach(AddressOf State.RefreshDerivedFields)
        Return Ok(New DeviceListResponseDto With {.Devices = devices.Cast(Of DeviceSummaryDto)().ToList(), .ReturnedCount = devices.Count})
    End Function

    Private Function GetDevice(session As AdminSession, request As DeviceGetRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(If(request?.DeviceId, Guid.Empty))
        If device Is Nothing Then Return DeviceNotFound()
        Return Ok(New DeviceGetResponseDto With {.Device = State.ToDeviceDetails(device)})
    End Function

    Private Function ApproveDevices(session As AdminSession, request As DeviceActionRequestDto) As AdminResponseEnvelope
        Dim response As New DeviceApproveResponseDto()
        For Each deviceId In DeviceIdsOf(request)
            Dim device = State.FindDevice(deviceId)
            Dim failure = If(device Is Nothing, "Device not found.", If(IsPending(device), Nothing, $"{device.MachineName} is not pending approval."))
            If failure Is Nothing Then
                ServerState.SetApproval(device, ServerState.DeviceApproved)
                PushDeviceUpdated(device, "ApprovalStatus")
            End If
            response.Results.Add(New DeviceApproveResultDto With {.DeviceId = deviceId, .MachineName = If(device?.MachineName, String.Empty), .Approved = failure Is Nothing, .Message = If(failure, "Approved.")})
        Next
        response.FailedCount = response.Results.Where(Function(r) Not r.Approved).Count()
        response.StatusMessage = $"Approved {response.Results.Count - response.FailedCount} of {response.Results.Count} device(s)."
        Return Ok(response)
    End Function

    ''' <summary>
    ''' The pending record is rejected and the existing device takes over what the rebuilt client
    ''' reports about itself.
    ''' </summary>
    Private Function ApproveDeviceAsRebuild(session As AdminSession, request As DeviceApproveAsRebuildRequestDto) As AdminResponseEnvelope
        Dim pending = State.FindDevice(request.PendingDeviceId)
        Dim existing = State.FindDevice(request.ExistingDeviceId)
        If pending Is Nothing OrElse existing Is Nothing Then Return DeviceNotFound()
        If Not IsPending(pending) Then Return Fail("InvalidRequest", $"{pending.MachineName} is not pending approval.")
        If Not existing.IsApproved Then Return Fail("InvalidRequest", $"{existing.MachineName} is not an approved device.")
        ServerState.SetApproval(pending, ServerState.DeviceRejected)
        PushDeviceUpdated(pending, "ApprovalStatus")
        existing.MachineName = pending.MachineName
        existing.IpAddress = pending.IpAddress
        existing.MacAddresses = pending.MacAddresses.ToList()
        existing.SerialNumber = pending.SerialNumber
        existing.ClientVersion = pending.ClientVersion
        existing.Status = pending.Status
        existing.LastSeenUtc = pending.LastSeenUtc
        existing.IdentityState = "Rebound"
        PushDeviceUpdated(existing, "ApprovalStatus", "Status")
        Dim result As New DeviceApproveResultDto With {.DeviceId = existing.DeviceId, .MachineName = existing.MachineName, .Approved = True, .Message = "Approved as rebuild."}
        Return Ok(New DeviceApproveResponseDto With {
            .StatusMessage = $"{pending.MachineName} approved as the rebuild of the existing device record.",
            .Results = New List(Of DeviceApproveResultDto) From {result}
        })
    End Function

    Private Function RejectDevices(session As AdminSession, request As DeviceActionRequestDto) As AdminResponseEnvelope
        Dim response As New DeviceRejectResponseDto()
        For Each deviceId In DeviceIdsOf(request)
            Dim device = State.FindDevice(deviceId)
            Dim failure = If(device Is Nothing, "Device not found.", If(IsPending(device), Nothing, $"{device.MachineName} is not pending approval."))
            If failure Is Nothing Then
                ServerState.SetApproval(device, ServerState.DeviceRejected)
                PushDeviceUpdated(device, "ApprovalStatus")
            End If
            response.Results.Add(New DeviceRejectResultDto With {.DeviceId = deviceId, .MachineName = If(device?.MachineName, String.Empty), .Rejected = failure Is Nothing, .Message = If(failure, "Rejected.")})
        Next
        response.FailedCount = response.Results.Where(Function(r) Not r.Rejected).Count()
        response.StatusMessage = $"Rejected {response.Results.Count - response.FailedCount} of {response.Results.Count} device(s)."
        Return Ok(response)
    End Function

    ''' <summary>
    ''' Removes the devices; their tasks stay as history.
    ''' </summary>
    Private Function DeleteDevices(session As AdminSession, request As DeviceActionRequestDto) As AdminResponseEnvelope
        Dim response As New DeviceDeleteResponseDto()
        For Each deviceId In DeviceIdsOf(request)
            Dim device = State.FindDevice(deviceId)
            If device IsNot Nothing Then State.Devices.Remove(device)
            response.Results.Add(New DeviceDeleteResultDto With {.DeviceId = deviceId, .MachineName = If(device?.MachineName, String.Empty), .Deleted = device IsNot Nothing, .Message = If(device Is Nothing, "Device not found.", "Deleted.")})
        Next
        response.FailedCount = response.Results.Where(Function(r) Not r.Deleted).Count()
        response.StatusMessage = $"Deleted {response.Results.Count - response.FailedCount} device(s). Historical records retained."
        Return Ok(response)
    End Function

#End Region

#Region "Actions"

    ''' <summary>
    ''' A device action: each listed device gets a task that runs the action on its state; ids the
    ''' server doesn't know are reported failed without a task.
    ''' </summary>
    Private Sub RegisterDeviceAction(kind As String, title As String, action As Func(Of DeviceRecord, DeviceActionRequestDto, String), ParamArray permissions As String())
        Register(Of DeviceActionRequestDto)(kind, Function(session, request)
                                                      Dim ids = DeviceIdsOf(request)
                                                      If ids.Count = 0 Then Return Fail("InvalidRequest", "At least one DeviceId is required.")
                                                      If kind = "Device.Message.Show" AndAlso String.IsNullOrWhiteSpace(request.MessageText) Then Return Fail("InvalidRequest", "A message text is required.")
                                                      Dim tasks As New List(Of ActiveTaskDto)()
                                                      Dim unknown As New List(Of Guid)()
                                                      For Each deviceId In ids
                                                          Dim device = State.FindDevice(deviceId)
                                                          If device Is Nothing Then
                                                              unknown.Add(deviceId)
                                                          Else
                                                              tasks.Add(State.RecordDeviceTask(title, device, If(kind = "Device.Message.Show", request.MessageText, request.Reason),
                                                                                               Function(d) If(d.IsApproved, action(d, request), "The device is not approved.")))
                                                          End If
                                                      Next
                                                      Dim response = ServerState.ToActionResponse(title, tasks)
                                                      For Each deviceId In unknown
                                                          response.Results.Add(New DeviceActionResultDto With {.DeviceId = deviceId, .Message = "Device not found."})
                                                          response.FailedCount += 1
                                                      Next
                                                      Return Ok(response)
                                                  End Function, permissions)
    End Sub

    Private Shared Function RequireOnline(device As DeviceRecord, request As DeviceActionRequestDto) As String
        Return If(device.IsOnline, Nothing, $"{device.MachineName} is offline.")
    End Function

    Private Function RebootDevice(device As DeviceRecord, request As DeviceActionRequestDto) As String
        If Not device.IsOnline Then Return RequireOnline(device, request)
        device.LastBootUtc = DateTimeOffset.UtcNow
        device.CurrentUser = String.Empty
        device.CurrentUserDisplayName = String.Empty
        PushDeviceUpdated(device, "LoggedInUser")
        Return Nothing
    End Function

    Private Function ShutdownDevice(device As DeviceRecord, request As DeviceActionRequestDto) As String
        If Not device.IsOnline Then Return RequireOnline(device, request)
        device.Status = ServerState.DeviceOffline
        device.State = ServerState.DeviceOffline
        device.CurrentUser = String.Empty
        device.CurrentUserDisplayName = String.Empty
        PushDeviceUpdated(device, "Status", "LoggedInUser")
        Return Nothing
    End Function

    Private Function LogoutDevice(device As DeviceRecord, request As DeviceActionRequestDto) As String
        If Not device.IsOnline Then Return RequireOnline(device, request)
        If String.IsNullOrWhiteSpace(device.CurrentUser) Then Return $"No user is logged on to {device.MachineName}."
        device.CurrentUser = String.Empty
        device.CurrentUserDisplayName = String.Empty
        PushDeviceUpdated(device, "LoggedInUser")
        Return Nothing
    End Function

    ''' <summary>
    ''' Wake-on-LAN needs an offline device with a known MAC address; the device then reports in.
    ''' </summary>
    Private Function WakeDevice(device As DeviceRecord, request As DeviceActionRequestDto) As String
        If device.IsOnline Then Return $"{device.MachineName} is already online."
        If device.MacAddresses.All(Function(m) String.IsNullOrWhiteSpace(m)) Then Return $"No MAC address is known for {device.MachineName}."
        device.Status = ServerState.DeviceOnline
        device.State = ServerState.DeviceOnline
        device.LastSeenUtc = DateTimeOffset.UtcNow
        device.LastBootUtc = device.LastSeenUtc
        PushDeviceUpdated(device, "Status")
        Return Nothing
    End Function

    ''' <summary>
    ''' The agent collects again: the inventories keep their content and get fresh times.
    ''' </summary>
    Private Function RefreshInventory(device As DeviceRecord, request As DeviceActionRequestDto) As String
        If Not device.IsOnline Then Return RequireOnline(device, request)
        Dim now = DateTimeOffset.UtcNow
        If request.InventoryType <> InventoryType.Software Then
            device.HardwareInventoryCollectedAtUtc = now
            device.HardwareInventoryReceivedAtUtc = now
            If device.HardwareInventory IsNot Nothing Then
                device.HardwareInventory.CollectedAtUtc = now
                device.HardwareInventory.ReceivedAtUtc = now
            End If
            PushDeviceUpdated(device, "HardwareInventory")
        End If
        If request.InventoryType <> InventoryType.Hardware Then device.SoftwareInventoryCollectedAtUtc = now
        Return Nothing
    End Function

    Private Function RequireIdentitySecret(device As DeviceRecord, request As DeviceActionRequestDto) As String
        If Not device.DeviceSecretBound Then Return $"{device.MachineName} has not bound an identity secret yet."
        device.DeviceSecretRequired = True
        Return SetIdentityState(device, "SecretRequired")
    End Function

    Private Function MakeIdentitySecretOptional(device As DeviceRecord, request As DeviceActionRequestDto) As String
        device.DeviceSecretRequired = False
        Return SetIdentityState(device, If(device.DeviceSecretBound, "Bound", "Unbound"))
    End Function

    ''' <summary>
    ''' Forgets the bound secret; the client binds a new one when it next connects.
    ''' </summary>
    Private Function ResetIdentitySecret(device As DeviceRecord, request As DeviceActionRequestDto) As String
        device.DeviceSecretBound = False
        device.DeviceSecretLastVerifiedUtc = Nothing
        Return SetIdentityState(device, "ResetPending")
    End Function

    Private Function AllowIdentityRebind(device As DeviceRecord, request As DeviceActionRequestDto) As String
        Return SetIdentityState(device, "RebindAllowed")
    End Function

    Private Shared Function SetIdentityState(device As DeviceRecord, identityState As String) As String
        device.LastIdentityState = device.IdentityState
        device.LastIdentityStateUtc = DateTimeOffset.UtcNow
        device.IdentityState = identityState
        Return Nothing
    End Function

#End Region

#Region "Settings"

    Private Function UpdateDeviceRdpPort(session As AdminSession, request As DeviceRdpPortOverrideUpdateRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return DeviceNotFound()
        If request.RdpPortOverride.HasValue AndAlso (request.RdpPortOverride.Value < 1 OrElse request.RdpPortOverride.Value > 65535) Then
            Return Fail("InvalidRequest", "The RDP port must be between 1 and 65535.")
        End If
        device.RdpPortOverride = request.RdpPortOverride
        Return Ok(New DeviceRdpPortOverrideUpdateResponseDto With {
            .StatusMessage = If(request.RdpPortOverride.HasValue, $"RDP port of {device.MachineName} set to {request.RdpPortOverride.Value}.", $"RDP port override of {device.MachineName} removed."),
            .Device = State.ToDeviceDetails(device)
        })
    End Function

    Private Function UpdateDeviceAgentPolicy(session As AdminSession, request As DeviceAgentPolicyOverrideUpdateRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return DeviceNotFound()
        device.AgentPolicyOverride = If(request.PolicyOverride IsNot Nothing AndAlso request.PolicyOverride.HasAnyValue(), request.PolicyOverride, Nothing)
        Return Ok(New DeviceAgentPolicyOverrideUpdateResponseDto With {
            .StatusMessage = $"Agent policy of {device.MachineName} saved.",
            .Device = State.ToDeviceDetails(device)
        })
    End Function

    Private Function UpdateGlobalAgentPolicy(session As AdminSession, request As AgentPolicyGlobalUpdateRequestDto) As AdminResponseEnvelope
        ServerState.ApplyAgentPolicyOverride(State.GlobalAgentPolicy, request.PolicyOverride)
        Return Ok(New AgentPolicyGlobalResponseDto With {.EffectivePolicy = State.GlobalAgentPolicy, .StatusMessage = "Global agent policy saved."})
    End Function

#End Region

#Region "Inventories and posture"

    Private Function GetHardwareInventory(session As AdminSession, request As DeviceHardwareInventoryGetRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return DeviceNotFound()
        Dim inventory = If(device.HardwareInventory, New DeviceHardwareInventoryResponseDto())
        inventory.HasInventory = device.HardwareInventory IsNot Nothing
        inventory.MachineName = device.MachineName
        inventory.StatusMessage = If(inventory.HasInventory, String.Empty, $"{device.MachineName} has not reported hardware inventory yet.")
        Return Ok(inventory)
    End Function

    Private Function GetSoftwareInventory(session As AdminSession, request As DeviceSoftwareInventoryGetRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return DeviceNotFound()
        Dim search = If(request.SearchText, String.Empty).Trim()
        Dim items = device.SoftwareInventory.Where(Function(i) search.Length = 0 OrElse {i.Name, i.Publisher, i.Version}.Any(Function(v) If(v, String.Empty).Contains(search, StringComparison.OrdinalIgnoreCase))).ToList()
        Return Ok(New DeviceSoftwareInventoryResponseDto With {
            .HasInventory = device.SoftwareInventoryCollectedAtUtc.HasValue,
            .CollectedAtUtc = device.SoftwareInventoryCollectedAtUtc,
            .ReceivedAtUtc = device.SoftwareInventoryCollectedAtUtc,
            .TotalCount = device.SoftwareInventory.Count,
            .Items = items
        })
    End Function

    Private Function GetDeviceSecurityPosture(session As AdminSession, request As DeviceSecurityPostureGetRequestDto) As AdminResponseEnvelope
        Dim device = State.FindDevice(request.DeviceId)
        If device Is Nothing Then Return DeviceNotFound()
        Dim findings = ServerState.GetActiveFindings(device)
        Dim count = Function(severity As String) findings.Where(Function(f) String.Equals(f.Severity, severity, StringComparison.OrdinalIgnoreCase)).Count()
        Dim response As New DeviceSecurityPostureResponseDto With {
            .HasSnapshot = device.SecurityPosture IsNot Nothing,
            .MachineName = device.MachineName,
            .Status = ServerState.GetPostureStatus(device),
            .Snapshot = device.SecurityPosture,
            .Findings = findings,
            .CriticalCount = count("Critical"),
            .HighCount = count("High"),
            .WarningCount = count("Warning"),
            .InfoCount = count("Info")
        }
        response.StatusMessage = If(response.HasSnapshot, $"{findings.Count} active finding(s).", $"{device.MachineName} has not reported its security posture yet.")
        Return Ok(response)
    End Function

    Private Function GetDeviceSecurityPostureFindings(session As AdminSession, request As DeviceSecurityPostureGetRequestDto) As AdminResponseEnvelope
        If State.FindDevice(request.DeviceId) Is Nothing Then Return DeviceNotFound()
        Return Ok(New DeviceSecurityPostureFindingsResponseDto())
    End Function

#End Region

#Region "Services, processes and event logs"

    Private Function ListServices(session As AdminSession, request As DeviceQueryRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Return Ok(New DeviceServicesQueryResponseDto With {
            .Success = device.IsOnline,
            .UnavailableReason = If(device.IsOnline, String.Empty, $"{device.MachineName} is offline."),
            .CollectedAtUtc = DateTimeOffset.UtcNow,
            .Services = If(device.IsOnline, device.Services, New List(Of DeviceServiceRecordDto)()),
            .StatusMessage = $"{device.Services.Count} service(s)."
        })
    End Function

    ''' <summary>
    ''' Start, stop, restart or a new startup type, as the service control manager would take
    ''' them: a disabled service doesn't start, a running one doesn't start twice.
    ''' </summary>
    Private Function ChangeService(request As DeviceServiceActionRequestDto, action As String) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Dim service = device.Services.FirstOrDefault(Function(s) String.Equals(s.ServiceName, request.ServiceName, StringComparison.OrdinalIgnoreCase))
        Dim response As New DeviceServiceActionResponseDto With {
            .PreviousStatus = If(service?.Status, String.Empty),
            .PreviousStartupType = If(service?.StartupType, String.Empty)
        }
        Dim running = service IsNot Nothing AndAlso String.Equals(service.Status, "Running", StringComparison.OrdinalIgnoreCase)
        Dim failure As String = Nothing
        If Not device.IsOnline Then
            failure = $"{device.MachineName} is offline."
        ElseIf service Is Nothing Then
            failure = $"The service {request.ServiceName} does not exist on {device.MachineName}."
        ElseIf action = "StartupType" Then
            Dim startupType = ServiceStartupTypes.FirstOrDefault(Function(t) String.Equals(t, request.StartupType, StringComparison.OrdinalIgnoreCase))
            If startupType Is Nothing Then failure = $"Unknown startup type '{request.StartupType}'." Else service.StartupType = startupType
        ElseIf action <> "Stop" AndAlso String.Equals(service.StartupType, "Disabled", StringComparison.OrdinalIgnoreCase) Then
            failure = $"The service {service.DisplayName} is disabled."
        ElseIf action = "Start" AndAlso running Then
            failure = $"The service {service.DisplayName} is already running."
        ElseIf action <> "Start" AndAlso Not running Then
            failure = $"The service {service.DisplayName} is not running."
        ElseIf action <> "Start" AndAlso Not service.CanStop Then
            failure = $"The service {service.DisplayName} cannot be stopped."
        Else
            service.Status = If(action = "Stop", "Stopped", "Running")
        End If
        response.Success = failure Is Nothing
        response.ErrorMessage = If(failure, String.Empty)
        response.CurrentStatus = If(service?.Status, String.Empty)
        response.CurrentStartupType = If(service?.StartupType, String.Empty)
        response.StatusMessage = If(failure, $"{service?.DisplayName}: {action} completed.")
        Return Ok(response)
    End Function

    Private Function ListProcesses(session As AdminSession, request As DeviceQueryRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Return Ok(New DeviceProcessListResponseDto With {
            .Success = device.IsOnline,
            .UnavailableReason = If(device.IsOnline, String.Empty, $"{device.MachineName} is offline."),
            .CollectedAtUtc = DateTimeOffset.UtcNow,
            .Processes = If(device.IsOnline, device.Processes, New List(Of DeviceProcessDto)()),
            .StatusMessage = $"{device.Processes.Count} process(es)."
        })
    End Function

    Private Function KillProcesses(session As AdminSession, request As DeviceProcessKillRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Dim response As New DeviceProcessKillResponseDto()
        If Not device.IsOnline Then
            response.UnavailableReason = $"{device.MachineName} is offline."
            Return Ok(response)
        End If
        For Each processId In If(request.ProcessIds, New List(Of Integer)()).Distinct()
            Dim process = device.Processes.FirstOrDefault(Function(p) p.ProcessId = processId)
            If process IsNot Nothing Then device.Processes.Remove(process)
            response.Results.Add(New DeviceProcessKillResultDto With {
                .ProcessId = processId,
                .Success = process IsNot Nothing,
                .Status = If(process Is Nothing, "NotFound", "Killed"),
                .ErrorMessage = If(process Is Nothing, "No process with this id is running.", String.Empty)
            })
        Next
        response.SucceededCount = response.Results.Where(Function(r) r.Success).Count()
        response.StatusMessage = $"{response.SucceededCount} of {response.Results.Count} process(es) ended."
        Return Ok(response)
    End Function

    ''' <summary>
    ''' Adds the started process to the device's list, under SYSTEM or the logged-on user.
    ''' </summary>
    Private Function StartProcess(session As AdminSession, request As DeviceProcessStartRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Dim asUser = String.Equals(request.RunAs, "LoggedInUser", StringComparison.OrdinalIgnoreCase)
        Dim failure = If(Not device.IsOnline, $"{device.MachineName} is offline.",
                         If(String.IsNullOrWhiteSpace(request.CommandText), "A command is required.",
                            If(asUser AndAlso String.IsNullOrWhiteSpace(device.CurrentUser), $"No user is logged on to {device.MachineName}.", Nothing)))
        If failure IsNot Nothing Then Return Ok(New DeviceProcessStartResponseDto With {.ErrorMessage = failure, .StatusMessage = failure})
        Dim process As New DeviceProcessDto With {
            .ProcessId = If(device.Processes.Count = 0, 1000, device.Processes.Max(Function(p) p.ProcessId)) + 4,
            .ProcessName = IO.Path.GetFileName(request.CommandText.Trim(""""c).Replace("\"c, "/"c)),
            .UserName = If(asUser, device.CurrentUser, "NT AUTHORITY\SYSTEM"),
            .StartedAtUtc = DateTimeOffset.UtcNow,
            .Path = request.CommandText,
            .CommandLine = $"{request.CommandText} {request.Arguments}".Trim()
        }
        device.Processes.Add(process)
        Return Ok(New DeviceProcessStartResponseDto With {.Success = True, .ProcessId = process.ProcessId, .StatusMessage = $"Started {process.ProcessName} (PID {process.ProcessId}) on {device.MachineName}."})
    End Function

    ''' <summary>
    ''' Newest first, filtered by log, level and text, at most MaxEvents (1 to 500, default 200).
    ''' Levels: Critical 1, Error 1-2, Warning 3, Information 0 or 4, Verbose 5.
    ''' </summary>
    Private Function QueryEvents(session As AdminSession, request As DeviceEventsQueryRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Dim logName = If(String.IsNullOrWhiteSpace(request.LogName), "Application", request.LogName.Trim())
        Dim search = If(request.SearchText, String.Empty).Trim()
        Dim levels As Integer() = Nothing
        Select Case If(request.Level, String.Empty).Trim().ToUpperInvariant()
            Case "CRITICAL" : levels = {1}
            Case "ERROR" : levels = {1, 2}
            Case "WARNING" : levels = {3}
            Case "INFORMATION" : levels = {0, 4}
            Case "VERBOSE" : levels = {5}
        End Select
        Dim response As New DeviceEventsQueryResponseDto With {.LogName = logName, .SearchText = search, .CollectedAtUtc = DateTimeOffset.UtcNow, .Success = device.IsOnline}
        If Not device.IsOnline Then
            response.UnavailableReason = $"{device.MachineName} is offline."
            Return Ok(response)
        End If
        response.Events = device.Events.
            Where(Function(e) String.Equals(e.LogName, logName, StringComparison.OrdinalIgnoreCase)).
            Where(Function(e) levels Is Nothing OrElse levels.Contains(e.Level.GetValueOrDefault())).
            Where(Function(e) search.Length = 0 OrElse {e.Message, e.ProviderName, e.EventId.ToString()}.Any(Function(v) If(v, String.Empty).Contains(search, StringComparison.OrdinalIgnoreCase))).
            OrderByDescending(Function(e) e.TimeCreatedUtc).
            Take(If(request.MaxEvents < 1, 200, Math.Min(500, request.MaxEvents))).ToList()
        response.StatusMessage = $"{response.Events.Count} event(s)."
        Return Ok(response)
    End Function

    ''' <summary>
    ''' A live query needs an approved device; whether it is online is answered in the reply.
    ''' </summary>
    Private Function CheckLiveQuery(deviceId As Guid, ByRef device As DeviceRecord) As AdminResponseEnvelope
        device = State.FindDevice(deviceId)
        If device Is Nothing Then Return DeviceNotFound()
        If Not device.IsApproved Then Return Fail("InvalidRequest", $"{device.MachineName} is not approved.")
        Return Nothing
    End Function

#End Region

    Private Shared Function DeviceIdsOf(request As DeviceActionRequestDto) As List(Of Guid)
        Return If(request?.DeviceIds, New List(Of Guid)()).Where(Function(id) id <> Guid.Empty).Distinct().ToList()
    End Function

    Private Shared Function IsPending(device As DeviceRecord) As Boolean
        Return String.Equals(device.ApprovalStatus, ServerState.DevicePending, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function DeviceNotFound() As AdminResponseEnvelope
        Return Fail("NotFound", "The device was not found.")
    End Function

    ''' <summary>
    ''' Tells every signed-in Studio what changed on a device; a watched device going online or
    ''' offline also raises a notification when watched notifications are on.
    ''' </summary>
    Friend Sub PushDeviceUpdated(device As DeviceRecord, ParamArray changedFields As String())
        Dim unused = BroadcastEventAsync("DeviceUpdated", New DeviceUpdatedAdminEventDto With {
            .DeviceId = device.DeviceId,
            .ChangedFields = changedFields.ToList(),
            .ApprovalStatus = device.ApprovalStatus,
            .Status = device.Status,
            .LoggedInUser = device.CurrentUser,
            .LastSeenUtc = device.LastSeenUtc,
            .HardwareInventoryCollectedAtUtc = device.HardwareInventoryCollectedAtUtc,
            .HardwareInventoryReceivedAtUtc = device.HardwareInventoryReceivedAtUtc,
            .WindowsUpdateState = device.WindowsUpdateState
        })
        If device.IsWatched AndAlso changedFields.Contains("Status") AndAlso State.NotificationSettings.WatchedNotificationsEnabled Then
            Notify("Watched", If(device.IsOnline, "Info", "Warning"), $"Watched device {If(device.IsOnline, "online", "offline")}", $"{device.MachineName} is now {device.Status}.")
        End If
    End Sub

End Class
