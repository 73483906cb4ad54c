' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The audit trail it keeps in memory: who changed what, when, and the reason given.
Imports System.Text
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class ServerState

    Public Const AuditResultCompleted As String = "Completed"

    ''' <summary>
    ''' The commands for which Studio asks for a reason when the policy requires reasons; the
    ''' names are the ones Studio passes to its reason prompt.
    ''' </summary>
    Public Shared ReadOnly ReasonRequiredCommands As String() = {
        "agent.policy.device.updated", "agent.policy.global.updated", "agent.policy.group.updated",
        "config.settings.update", "device.delete", "device.logoff", "device.process.kill", "device.process.start",
        "device.rdpport.set", "device.reboot", "device.remoteconsole.execute", "device.rename", "device.service.startuptype.set", "device.shutdown",
        "device.identity.rebind", "externaltool.delete", "externaltool.update", "group.rdpport.set",
        "monitor.delete", "monitor.update", "package.delete.product", "package.delete.version",
        "package.metadata.update", "package.product.rename", "remote.control.requested", "remote.view.start",
        "security.role.delete", "security.user.delete", "security.user.resetpassword", "server.startupconfig.save"}

    ''' <summary>
    ''' Every audited change, oldest first.
    ''' </summary>
    Public ReadOnly Property AuditEvents As New List(Of AuditEventDto)()

    ''' <summary>
    ''' Records one change made by the user signed in on session. Every area calls it for each
    ''' mutation it performs; with the audit mode "off" nothing is kept. eventType is the command
    ''' name, such as "security.user.create".
    ''' </summary>
    Friend Function RecordAudit(session As AdminSession,
                                eventType As String,
                                category As String,
                                targetType As String,
                                targetId As String,
                                targetName As String,
                                message As String,
                                Optional reason As String = "",
                                Optional targetDeviceId As Guid? = Nothing) As AuditEventDto
        If String.Equals(GetSetting(AuditModeKey), "off", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim actor = session?.User
        Dim auditEvent As New AuditEventDto With {
            .EventId = Guid.NewGuid(),
            .TimestampUtc = DateTimeOffset.UtcNow,
            .EventType = eventType,
            .CommandName = eventType,
            .Action = eventType.Substring(eventType.LastIndexOf("."c) + 1),
            .Category = category,
            .Severity = "Info",
            .Actor = actor?.Username,
            .ActorUsername = actor?.Username,
            .ActorDisplayName = actor?.DisplayName,
            .ActorUserId = actor?.UserId.ToString("D"),
            .Source = "Admin",
            .Authenticated = actor IsNot Nothing,
            .AuthMode = session?.AuthMode,
            .TargetType = targetType,
            .TargetId = targetId,
            .TargetName = targetName,
            .TargetDeviceId = targetDeviceId,
            .Result = AuditResultCompleted,
            .Reason = If(reason, String.Empty),
            .ReasonPreview = Preview(reason),
            .Message = message,
            .MessagePreview = Preview(message)
        }
        AuditEvents.Add(auditEvent)
        Return auditEvent
    End Function

    ''' <summary>
    ''' The policy Studio's reason prompt reads, from the audit settings.
    ''' </summary>
    Public Function GetAuditReasonPolicy() As AuditReasonPolicyDto
        Return New AuditReasonPolicyDto With {
            .RequireReasonForSensitiveActions = GetSettingBoolean(AuditRequireReasonKey),
            .MinimumReasonLength = GetSettingInteger(AuditMinimumReasonLengthKey),
            .RequiredActions = ReasonRequiredCommands.Select(Function(c) New AuditReasonRequiredActionDto With {.CommandName = c}).ToList()
        }
    End Function

    ''' <summary>
    ''' Why a command may not run with this reason, or Nothing when it may: with reasons required,
    ''' a listed command needs a reason of at least the minimum length.
    ''' </summary>
    Friend Function GetReasonRefusal(commandName As String, reason As String) As String
        Dim policy = GetAuditReasonPolicy()
        If Not policy.RequireReasonForSensitiveActions OrElse Not ReasonRequiredCommands.Contains(commandName, StringComparer.OrdinalIgnoreCase) Then Return Nothing
        If If(reason, String.Empty).Trim().Length >= Math.Max(1, policy.MinimumReasonLength) Then Return Nothing
        Return $"{commandName} needs a reason of at least {Math.Max(1, policy.MinimumReasonLength)} characters."
    End Function

    ''' <summary>
    ''' The events that match every non-blank filter, newest first. Text filters match any part,
    ''' without case; Target also matches the device id of device events.
    ''' </summary>
    Public Function QueryAudit(query As AuditQueryRequestDto) As List(Of AuditEventDto)
        query = If(query, New AuditQueryRequestDto())
        Return AuditEvents.Where(Function(e) (Not query.FromUtc.HasValue OrElse e.TimestampUtc >= query.FromUtc.Value) AndAlso
                                             Matches(query.Actor, e.Actor, e.ActorUsername, e.ActorDisplayName) AndAlso
                                             Matches(query.EventType, e.EventType) AndAlso
                                             Matches(query.Category, e.Category) AndAlso
                                             Matches(query.Target, e.TargetType, e.TargetId, e.TargetName, e.TargetDeviceId?.ToString("D")) AndAlso
                                             (String.IsNullOrWhiteSpace(query.Result) OrElse String.Equals(query.Result.Trim(), e.Result, StringComparison.OrdinalIgnoreCase)) AndAlso
                                             Matches(query.SearchText, e.EventType, e.Actor, e.TargetName, e.TargetId, e.Message, e.Reason)).
                           Reverse().ToList()
    End Function

    Public Shared Function AuditCsv(events As IEnumerable(Of AuditEventDto)) As String
        Dim csv As New StringBuilder()
        csv.AppendLine(CsvLine({"TimestampUtc", "EventId", "EventType", "Category", "Severity", "Actor", "TargetType", "TargetId", "TargetName", "Action", "Result", "Reason", "Message"}))
        For Each e In events
            csv.AppendLine(CsvLine({e.TimestampUtc.ToString("o"), e.EventId.ToString("D"), e.EventType, e.Category, e.Severity, e.Actor, e.TargetType, e.TargetId, e.TargetName, e.Action, e.Result, e.Reason, e.Message}))
        Next
        Return csv.ToString()
    End Function

    ''' <summary>
    ''' One CSV record: fields holding a comma, quote or line break are quoted, quotes doubled.
    ''' </summary>
    Public Shared Function CsvLine(values As IEnumerable(Of String)) As String
        Return String.Join(",", values.Select(Function(v)
                                                  Dim text = If(v, String.Empty)
                                                  Return If(text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & text.Replace("""", """""") & """", text)
                                              End Function))
    End Function

    ''' <summary>
    ''' True for a blank filter, or when one of the values contains it, without case.
    ''' </summary>
    Public Shared Function Matches(filter As String, ParamArray values As String()) As Boolean
        If String.IsNullOrWhiteSpace(filter) Then Return True
        Return values.Any(Function(v) v IsNot Nothing AndAlso v.Contains(filter.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function Preview(text As String) As String
        text = If(text, String.Empty)
        Return If(text.Length <= 80, text, text.Substring(0, 77) & "...")
    End Function

End Class
