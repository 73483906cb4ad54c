Option Strict On
Option Explicit On

Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
Partial Public Class StudioAdminConnection
    Implements IDisposable

    ''' <summary>
    ''' Sends an inventory-changes query over the admin connection and returns the server's typed
    ''' reply. Every public method in this class part follows the same sequence: check the
    ''' connection, send one named request, reject a failed envelope, then parse the payload. Only
    ''' the operation name, the DTO types and the local checks differ.
    ''' </summary>
    Public Async Function GetInventoryChangesAsync(request As InventoryChangesRequestDto, cancellationToken As CancellationToken) As Task(Of InventoryChangesResponseDto)
        ' This runs before the request object is built, so whatever it enforces is applied before
        ' anything is sent.
        EnsureAuthenticated()

        ' A Nothing request is replaced by a new InventoryChangesRequestDto, so the payload always
        ' carries the DTO's default values rather than null. The operation string is the only
        ' thing distinguishing this call from the others sharing SendRequestWithTimeoutAsync. The
        ' last argument is 5 in every call in this part.
        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "Inventory.Changes.Get",
            If(request, New InventoryChangesRequestDto()),
            cancellationToken,
            5)

        If Not response.Success Then
            ' A blank or whitespace-only server message falls back to the error code. The
            ' not-authenticated case also throws InvalidOperationException, so callers cannot tell
            ' the two apart by exception type.
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        ' Reached only when Success is true; the payload is parsed as this operation's response
        ' type.
        Return JsonProtocolSerializer.DeserializeObject(Of InventoryChangesResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Looks up inventory exposure using the same request, failure and parse sequence as
    ''' GetInventoryChangesAsync.
    ''' </summary>
    Public Async Function LookupInventoryExposureAsync(request As InventoryExposureLookupRequestDto, cancellationToken As CancellationToken) As Task(Of InventoryExposureLookupResponseDto)
        EnsureAuthenticated()

        ' Passing Nothing sends a default InventoryExposureLookupRequestDto, so an empty lookup
        ' needs no object from the caller.
        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "Inventory.Exposure.Lookup",
            If(request, New InventoryExposureLookupRequestDto()),
            cancellationToken,
            5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        ' Deserialization happens only after the Success check, so a failure envelope's payload is
        ' never read as this response type.
        Return JsonProtocolSerializer.DeserializeObject(Of InventoryExposureLookupResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Returns what the server's payload deserializes to; no file is written or read by this
    ''' method.
    ''' </summary>
    Public Async Function ExportInventoryCsvAsync(request As InventoryCsvExportRequestDto, cancellationToken As CancellationToken) As Task(Of InventoryCsvExportResponseDto)
        EnsureAuthenticated()

        ' As with the other inventory calls, a Nothing request becomes a default
        ' InventoryCsvExportRequestDto.
        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "Inventory.Export.Csv",
            If(request, New InventoryCsvExportRequestDto()),
            cancellationToken,
            5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of InventoryCsvExportResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Device-scoped read that validates connection state and the id locally, then sends a request
    ''' built from deviceId alone.
    ''' </summary>
    Public Async Function GetDeviceSecurityPostureAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceSecurityPostureResponseDto)
        ' Checked inline instead of through EnsureAuthenticated. Nothing is sent unless the
        ' connection is authenticated and both the client and its stream exist.
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        ' An empty id is rejected here and no request is made. The caller gets ArgumentException
        ' instead of the InvalidOperationException used for server failures.
        If deviceId = Guid.Empty Then
            ' The authentication check comes first, so an unauthenticated call with Guid.Empty
            ' throws InvalidOperationException, not ArgumentException.
            Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))
        End If

        ' The request DTO is created here, so callers cannot set any field other than DeviceId.
        ' GetDeviceSecurityPostureFindingsAsync sends this same request type.
        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "Device.SecurityPosture.Get",
            New DeviceSecurityPostureGetRequestDto() With {.DeviceId = deviceId},
            cancellationToken,
            5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        ' Reached only when Success is true. The reply is parsed as the posture response, not the
        ' findings response.
        Return JsonProtocolSerializer.DeserializeObject(Of DeviceSecurityPostureResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Uses the same checks and request shape as GetDeviceSecurityPostureAsync. The operation name
    ''' is the only difference in what is sent, while the reply is parsed as a findings DTO.
    ''' </summary>
    Public Async Function GetDeviceSecurityPostureFindingsAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceSecurityPostureFindingsResponseDto)
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        If deviceId = Guid.Empty Then
            Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))
        End If

        ' An id that passes the Guid.Empty check is sent as is; whether that device exists is not
        ' checked locally.
        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "Device.SecurityPosture.Findings.Get",
            New DeviceSecurityPostureGetRequestDto() With {.DeviceId = deviceId},
            cancellationToken,
            5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of DeviceSecurityPostureFindingsResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Takes no filter, so there is no argument validation. The request is always a new, empty
    ''' SecurityPostureSummaryGetRequestDto.
    ''' </summary>
    Public Async Function GetSecurityPostureSummaryAsync(cancellationToken As CancellationToken) As Task(Of SecurityPostureSummaryResponseDto)
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        ' Because the payload is rebuilt on every call, repeated calls send identical requests.
        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "SecurityPosture.Summary.Get",
            New SecurityPostureSummaryGetRequestDto(),
            cancellationToken,
            5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of SecurityPostureSummaryResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Unlike the device methods, this search accepts Nothing and substitutes a default
    ''' SecurityPostureFindingsSearchRequestDto. No request field is checked before sending.
    ''' </summary>
    Public Async Function SearchSecurityPostureFindingsAsync(request As SecurityPostureFindingsSearchRequestDto, cancellationToken As CancellationToken) As Task(Of SecurityPostureFindingsSearchResponseDto)
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        Dim response As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(
            "SecurityPosture.Findings.Search",
            If(request, New SecurityPostureFindingsSearchRequestDto()),
            cancellationToken,
            5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        ' A failed search never gets here; it surfaces as the InvalidOperationException thrown
        ' just above.
        Return JsonProtocolSerializer.DeserializeObject(Of SecurityPostureFindingsSearchResponseDto)(response.PayloadJson)
    End Function

End Class
End Namespace
