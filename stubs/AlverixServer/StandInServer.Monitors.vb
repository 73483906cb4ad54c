' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Monitor requests: the monitors, their history and status changes, the summary and
' the alerts.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly MonitorViewPermissions As String() = {"monitor.view", "studio.module.monitor", "monitor.manage"}

    Private Sub RegisterMonitorKinds()
        Register(Of MonitorListRequestDto)("Monitor.List", AddressOf ListMonitors, MonitorViewPermissions)
        Register(Of MonitorGetRequestDto)("Monitor.Get", AddressOf GetMonitor, MonitorViewPermissions)
        Register(Of MonitorCreateRequestDto)("Monitor.Create", AddressOf CreateMonitor, "monitor.manage")
        Register(Of MonitorUpdateRequestDto)("Monitor.Update", AddressOf UpdateMonitor, "monitor.update", "monitor.manage")
        Register(Of MonitorDeleteRequestDto)("Monitor.Delete", AddressOf DeleteMonitor, "monitor.delete", "monitor.manage")
        Register(Of MonitorGetHistoryRequestDto)("Monitor.GetHistory", Function(s, r) WithMonitor(r.MonitorId, Function(m) Ok(New MonitorGetHistoryResponseDto With {.Points = Latest(m.History, r.Limit)})), MonitorViewPermissions)
        Register(Of MonitorGetStatusEventsRequestDto)("Monitor.GetStatusEvents", Function(s, r) WithMonitor(r.MonitorId, Function(m) Ok(New MonitorGetStatusEventsResponseDto With {.Events = Latest(m.StatusEvents, r.Limit)})), MonitorViewPermissions)
        Register(Of MonitorGetSummaryRequestDto)("Monitor.GetSummary", AddressOf GetMonitorSummary, MonitorViewPermissions)
        Register(Of MonitorAlertsListRequestDto)("Monitor.Alerts.List", AddressOf ListMonitorAlerts, MonitorViewPermissions)
        Register(Of MonitorAlertAcknowledgeRequestDto)("Monitor.Alerts.Acknowledge", Function(s, r) AcknowledgeAlerts({r.AlertId}), "monitor.acknowledge", "monitor.manage")
        Register(Of MonitorAlertAcknowledgeManyRequestDto)("Monitor.Alerts.AcknowledgeMany", Function(s, r) AcknowledgeAlerts(If(r.AlertIds, New List(Of Guid)())), "monitor.acknowledge", "monitor.manage")
    End Sub

    Private Function ListMonitors(session As AdminSession, request As MonitorListRequestDto) As AdminResponseEnvelope
        Dim monitors = State.Monitors.Where(Function(m) m.IsEnabled OrElse If(request?.IncludeDisabled, True)).Select(AddressOf ToMonitorDto).ToList()
        Return Ok(New MonitorListResponseDto With {.Monitors = monitors, .Message = $"{monitors.Count} monitor(s)."})
    End Function

    Private Function GetMonitor(session As AdminSession, request As MonitorGetRequestDto) As AdminResponseEnvelope
        Dim monitor = State.FindMonitor(request.MonitorId)
        Return Ok(New MonitorGetResponseDto With {
            .Success = monitor IsNot Nothing,
            .Message = If(monitor Is Nothing, "The monitor was not found.", String.Empty),
            .Monitor = If(monitor Is Nothing, Nothing, ToMonitorDto(monitor))
        })
    End Function

    Private Function CreateMonitor(session As AdminSession, request As MonitorCreateRequestDto) As AdminResponseEnvelope
        Dim failure = CheckMonitor(request.Monitor)
        If failure IsNot Nothing Then Return failure
        Dim monitor As New MonitorRecord With {.MonitorId = Guid.NewGuid()}
        ApplyMonitorSettings(monitor, request.Monitor)
        State.Monitors.Add(monitor)
        Return Ok(New MonitorCreateResponseDto With {.Message = $"Monitor {monitor.Name} created."})
    End Function

    Private Function UpdateMonitor(session As AdminSession, request As MonitorUpdateRequestDto) As AdminResponseEnvelope
        Return WithMonitor(request.MonitorId, Function(monitor)
                                                  Dim failure = CheckMonitor(request.Monitor)
                                                  If failure IsNot Nothing Then Return failure
                                                  ApplyMonitorSettings(monitor, request.Monitor)
                                                  Return Ok(New MonitorUpdateResponseDto With {.Message = $"Monitor {monitor.Name} updated."})
                                              End Function)
    End Function

    Private Function DeleteMonitor(session As AdminSession, request As MonitorDeleteRequestDto) As AdminResponseEnvelope
        Return WithMonitor(request.MonitorId, Function(monitor)
                                                  State.Monitors.Remove(monitor)
                                                  Return Ok(New MonitorDeleteResponseDto())
                                              End Function)
    End Function

    Private Function GetMonitorSummary(session As AdminSession, request As MonitorGetSummaryRequestDto) As AdminResponseEnvelope
        Dim statuses = State.Monitors.Select(Function(m) ToMonitorDto(m).CurrentStatus).ToList()
        Dim count = Function(status As String) statuses.Where(Function(s) String.Equals(s, status, StringComparison.OrdinalIgnoreCase)).Count()
        Return Ok(New MonitorGetSummaryResponseDto With {.Summary = New MonitorSummaryDto With {
            .Total = statuses.Count, .Up = count("Up"), .Warning = count("Warning"), .Down = count("Down"), .Paused = count(ServerState.MonitorPaused)
        }})
    End Function

    Private Function ListMonitorAlerts(session As AdminSession, request As MonitorAlertsListRequestDto) As AdminResponseEnvelope
        Dim alerts = State.Monitors.SelectMany(Function(m) m.Alerts).
            Where(Function(a) Not a.IsAcknowledged OrElse request.IncludeAcknowledged).
            OrderByDescending(Function(a) a.CreatedUtc).
            Take(If(request.Limit > 0, request.Limit, Integer.MaxValue)).ToList()
        Return Ok(New MonitorAlertsListResponseDto With {.Alerts = alerts})
    End Function

    Private Function AcknowledgeAlerts(alertIds As IEnumerable(Of Guid)) As AdminResponseEnvelope
        Dim alerts = State.Monitors.SelectMany(Function(m) m.Alerts).Where(Function(a) alertIds.Contains(a.AlertId)).ToList()
        If alerts.Count = 0 Then Return Fail("NotFound", "The alert was not found.")
        alerts.ForEach(Sub(a) a.IsAcknowledged = True)
        Return Ok(New MonitorAlertAcknowledgeResponseDto())
    End Function

    ''' <summary>
    ''' The monitor as listed: a disabled monitor reads Paused, one never checked Pending, and the
    ''' availability comes from its history.
    ''' </summary>
    Private Shared Function ToMonitorDto(monitor As MonitorRecord) As MonitorTargetDto
        Dim dto = Alverix.Protocol.JsonProtocolSerializer.DeserializeObject(Of MonitorTargetDto)(Alverix.Protocol.JsonProtocolSerializer.SerializeObject(Of MonitorTargetDto)(monitor))
        dto.CurrentStatus = If(Not monitor.IsEnabled, ServerState.MonitorPaused, If(String.IsNullOrWhiteSpace(monitor.CurrentStatus), ServerState.MonitorPending, monitor.CurrentStatus))
        dto.AvailabilityPercent = ServerState.GetAvailabilityPercent(monitor)
        Return dto
    End Function

    Private Shared Function CheckMonitor(settings As MonitorTargetMutationDto) As AdminResponseEnvelope
        If settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.Name) Then Return Fail("InvalidRequest", "A monitor name is required.")
        If String.IsNullOrWhiteSpace(settings.TargetHost) Then Return Fail("InvalidRequest", "A target host is required.")
        If settings.Port.HasValue AndAlso (settings.Port.Value < 1 OrElse settings.Port.Value > 65535) Then Return Fail("InvalidRequest", "The port must be between 1 and 65535.")
        If settings.IntervalSeconds < 0 OrElse settings.TimeoutMilliseconds < 0 OrElse settings.DownAfterFailures < 0 Then Return Fail("InvalidRequest", "Interval, timeout and failure count cannot be negative.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the editable settings; zero interval, timeout or failure count take the defaults
    ''' (60 s, 2000 ms, 3).
    ''' </summary>
    Private Shared Sub ApplyMonitorSettings(monitor As MonitorRecord, settings As MonitorTargetMutationDto)
        monitor.Name = settings.Name.Trim()
        monitor.TargetHost = settings.TargetHost.Trim()
        monitor.CheckType = settings.CheckType
        monitor.TargetType = settings.TargetType
        monitor.MonitorKind = settings.MonitorKind
        monitor.Port = settings.Port
        monitor.IntervalSeconds = If(settings.IntervalSeconds = 0, 60, settings.IntervalSeconds)
        monitor.TimeoutMilliseconds = If(settings.TimeoutMilliseconds = 0, 2000, settings.TimeoutMilliseconds)
        monitor.WarningThresholdMs = settings.WarningThresholdMs
        monitor.DownAfterFailures = If(settings.DownAfterFailures = 0, 3, settings.DownAfterFailures)
        monitor.IsEnabled = settings.IsEnabled
        monitor.LinkedDeviceId = settings.LinkedDeviceId
        For Each alert In monitor.Alerts
            alert.MonitorName = monitor.Name
        Next
    End Sub

    Private Function WithMonitor(monitorId As Guid, action As Func(Of MonitorRecord, AdminResponseEnvelope)) As AdminResponseEnvelope
        Dim monitor = State.FindMonitor(monitorId)
        Return If(monitor Is Nothing, Fail("NotFound", "The monitor was not found."), action(monitor))
    End Function

    ''' <summary>
    ''' The last limit entries (all when limit is 0 or less), newest first.
    ''' </summary>
    Private Shared Function Latest(Of T)(items As List(Of T), limit As Integer) As List(Of T)
        Return items.Skip(If(limit > 0, Math.Max(0, items.Count - limit), 0)).Reverse().ToList()
    End Function

End Class
