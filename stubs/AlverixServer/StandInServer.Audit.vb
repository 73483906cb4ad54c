' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Audit queries, single events and CSV export, and the audit of the changes made by
' the device and package areas.
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const AuditViewPermission As String = "device.audit_log.view"
    Private Const AuditDefaultPageSize As Integer = 100
    Private Const AuditExportDefaultRows As Integer = 5000

    Private Sub RegisterAuditKinds()
        Register(Of AuditQueryRequestDto)("Audit.Query", AddressOf QueryAudit, AuditViewPermission)
        Register(Of AuditEventGetRequestDto)("Audit.Event.Get", AddressOf GetAuditEvent, AuditViewPermission)
        Register(Of AuditExportCsvRequestDto)("Audit.ExportCsv", AddressOf ExportAuditCsv, AuditViewPermission)
    End Sub

    ''' <summary>
    ''' One page of the matching events, newest first, from Offset; a Limit of 0 or less takes
    ''' the default page size.
    ''' </summary>
    Private Function QueryAudit(session As AdminSession, request As AuditQueryRequestDto) As AdminResponseEnvelope
        Dim matching = State.QueryAudit(request)
        Dim offset = Math.Max(0, If(request?.Offset, 0))
        Dim limit = If(request Is Nothing OrElse request.Limit <= 0, AuditDefaultPageSize, request.Limit)
        Dim page = matching.Skip(offset).Take(limit).ToList()
        Return Ok(New AuditQueryResponseDto With {
            .Events = page,
            .ReturnedCount = page.Count,
            .TotalCount = matching.Count,
            .HasMore = offset + page.Count < matching.Count
        })
    End Function

    Private Function GetAuditEvent(session As AdminSession, request As AuditEventGetRequestDto) As AdminResponseEnvelope
        Dim found = State.AuditEvents.FirstOrDefault(Function(e) e.EventId = If(request?.EventId, Guid.Empty))
        Return Ok(New AuditEventGetResponseDto With {
            .Success = found IsNot Nothing,
            .Message = If(found Is Nothing, "No audit event has that id.", String.Empty),
            .[Event] = found
        })
    End Function

    Private Function ExportAuditCsv(session As AdminSession, request As AuditExportCsvRequestDto) As AdminResponseEnvelope
        Dim matching = State.QueryAudit(request?.Query)
        Dim maxRows = If(request Is Nothing OrElse request.MaxRows <= 0, AuditExportDefaultRows, request.MaxRows)
        Dim rows = matching.Take(maxRows).ToList()
        Return Ok(New AuditExportCsvResponseDto With {
            .Success = True,
            .CsvContent = ServerState.AuditCsv(rows),
            .RowCount = rows.Count,
            .TotalMatchingCount = matching.Count,
            .Truncated = rows.Count < matching.Count
        })
    End Function

