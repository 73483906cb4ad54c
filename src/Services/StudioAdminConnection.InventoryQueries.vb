' Sends admin requests over the authenticated connection to update a device's agent policy
' override and to read hardware and software inventory, either for one device or aggregated across
' devices. Every method follows the same path. It checks authentication, then passes a named
' request and its DTO to SendRequestWithTimeoutAsync with 5 as the last argument. A failed
' response is turned into an InvalidOperationException. A successful response has its PayloadJson
' deserialized into the typed response DTO. Callers must authenticate the connection before
' calling any of these methods.
Option Strict On
Option Explicit On

Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports Alverix.Common
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable
        ''' <summary>
        ''' The policyOverride argument is forwarded without checks, and a Nothing reason is sent as
        ''' an empty string, so the server never receives a null reason.
        ''' </summary>
        Public Async Function UpdateDeviceAgentPolicyOverrideAsync(deviceId As Guid, policyOverride As AgentPolicyOverride, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceAgentPolicyOverrideUpdateResponseDto)
            EnsureAuthenticated()
            ' An empty Guid is rejected before anything is sent, so an invalid call costs no round
            ' trip to the server.
            If deviceId = Guid.Empty Then Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))

            ' ConfigureAwait(False) lets the rest of the method continue without returning to the
            ' caller's synchronization context.
            Dim response = Await SendRequestWithTimeoutAsync(
        "Device.AgentPolicyOverride.Update",
        New DeviceAgentPolicyOverrideUpdateRequestDto With {
            .DeviceId = deviceId,
            .PolicyOverride = policyOverride,
            .Reason = If(reason, String.Empty)
        },
        cancellationToken, 5).ConfigureAwait(False)

            If Not response.Success Then
                ' If Message is empty or only whitespace, such as "  ", ErrorCode becomes the
                ' exception text instead, so the caller always gets one of the two server-supplied
                ' values.
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            ' Deserialization is reached only on success, so a failed response's payload is never
            ' parsed.
            Return JsonProtocolSerializer.DeserializeObject(Of DeviceAgentPolicyOverrideUpdateResponseDto)(response.PayloadJson)
        End Function
        Public Async Function GetDeviceHardwareInventoryAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceHardwareInventoryResponseDto)
            ' Authentication is checked directly here rather than through EnsureAuthenticated. The
            ' call goes ahead only if _isAuthenticated is True and both _client and _stream are
            ' set.
            If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then Throw New InvalidOperationException("The admin connection is not authenticated.")
            If deviceId = Guid.Empty Then Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))

            Dim response = Await SendRequestWithTimeoutAsync(
            "Device.Inventory.Hardware.Get",
            New DeviceHardwareInventoryGetRequestDto With {.DeviceId = deviceId},
            cancellationToken, 5).ConfigureAwait(False)

            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of DeviceHardwareInventoryResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Uses the same direct authentication check as the hardware query and also sends search
        ''' text, which narrows the software list returned for the device.
        ''' </summary>
        Public Async Function GetDeviceSoftwareInventoryAsync(deviceId As Guid, searchText As String, cancellationToken As CancellationToken) As Task(Of DeviceSoftwareInventoryResponseDto)
            If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then Throw New InvalidOperationException("The admin connection is not authenticated.")
            If deviceId = Guid.Empty Then Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))

            Dim response = Await SendRequestWithTimeoutAsync(
            "Device.Inventory.Software.Get",
            New DeviceSoftwareInventoryGetRequestDto With {.DeviceId = deviceId, .SearchText = If(searchText, String.Empty)},
            cancellationToken, 5).ConfigureAwait(False)

            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of DeviceSoftwareInventoryResponseDto)(response.PayloadJson)
        End Function
        ''' <summary>
        ''' Aggregate and device-list queries take a caller-built request DTO rather than single
        ''' arguments, so any filters travel inside that object.
        ''' </summary>
        Public Async Function GetInventorySoftwareAggregateAsync(request As InventorySoftwareAggregateRequestDto, cancellationToken As CancellationToken) As Task(Of InventorySoftwareAggregateResponseDto)
            EnsureAuthenticated()
            ' A Nothing request is replaced with a new default DTO, so passing Nothing asks for
            ' the query with default settings rather than failing.
            Dim response = Await SendRequestWithTimeoutAsync("Inventory.Software.Aggregate.Get", If(request, New InventorySoftwareAggregateRequestDto), cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of InventorySoftwareAggregateResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Lists devices for a software query. Error handling and Nothing-request handling match
        ''' the aggregate query above.
        ''' </summary>
        Public Async Function GetInventorySoftwareDevicesAsync(request As InventorySoftwareDevicesRequestDto, cancellationToken As CancellationToken) As Task(Of InventorySoftwareDevicesResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync("Inventory.Software.Devices.Get", If(request, New InventorySoftwareDevicesRequestDto), cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of InventorySoftwareDevicesResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Hardware counterpart of the software aggregate query, built the same way.
        ''' </summary>
        Public Async Function GetInventoryHardwareAggregateAsync(request As InventoryHardwareAggregateRequestDto, cancellationToken As CancellationToken) As Task(Of InventoryHardwareAggregateResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync("Inventory.Hardware.Aggregate.Get", If(request, New InventoryHardwareAggregateRequestDto), cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of InventoryHardwareAggregateResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Hardware counterpart of the software device list. A Nothing request again becomes a
        ''' default DTO before sending.
        ''' </summary>
        Public Async Function GetInventoryHardwareDevicesAsync(request As InventoryHardwareDevicesRequestDto, cancellationToken As CancellationToken) As Task(Of InventoryHardwareDevicesResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync("Inventory.Hardware.Devices.Get", If(request, New InventoryHardwareDevicesRequestDto), cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of InventoryHardwareDevicesResponseDto)(response.PayloadJson)
        End Function

    End Class
End Namespace
