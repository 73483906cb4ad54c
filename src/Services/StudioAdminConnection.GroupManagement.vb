' Sends group administration commands to the server over this connection and turns the replies
' into typed response objects. Every method first calls EnsureAuthenticated, so authentication
' must already be done before any group call. Each method then checks its arguments locally,
' builds a request DTO and passes it with a command name to SendRequestWithTimeoutAsync, always
' with the argument 5. An unsuccessful reply becomes an InvalidOperationException. A successful
' reply has its PayloadJson deserialized into the matching response DTO.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Security
Imports System.Net.WebSockets
Imports System.Security.Authentication
Imports System.Threading
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports NLog

Namespace Services
    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ''' <summary>
        ''' An empty groupId fails with ArgumentException before anything is sent. A Nothing reason
        ''' is sent as an empty string. policyOverride is forwarded without any local check, so a
        ''' Nothing value reaches the server unchanged.
        ''' </summary>
        Public Async Function UpdateGroupAgentPolicyOverrideAsync(groupId As Guid, policyOverride As AgentPolicyOverride, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of GroupAgentPolicyOverrideUpdateResponseDto)
            Me.EnsureAuthenticated()
            If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupAgentPolicyOverrideUpdateRequestDto)("Group.AgentPolicyOverride.Update", New GroupAgentPolicyOverrideUpdateRequestDto With {
                .GroupId = groupId,
                .PolicyOverride = policyOverride,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 5)
            ' The exception text is the server's Message unless it is blank or whitespace, and
            ' then it is ErrorCode. For example, Message "  " with ErrorCode "NotFound" gives
            ' "NotFound". Every method in this class reports failures the same way.
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            ' The payload is read only after Success is confirmed, so a failed reply is never
            ' deserialized.
            Return JsonProtocolSerializer.DeserializeObject(Of GroupAgentPolicyOverrideUpdateResponseDto)(response.PayloadJson)
        End Function

        Public Async Function GetGroupDevicesAsync(request As GroupDevicesGetRequestDto, cancellationToken As CancellationToken) As Task(Of GroupDevicesResponseDto)
            Me.EnsureAuthenticated()
            ' A Nothing request is replaced by a freshly constructed DTO, so the GroupId check
            ' below decides whether it can be sent. A non-Nothing request is sent as the caller's
            ' own object, not a copy.
            Dim effectiveRequest = If(request, New GroupDevicesGetRequestDto())
            ' NameOf(request) is used because GroupId lives inside the request object rather than
            ' in its own parameter.
            If effectiveRequest.GroupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(request))
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupDevicesGetRequestDto)("Group.Devices.Get", effectiveRequest, cancellationToken, 5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of GroupDevicesResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Only groupId is sent. An empty Guid is rejected locally, the same as in the other group
        ''' calls.
        ''' </summary>
        Public Async Function GetGroupSecurityPostureSummaryAsync(groupId As Guid, cancellationToken As CancellationToken) As Task(Of GroupSecurityPostureSummaryResponseDto)
            Me.EnsureAuthenticated()
            If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupSecurityPostureSummaryGetRequestDto)("Group.SecurityPosture.Summary.Get", New GroupSecurityPostureSummaryGetRequestDto With {
                .GroupId = groupId
            }, cancellationToken, 5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of GroupSecurityPostureSummaryResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' The name gets no local validation, and a Nothing name is sent as an empty string. Any
        ''' rule on empty or duplicate names is left to the server. parentGroupId is forwarded as
        ''' given, including Nothing.
        ''' </summary>
        Public Async Function CreateGroupAsync(name As String, cancellationToken As CancellationToken, Optional parentGroupId As Guid? = Nothing) As Task(Of GroupMutationResponseDto)
            Me.EnsureAuthenticated()
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupCreateRequestDto)("Group.Create", New GroupCreateRequestDto With {
                .Name = If(name, String.Empty),
                .ParentGroupId = parentGroupId
            }, cancellationToken, 5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of GroupMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Only groupId is validated here. A Nothing newName is sent as an empty string and is not
        ''' otherwise checked.
        ''' </summary>
        Public Async Function RenameGroupAsync(groupId As Guid, newName As String, cancellationToken As CancellationToken) As Task(Of GroupMutationResponseDto)
            Me.EnsureAuthenticated()
            If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupRenameRequestDto)("Group.Rename", New GroupRenameRequestDto With {
                .GroupId = groupId,
                .NewName = If(newName, String.Empty)
            }, cancellationToken, 5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of GroupMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Only groupId is validated here. parentGroupId may be Nothing and is sent unchanged.
        ''' Checks such as moving a group under itself are not made locally.
        ''' </summary>
        Public Async Function MoveGroupAsync(groupId As Guid, parentGroupId As Guid?, cancellationToken As CancellationToken) As Task(Of GroupMutationResponseDto)
            Me.EnsureAuthenticated()
            If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupMoveRequestDto)("Group.Move", New GroupMoveRequestDto With {
                .GroupId = groupId,
                .ParentGroupId = parentGroupId
            }, cancellationToken, 5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of GroupMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' An empty groupId is rejected before sending. The reply uses the same
        ''' GroupMutationResponseDto shape as create, rename and move.
        ''' </summary>
        Public Async Function DeleteGroupAsync(groupId As Guid, cancellationToken As CancellationToken) As Task(Of GroupMutationResponseDto)
            Me.EnsureAuthenticated()
            If groupId = Guid.Empty Then Throw New ArgumentException("GroupId is required.", NameOf(groupId))
            Dim response = Await Me.SendRequestWithTimeoutAsync(Of GroupDeleteRequestDto)("Group.Delete", New GroupDeleteRequestDto With {
                .GroupId = groupId
            }, cancellationToken, 5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of GroupMutationResponseDto)(response.PayloadJson)
        End Function

    End Class

End Namespace
