' Wraps admin-protocol calls for security roles, permissions, the audit log and licences as typed
' async methods on the connection. Each method first calls EnsureAuthenticated. It then sends a
' named command with a request DTO through SendRequestWithTimeoutAsync. A response with Success
' false becomes a StudioAdminRequestException carrying the server's error code and message.
' Otherwise PayloadJson is deserialized into the matching response DTO.
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable


        ' Authorization
        Public Async Function CopySecurityRoleAsync(roleName As String, newRoleName As String, cancellationToken As Threading.CancellationToken) As Task(Of SecurityRoleMutationResponseDto)
            ' This check runs before any request is sent, so an unauthenticated caller gets no
            ' network traffic.
            EnsureAuthenticated()
            ' Nothing for either name is replaced with an empty string, so the DTO never carries a
            ' null; whether an empty name is accepted is left to the server.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Security.Role.Copy", New SecurityRoleMutationRequestDto() With
                                        {.RoleName = If(roleName, String.Empty), .NewRoleName = If(newRoleName, String.Empty)}, cancellationToken, 5)
            If Not response.Success Then
                ' The server's error code and message are passed through unchanged, so callers can
                ' branch on ErrorCode rather than parsing text.
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            ' Deserialization is reached only on success; a failed response never has its payload
            ' parsed.
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleMutationResponseDto)(response.PayloadJson)
        End Function


        Public Async Function GetSecurityPermissionsAsync(cancellationToken As Threading.CancellationToken) As Task(Of SecurityPermissionListResponseDto)
            EnsureAuthenticated()
            ' The request DTO is sent with no fields set, so the full permission list is
            ' requested.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Security.Permission.List", New SecurityPermissionListRequestDto(), cancellationToken, 5)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityPermissionListResponseDto)(response.PayloadJson)
        End Function


        Public Async Function QueryAuditAsync(request As AuditQueryRequestDto, cancellationToken As Threading.CancellationToken) As Task(Of AuditQueryResponseDto)
            EnsureAuthenticated()
            ' A null request becomes a default AuditQueryRequestDto rather than failing. Audit
            ' calls pass 60 as the last argument where role, permission and licence calls pass 5,
            ' allowing longer queries.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Audit.Query", If(request, New AuditQueryRequestDto()), cancellationToken, 60)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of AuditQueryResponseDto)(response.PayloadJson)
        End Function


        Public Async Function GetAuditEventAsync(eventId As Guid, cancellationToken As Threading.CancellationToken) As Task(Of AuditEventGetResponseDto)
            EnsureAuthenticated()
            ' The id is sent as given; Guid.Empty is not rejected here.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Audit.Event.Get",
                                            New AuditEventGetRequestDto() With {.EventId = eventId},
                                            cancellationToken, 60)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of AuditEventGetResponseDto)(response.PayloadJson)
        End Function


        Public Async Function ExportAuditCsvAsync(request As AuditExportCsvRequestDto, cancellationToken As Threading.CancellationToken) As Task(Of AuditExportCsvResponseDto)
            EnsureAuthenticated()
            ' A null export request is replaced by a default DTO, as in QueryAuditAsync.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Audit.ExportCsv", If(request, New AuditExportCsvRequestDto()), cancellationToken, 60)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of AuditExportCsvResponseDto)(response.PayloadJson)
        End Function


        ' Licence
        Public Async Function GetLicenceSummaryAsync(cancellationToken As Threading.CancellationToken) As Task(Of LicenceSummaryDto)
            EnsureAuthenticated()
            ' An empty request DTO asks for the whole licence summary.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Licence.Summary.Get", New LicenceSummaryGetRequestDto(), cancellationToken, 5)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of LicenceSummaryDto)(response.PayloadJson)
        End Function


        Public Async Function AddLicenceAsync(rawToken As String, cancellationToken As Threading.CancellationToken) As Task(Of LicenceMutationResponseDto)
            EnsureAuthenticated()
            ' The token is forwarded without validation or trimming; only Nothing is normalised to
            ' an empty string.
            Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync("Licence.Add", New LicenceAddRequestDto() With {.RawToken = If(rawToken, String.Empty)}, cancellationToken, 5)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of LicenceMutationResponseDto)(response.PayloadJson)
        End Function

    End Class

End Namespace
