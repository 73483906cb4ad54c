' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Audit queries, single events and CSV export.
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

End Class
