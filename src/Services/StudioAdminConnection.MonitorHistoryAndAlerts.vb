' Wraps the admin protocol's monitor history, status events, summary, alert listing and
' acknowledgement, and security user listing calls as typed async methods. Every method follows
' one sequence: EnsureAuthenticated, then SendRequestWithTimeoutAsync with an operation name, a
' request DTO, the caller's token and 5 as the final argument, then a Success check, and only then
' deserialization of PayloadJson into the matching response DTO. Failures surface as exceptions
' rather than as null or partial results.
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ''' <summary>
        ''' Limit is forwarded unchanged, so zero or negative values reach the server as given.
        ''' </summary>
        Public Async Function GetMonitorHistoryAsync(monitorId As Guid, limit As Integer, cancellationToken As CancellationToken) As Task(Of MonitorGetHistoryResponseDto)
            ' Runs before the request DTO is built or sent, so the authentication check always
            ' comes first.
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of MonitorGetHistoryRequestDto)(
            "Monitor.GetHistory",
            New MonitorGetHistoryRequestDto() With {
                .MonitorId = monitorId,
                .Limit = limit
            },
            cancellationToken,
            5)

            ' Deserialization is reached only for successful responses, so PayloadJson is never
            ' read after a failure.
            If Not response.Success Then
                ' Message is preferred, but ErrorCode is used when Message is null, empty or only
                ' whitespace. For example, Message "  " with ErrorCode "NotFound" gives the
                ' exception text "NotFound".
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of MonitorGetHistoryResponseDto)(response.PayloadJson)
        End Function


        ''' <summary>
        ''' Same request, check and decode sequence as the history call, with its own operation name
        ''' and response type.
        ''' </summary>
        Public Async Function GetMonitorStatusEventsAsync(monitorId As Guid, limit As Integer, cancellationToken As CancellationToken) As Task(Of MonitorGetStatusEventsResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of MonitorGetStatusEventsRequestDto)(
            "Monitor.GetStatusEvents",
            New MonitorGetStatusEventsRequestDto() With {
                .MonitorId = monitorId,
                .Limit = limit
            },
            cancellationToken,
            5)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of MonitorGetStatusEventsResponseDto)(response.PayloadJson)
        End Function


        ''' <summary>
        ''' The request DTO carries no fields, so the only input is the cancellation token.
        ''' </summary>
        Public Async Function GetMonitorSummaryAsync(cancellationToken As CancellationToken) As Task(Of MonitorGetSummaryResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of MonitorGetSummaryRequestDto)(
            "Monitor.GetSummary",
            New MonitorGetSummaryRequestDto(),
            cancellationToken,
            5)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of MonitorGetSummaryResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Both the acknowledged filter and the limit pass through unchanged, and the server
        ''' applies them.
        ''' </summary>
        Public Async Function GetMonitorAlertsAsync(includeAcknowledged As Boolean, limit As Integer, cancellationToken As CancellationToken) As Task(Of MonitorAlertsListResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of MonitorAlertsListRequestDto)(
            "Monitor.Alerts.List",
            New MonitorAlertsListRequestDto() With {
                .IncludeAcknowledged = includeAcknowledged,
                .Limit = limit
            },
            cancellationToken,
            5)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of MonitorAlertsListResponseDto)(response.PayloadJson)
        End Function


        ''' <summary>
        ''' Returns the same response type as the batch variant, so callers can handle both results
        ''' alike.
        ''' </summary>
        Public Async Function AcknowledgeMonitorAlertAsync(alertId As Guid, cancellationToken As CancellationToken) As Task(Of MonitorAlertAcknowledgeResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of MonitorAlertAcknowledgeRequestDto)(
            "Monitor.Alerts.Acknowledge",
            New MonitorAlertAcknowledgeRequestDto() With {
                .AlertId = alertId
            },
            cancellationToken,
            5)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of MonitorAlertAcknowledgeResponseDto)(response.PayloadJson)
        End Function

        Public Async Function AcknowledgeMonitorAlertsAsync(alertIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of MonitorAlertAcknowledgeResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of MonitorAlertAcknowledgeManyRequestDto)(
            "Monitor.Alerts.AcknowledgeMany",
            New MonitorAlertAcknowledgeManyRequestDto() With {
                .AlertIds = If(alertIds, Enumerable.Empty(Of Guid)()).ToList()
            },
            cancellationToken,
            5)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of MonitorAlertAcknowledgeResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Unlike the monitor methods, failures here raise StudioAdminRequestException rather than
        ''' InvalidOperationException.
        ''' </summary>
        Public Async Function GetSecurityUsersAsync(cancellationToken As CancellationToken) As Task(Of SecurityUserListResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityUserListRequestDto)(
            "Security.User.List",
            New SecurityUserListRequestDto(),
            cancellationToken,
            5)

            If Not response.Success Then
                ' ErrorCode and Message are kept as separate values instead of being merged into
                ' one text, so callers can branch on the code.
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If

            ' The user list is decoded only after Success has been confirmed.
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserListResponseDto)(response.PayloadJson)
        End Function

    End Class

End Namespace
