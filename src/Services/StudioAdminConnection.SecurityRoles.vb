' Sends security-role and user-role admin commands over the authenticated connection and returns
' the server's typed replies. Every method follows the same sequence: it checks authentication,
' builds a request DTO with null strings replaced by empty ones, and sends it under a fixed
' operation name through SendRequestWithTimeoutAsync. A reply whose Success is false is turned
' into a StudioAdminRequestException carrying the server's error code and message. Otherwise the
' reply's PayloadJson is deserialized into the method's response DTO. Permissions are not part of
' role creation and are granted afterwards through the SetPermission call.
Option Strict On
Option Explicit On
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable


#Region "Admin role mutation API (10.6.3f)"

        ''' <summary>
        ''' Performs a Security.Role.Create round-trip. Permissions are
        ''' granted via <see cref="SetSecurityRolePermissionAsync"/>.
        ''' </summary>
        Public Async Function CreateSecurityRoleAsync(
            roleName As String,
            description As String,
            cancellationToken As CancellationToken) As Task(Of SecurityRoleMutationResponseDto)

            ' The authentication check comes first, so the request is only built and sent after
            ' EnsureAuthenticated returns.
            EnsureAuthenticated()
            ' Nothing arguments become empty strings, so the DTO never carries Nothing here. For
            ' example, CreateSecurityRoleAsync(Nothing, Nothing, ct) sends RoleName "" and
            ' Description "".
            Dim request As New SecurityRoleCreateRequestDto With {
                .RoleName = If(roleName, String.Empty),
                .Description = If(description, String.Empty)
            }
            ' The operation name string selects the server action, and every call in this file
            ' passes 5 as the final argument. ConfigureAwait(False) lets the rest of the method
            ' continue without returning to the caller's captured synchronization context.
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityRoleCreateRequestDto)(
                "Security.Role.Create", request, cancellationToken, 5).ConfigureAwait(False)
            ' A failed reply is never deserialized; the caller receives the server's error code
            ' and message through the exception instead.
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            ' The payload is only read on success and is deserialized as the role mutation
            ' response type.
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Performs a Security.Role.Delete round-trip.
        ''' </summary>
        Public Async Function DeleteSecurityRoleAsync(
            roleName As String,
            cancellationToken As CancellationToken,
            Optional reason As String = "") As Task(Of SecurityRoleMutationResponseDto)

            EnsureAuthenticated()
            ' Delete, SetPermission, Rename and SetDescription all share
            ' SecurityRoleMutationRequestDto, and each fills only the fields its operation uses.
            ' The reason defaults to "", and an explicit Nothing also becomes "".
            Dim request As New SecurityRoleMutationRequestDto With {
                .RoleName = If(roleName, String.Empty),
                .Reason = If(reason, String.Empty)
            }
            ' Only the operation name distinguishes this request from the other mutations that use
            ' the same DTO type.
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityRoleMutationRequestDto)(
                "Security.Role.Delete", request, cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Performs a Security.Role.SetPermission round-trip.
        ''' </summary>
        Public Async Function SetSecurityRolePermissionAsync(
            roleName As String,
            permissionKey As String,
            addPermission As Boolean,
            cancellationToken As CancellationToken) As Task(Of SecurityRoleMutationResponseDto)

            EnsureAuthenticated()
            ' The addPermission flag is carried unchanged in Add, so one operation name serves
            ' both directions of the permission change.
            Dim request As New SecurityRoleMutationRequestDto With {
                .RoleName = If(roleName, String.Empty),
                .PermissionKey = If(permissionKey, String.Empty),
                .Add = addPermission
            }
            ' The permission key and the flag travel together in a single request, so each call
            ' changes one key on one role.
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityRoleMutationRequestDto)(
                "Security.Role.SetPermission", request, cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Performs a Security.Role.Rename round-trip.
        ''' </summary>
        Public Async Function RenameSecurityRoleAsync(
            roleName As String,
            newRoleName As String,
            cancellationToken As CancellationToken) As Task(Of SecurityRoleMutationResponseDto)

            EnsureAuthenticated()
            ' The current name and the new name go in the same request, so the rename is a single
            ' round-trip with no separate lookup.
            Dim request As New SecurityRoleMutationRequestDto With {
                .RoleName = If(roleName, String.Empty),
                .NewRoleName = If(newRoleName, String.Empty)
            }
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityRoleMutationRequestDto)(
                "Security.Role.Rename", request, cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleMutationResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Performs a Security.Role.SetDescription round-trip.
        ''' </summary>
        Public Async Function SetSecurityRoleDescriptionAsync(
            roleName As String,
            description As String,
            cancellationToken As CancellationToken) As Task(Of SecurityRoleMutationResponseDto)

            EnsureAuthenticated()
            ' Unlike CreateSecurityRoleAsync, this sends Description through the shared mutation
            ' DTO rather than the create DTO.
            Dim request As New SecurityRoleMutationRequestDto With {
                .RoleName = If(roleName, String.Empty),
                .Description = If(description, String.Empty)
            }
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityRoleMutationRequestDto)(
                "Security.Role.SetDescription", request, cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleMutationResponseDto)(response.PayloadJson)
        End Function

#End Region

#Region "Admin security role/permission envelope API (10.6.3i)"

        ''' <summary>
        ''' Performs a [Security.Role.List] round-trip and returns
        ''' the role/permission list.
        ''' </summary>
        Public Async Function GetSecurityRolesAsync(
            cancellationToken As CancellationToken) As Task(Of SecurityRoleListResponseDto)

            EnsureAuthenticated()
            ' The list request sets no fields, so the operation name alone identifies what is
            ' asked for.
            Dim request As New SecurityRoleListRequestDto()
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityRoleListRequestDto)(
                "Security.Role.List", request, cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            ' The payload is deserialized as the list response rather than the mutation response
            ' used by the role calls above.
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityRoleListResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Performs a [Security.User.SetRole] round-trip.
        ''' </summary>
        Public Async Function SetSecurityUserRoleAsync(
            username As String,
            roleName As String,
            addRole As Boolean,
            cancellationToken As CancellationToken) As Task(Of SecurityUserMutationResponseDto)

            EnsureAuthenticated()
            ' User role changes use their own DTO, which carries Username alongside RoleName and
            ' the Add flag taken from addRole.
            Dim request As New SecurityUserMutationRequestDto With {
                .Username = If(username, String.Empty),
                .RoleName = If(roleName, String.Empty),
                .Add = addRole
            }
            ' The failure and decoding steps that follow match the role calls, but the reply type
            ' differs.
            Dim response = Await SendRequestWithTimeoutAsync(Of SecurityUserMutationRequestDto)(
                "Security.User.SetRole", request, cancellationToken, 5).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            ' This returns a SecurityUserMutationResponseDto, so callers cannot treat it as a role
            ' mutation result.
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(response.PayloadJson)
        End Function

#End Region

    End Class

End Namespace
