' Sends authenticated admin requests that change which devices belong to a group or to the
' "Watched" system view, and that list or add watched users. The four membership methods differ
' only in request kind and target, and all of them pass through ChangeGroupMembershipAsync, which
' validates the input, normalizes the device IDs, sends the request and decodes the reply. Every
' method calls EnsureAuthenticated first and passes 5 as the timeout argument to
' SendRequestWithTimeoutAsync. An unsuccessful response becomes an InvalidOperationException;
' otherwise PayloadJson is deserialized into the matching response DTO.
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Channels
Imports System.Threading.Tasks
Imports NLog
Imports Alverix.Common
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable

        Public Async Function AddDevicesToGroupAsync(
        groupId As Guid,
        deviceIds As IEnumerable(Of Guid),
        cancellationToken As CancellationToken) As Task(Of GroupMembershipChangeResponseDto)
            ' Group changes identify the target by GroupId alone, leaving TargetKind and
            ' SystemViewKey unset.
            Return Await ChangeGroupMembershipAsync(
            "Group.Membership.Add",
            New GroupMembershipChangeRequestDto With {.GroupId = groupId},
            deviceIds,
            cancellationToken)
        End Function

        Public Async Function RemoveDevicesFromGroupAsync(
        groupId As Guid,
        deviceIds As IEnumerable(Of Guid),
        cancellationToken As CancellationToken) As Task(Of GroupMembershipChangeResponseDto)
            Return Await ChangeGroupMembershipAsync(
            "Group.Membership.Remove",
            New GroupMembershipChangeRequestDto With {.GroupId = groupId},
            deviceIds,
            cancellationToken)
        End Function

        Public Async Function AddDevicesToWatchedAsync(
        deviceIds As IEnumerable(Of Guid),
        cancellationToken As CancellationToken) As Task(Of GroupMembershipChangeResponseDto)
            ' GroupId stays at its default Guid.Empty, so the non-blank SystemViewKey is what
            ' satisfies the target check in ChangeGroupMembershipAsync.
            Return Await ChangeGroupMembershipAsync(
            "Group.Membership.Add",
            New GroupMembershipChangeRequestDto With {
                .TargetKind = "SystemView",
                .SystemViewKey = "Watched"
                },
            deviceIds,
            cancellationToken)
        End Function

        Public Async Function RemoveDevicesFromWatchedAsync(
        deviceIds As IEnumerable(Of Guid),
        cancellationToken As CancellationToken) As Task(Of GroupMembershipChangeResponseDto)
            Return Await ChangeGroupMembershipAsync(
            "Group.Membership.Remove",
            New GroupMembershipChangeRequestDto With {
                .TargetKind = "SystemView",
                .SystemViewKey = "Watched"
            },
            deviceIds,
            cancellationToken)
        End Function

        Private Async Function ChangeGroupMembershipAsync(
        kind As String,
        request As GroupMembershipChangeRequestDto,
        deviceIds As IEnumerable(Of Guid),
        cancellationToken As CancellationToken) As Task(Of GroupMembershipChangeResponseDto)
            ' Authentication is checked before the arguments, so an unauthenticated call fails in
            ' EnsureAuthenticated even when its arguments are also invalid.
            EnsureAuthenticated()
            If request Is Nothing Then Throw New ArgumentException("Membership request is required.", NameOf(request))
            ' A target needs either a non-empty GroupId or a non-blank SystemViewKey, so
            ' AddDevicesToGroupAsync called with Guid.Empty throws here before anything is sent.
            If request.GroupId = Guid.Empty AndAlso String.IsNullOrWhiteSpace(request.SystemViewKey) Then
                Throw New ArgumentException("GroupId or system view key is required.", NameOf(request))
            End If

            ' Null input is treated as empty, empty GUIDs are dropped and duplicates collapsed:
            ' {A, Guid.Empty, A} sends just {A}, while {Guid.Empty} ends up empty and throws
            ' below.
            Dim ids = (If(deviceIds, Enumerable.Empty(Of Guid)()) _
            .Where(Function(deviceId) deviceId <> Guid.Empty) _
            .Distinct() _
            .ToList())
            If ids.Count = 0 Then Throw New ArgumentException("At least one DeviceId is required.", NameOf(deviceIds))

            ' Replaces any DeviceIds already on the request with the normalized list.
            request.DeviceIds = ids
            Dim response = Await SendRequestWithTimeoutAsync(Of GroupMembershipChangeRequestDto)(
            kind,
            request,
            cancellationToken,
            5)
            If Not response.Success Then
                ' Uses the server's message and falls back to its error code only when the message
                ' is blank.
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of GroupMembershipChangeResponseDto)(response.PayloadJson)
        End Function

        Public Async Function GetWatchedUsersAsync(
        cancellationToken As CancellationToken,
        Optional includeDisabled As Boolean = False) As Task(Of WatchedUserListResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of WatchedUserListRequestDto)(
            "Watched.User.List",
            New WatchedUserListRequestDto With {.IncludeDisabled = includeDisabled},
            cancellationToken,
            5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of WatchedUserListResponseDto)(response.PayloadJson)
        End Function

        Public Async Function AddWatchedUserAsync(
        userKey As String,
        displayName As String,
        cancellationToken As CancellationToken) As Task(Of WatchedUserMutationResponseDto)
            EnsureAuthenticated()
            ' Null arguments are sent as empty strings rather than null; no check that userKey is
            ' non-blank happens in this method.
            Dim response = Await SendRequestWithTimeoutAsync(Of WatchedUserAddRequestDto)(
            "Watched.User.Add",
            New WatchedUserAddRequestDto With {
                .UserKey = If(userKey, String.Empty),
                .DisplayName = If(displayName, String.Empty)
            },
            cancellationToken,
            5)
            If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            Return JsonProtocolSerializer.DeserializeObject(Of WatchedUserMutationResponseDto)(response.PayloadJson)
        End Function

    End Class

End Namespace
