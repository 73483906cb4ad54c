Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Collections.Concurrent
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
Partial Public Class StudioAdminConnection
    Implements IDisposable

    ''' <summary>
    ''' Each method shown here makes its call in three steps: check the connection, send one named
    ''' command through SendRequestWithTimeoutAsync, then either throw with the server's error text
    ''' or deserialize PayloadJson into the typed response. Here a Nothing request is swapped for a
    ''' new empty search request, so the server always receives a payload.
    ''' </summary>
    Public Async Function SearchSecurityPostureDevicesAsync(request As SecurityPostureDevicesSearchRequestDto,
                                                            cancellationToken As CancellationToken) As Task(Of SecurityPostureDevicesSearchResponseDto)
        ' Checked before anything is sent, so a request never goes out without an authenticated
        ' session and an open client and stream.
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        ' Each call has its own five-second limit as well as the caller's cancellation token.
        Dim response = Await SendRequestWithTimeoutAsync(
            "SecurityPosture.Devices.Search",
            If(request, New SecurityPostureDevicesSearchRequestDto()),
            cancellationToken,
            timeoutSeconds:=5)
        If Not response.Success Then
            ' The server's message is shown when it has text; otherwise the error code becomes the
            ' exception message, so a blank message never hides the failure.
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        ' Only reached on success, so the payload is never read from a failed response.
        Return JsonProtocolSerializer.DeserializeObject(Of SecurityPostureDevicesSearchResponseDto)(response.PayloadJson)
    End Function


    ''' <summary>
    ''' Follows the same check, send, then throw-or-deserialize steps as the search call, with the
    ''' drilldown request and response types.
    ''' </summary>
    Public Async Function GetSecurityPostureDrilldownAsync(request As SecurityPostureDrilldownGetRequestDto,
                                                           cancellationToken As CancellationToken) As Task(Of SecurityPostureDrilldownResponseDto)
        ' The check is spelled out here, while the group and policy methods below call
        ' EnsureAuthenticated, so a change to one does not reach the other.
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        ' As with the search call, a Nothing request becomes a default drilldown request instead
        ' of being sent as null.
        Dim response = Await SendRequestWithTimeoutAsync(
            "SecurityPosture.Drilldown.Get",
            If(request, New SecurityPostureDrilldownGetRequestDto()),
            cancellationToken,
            timeoutSeconds:=5)
        ' Example: a reply with Success False, a blank Message and ErrorCode "X" throws with
        ' message "X"; with Message "Denied" it throws "Denied" and the code is dropped.
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of SecurityPostureDrilldownResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Takes no filter from the caller, so the request sent is the same on every call.
    ''' </summary>
    Public Async Function GetGroupListAsync(cancellationToken As CancellationToken) As Task(Of GroupListResponseDto)
        If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
            Throw New InvalidOperationException("The admin connection is not authenticated.")
        End If

        ' Always asks for empty groups too, so groups without members still appear in the list.
        Dim response = Await SendRequestWithTimeoutAsync("Group.List", New GroupListRequestDto() With {.IncludeEmptyGroups = True}, cancellationToken, timeoutSeconds:=5)
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of GroupListResponseDto)(response.PayloadJson)
    End Function

    Public Async Function GetGroupDetailsAsync(groupId As Guid, cancellationToken As CancellationToken) As Task(Of GroupDetailsResponseDto)
        ' EnsureAuthenticated runs before the id check, so any error it raises comes first, even
        ' when groupId is also empty.
        EnsureAuthenticated()
        ' An empty id is rejected here, before any request is sent to the server.
        If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))

        Dim response = Await SendRequestWithTimeoutAsync("Group.Details.Get", New GroupDetailsGetRequestDto() With {.GroupId = groupId}, cancellationToken, timeoutSeconds:=5)
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of GroupDetailsResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' rdpPortOverride is nullable and goes into the request as given, with no range check in this
    ''' method, so a Nothing value is sent as Nothing; a Nothing reason is sent as an empty string.
    ''' </summary>
    Public Async Function UpdateGroupRdpPortOverrideAsync(groupId As Guid, rdpPortOverride As Integer?, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of GroupRdpPortOverrideUpdateResponseDto)
        EnsureAuthenticated()
        ' Same guard as GetGroupDetailsAsync: an empty id throws ArgumentException and no request
        ' is sent.
        If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))

        Dim response = Await SendRequestWithTimeoutAsync("Group.RdpPortOverride.Update", New GroupRdpPortOverrideUpdateRequestDto() With {
            .GroupId = groupId,
            .RdpPortOverride = rdpPortOverride,
            .Reason = If(reason, String.Empty)
        }, cancellationToken, timeoutSeconds:=5)
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of GroupRdpPortOverrideUpdateResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' The request object is sent with no properties set, so this call carries no parameters from
    ''' the caller.
    ''' </summary>
    Public Async Function GetGlobalAgentPolicyAsync(cancellationToken As CancellationToken) As Task(Of AgentPolicyGlobalResponseDto)
        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync("AgentPolicy.Global.Get", New AgentPolicyGlobalGetRequestDto(), cancellationToken, timeoutSeconds:=5)
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of AgentPolicyGlobalResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Returns the same response type as the Get call, so the caller gets the policy back after the
    ''' update.
    ''' </summary>
    Public Async Function UpdateGlobalAgentPolicyAsync(policyOverride As AgentPolicyOverride, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of AgentPolicyGlobalResponseDto)
        ' policyOverride is not checked for Nothing here and goes into the request as given.
        EnsureAuthenticated()

        ' Both an omitted reason and a Nothing reason end up as an empty string in the request.
        Dim response = Await SendRequestWithTimeoutAsync("AgentPolicy.Global.Update", New AgentPolicyGlobalUpdateRequestDto() With {
            .PolicyOverride = policyOverride,
            .Reason = If(reason, String.Empty)
        }, cancellationToken, timeoutSeconds:=5)
        ' A failed update throws before deserializing, so the caller never gets a policy object
        ' back for a rejected change.
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of AgentPolicyGlobalResponseDto)(response.PayloadJson)
    End Function
End Class
End Namespace