#Region "Audit of the device and package areas"

    ''' <summary>
    ''' The kinds of the device and package areas that change something, with the command each is
    ''' audited under: "Kind=command" where Studio's reason prompt names the command, else the kind
    ''' in lower case. The administration areas record their own events.
    ''' </summary>
    Private Shared ReadOnly AuditedKinds As Dictionary(Of String, String) = String.Join(" ", {
        "Device.Approve Device.ApproveAsRebuild Device.Reject Device.Delete Device.Reboot Device.Shutdown Device.Logout=device.logoff",
        "Device.Lock Device.Wake Device.Inventory.Refresh Device.DnsCache.Flush Device.DhcpLease.Renew Device.PrintQueue.Clear",
        "Device.SpeedTest.Start Device.Message.Show Device.Identity.Secret.Require=device.identity.require",
        "Device.Identity.Secret.Optional=device.identity.optional Device.Identity.Secret.Reset=device.identity.reset",
        "Device.Identity.Rebind.Allow=device.identity.rebind Device.RdpPortOverride.Update=device.rdpport.set",
        "Device.AgentPolicyOverride.Update=agent.policy.device.updated AgentPolicy.Global.Update=agent.policy.global.updated",
        "Device.Service.Start Device.Service.Stop Device.Service.Restart Device.Service.StartupType.Set Device.Process.Kill Device.Process.Start",
        "Device.RemoteConsole.Execute RemoteView.Session.Request=remote.view.start RemoteView.Control.Request=remote.control.requested",
        "Group.Create Group.Rename Group.Move Group.Delete Group.RdpPortOverride.Update=group.rdpport.set",
        "Group.AgentPolicyOverride.Update=agent.policy.group.updated Group.Membership.Add Group.Membership.Remove Watched.User.Add Watched.User.Remove",
        "Notification.Settings.Set Monitor.Create Monitor.Update Monitor.Delete Monitor.Alerts.Acknowledge Monitor.Alerts.AcknowledgeMany",
        "ActiveTask.Retry ActiveTask.Remove ActiveTask.ClearCompleted ActiveTask.ClearHistory",
        "Package.AddFromPayload Package.Metadata.Update Package.ApprovalState.Set Package.Product.Rename",
        "Package.DeleteVersion=package.delete.version Package.DeleteProduct=package.delete.product",
        "Package.Assignment.Create Package.Assignment.Update Package.Assignment.Delete Package.Reconciliation.Apply Package.Failure.RetryNow",
        "Package.Failure.Reset Device.Package.Install Device.Package.Uninstall Group.Package.Install Group.Package.Uninstall",
        "Upload.Complete FileCache.Delete=server.file_cache.delete FileTransfer.SendFromPayload=file.send",
        "ScriptRepository.Folder.Create ScriptRepository.Folder.Rename ScriptRepository.Folder.Move ScriptRepository.Folder.Delete",
        "ScriptRepository.Script.Create ScriptRepository.Script.Duplicate ScriptRepository.Script.Save ScriptRepository.Script.Rename",
        "ScriptRepository.Script.Move ScriptRepository.Script.Delete",
        "RemoteExecute.Template.Create RemoteExecute.Template.Update RemoteExecute.Template.Delete RemoteExecute.Start"
    }).Split(" "c).ToDictionary(Function(entry) entry.Split("="c)(0), Function(entry) If(entry.Contains("="c), entry.Split("="c)(1), entry.ToLowerInvariant()), StringComparer.Ordinal)

    ''' <summary>
    ''' The message fields of a reply, which the audit event keeps as what was done, and its
    ''' Success where the reply has one: a reply that answers False changed nothing.
    ''' </summary>
    Private NotInheritable Class MutationReply
        Public Property Success As Boolean = True
        Public Property StatusMessage As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Runs a request. For an audited kind the audit-reason policy comes first; a change the
    ''' handler accepted is then recorded against the devices the request names, looked up before
    ''' the handler runs so that a deleted device keeps its name, or against its other target.
    ''' </summary>
    Private Function RunAudited(Of TRequest)(kind As String, session As AdminSession, request As TRequest, handler As Func(Of AdminSession, TRequest, AdminResponseEnvelope)) As AdminResponseEnvelope
        Dim command As String = Nothing
        If Not AuditedKinds.TryGetValue(kind, command) Then Return handler(session, request)
        Dim reason = CStr(RequestValue(request, "Reason"))
        Dim refusal = RefuseWithoutReason(command, reason)
        If refusal IsNot Nothing Then Return refusal
        Dim deviceIds = If(TryCast(RequestValue(request, "DeviceIds"), List(Of Guid)), New List(Of Guid)()).Concat({RequestValue(request, "DeviceId", "ExistingDeviceId")}.OfType(Of Guid)())
        Dim devices = deviceIds.Select(AddressOf State.FindDevice).Where(Function(d) d IsNot Nothing).Union(DevicesNamedIn({CStr(RequestValue(request, "Target"))})).ToList()
        Dim response = handler(session, request)
        Dim reply = If(response.Success, JsonProtocolSerializer.DeserializeObject(Of MutationReply)(response.PayloadJson), Nothing)
        If reply IsNot Nothing AndAlso reply.Success Then
            AuditMutation(session, command, kind.Split("."c)(0), devices,
                          RequestValue(request, "GroupId", "MonitorId", "ScriptId", "FolderId", "TemplateId", "AssignmentId", "AlertId", "SessionId", "UploadId")?.ToString(),
                          RequestValue(request, "NewName", "Name", "NewProduct", "Product", "OriginalProduct", "UserKey")?.ToString(),
                          {reply.StatusMessage, reply.Message, kind}.First(Function(text) Not String.IsNullOrWhiteSpace(text)), reason)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Records a change: one event per device, so that each device's audit page finds it by the
    ''' device id, or one event for the other target when no device is concerned.
    ''' </summary>
    Friend Sub AuditMutation(session As AdminSession, command As String, category As String, devices As IEnumerable(Of DeviceRecord), targetId As String, targetName As String, message As String, reason As String)
        If Not devices.Any() Then State.RecordAudit(session, command, category, category, targetId, targetName, message, reason)
        For Each device In devices
            State.RecordAudit(session, command, category, "Device", device.DeviceId.ToString("D"), device.MachineName, message, reason, device.DeviceId)
        Next
    End Sub

    ''' <summary>
    ''' The devices that the texts name by id or machine name, as file sends and the Server console
    ''' name them; blank texts name none.
    ''' </summary>
    Private Function DevicesNamedIn(texts As IEnumerable(Of String)) As List(Of DeviceRecord)
        Dim names = texts.Where(Function(t) Not String.IsNullOrWhiteSpace(t)).ToList()
        Return State.Devices.Where(Function(d) names.Any(Function(t) ServerState.SameText(t, d.DeviceId.ToString("D")) OrElse ServerState.SameText(t, d.MachineName))).ToList()
    End Function

    ''' <summary>
    ''' The first of the request's properties of these names that holds a value other than an
    ''' empty id or text; Nothing when there is none.
    ''' </summary>
    Private Shared Function RequestValue(request As Object, ParamArray names As String()) As Object
        Return names.Select(Function(name) request?.GetType().GetProperty(name)?.GetValue(request)).
                     FirstOrDefault(Function(value) value IsNot Nothing AndAlso Not Guid.Empty.Equals(value) AndAlso Not String.Empty.Equals(value))
    End Function

#End Region

End Class
