' Wraps each security-user administration command (create, update, enable or disable, delete,
' password reset, two-factor reset, and the signed-in user's own password change) as one request
' over the admin connection. Every method follows the same sequence: call EnsureAuthenticated,
' send a named operation with a request DTO through SendRequestWithTimeoutAsync, then either raise
' the server's error or deserialize the reply payload. Null string arguments are sent as empty
' strings, so no field this code sets ever goes out as null. All seven methods return
' SecurityUserMutationResponseDto, whichever request DTO they send.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ''' <summary>
        ''' Creates a user from a username, display name and initial password, using its own create
        ''' DTO. EnsureAuthenticated is called before anything is sent. The final argument 5 goes to
        ''' SendRequestWithTimeoutAsync as the timeout value, and every method here passes the same
        ''' value.
        ''' </summary>
        Public Async Function CreateSecurityUserAsync(username As String, displayName As String, password As String, cancellationToken As CancellationToken) As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserCreateRequestDto)(
            "Security.User.Create",
            New SecurityUserCreateRequestDto() With {.Username = If(username, String.Empty), .DisplayName = If(displayName, String.Empty), .Password = If(password, String.Empty)},
            cancellationToken, 5)
            ' A failed envelope is turned into a StudioAdminRequestException that carries the
            ' server's error code and message, so callers handle one exception type. In that case
            ' the payload is never read.
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            ' This line is reached only on success, where the payload JSON becomes the response
            ' returned to the caller.
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Sends both the current username and newUsername, along with the display name. isEnabled
        ''' is a required Boolean that is always included, so a caller that only wants to rename
        ''' must still supply a value for it.
        ''' </summary>
        Public Async Function UpdateSecurityUserAsync(username As String, newUsername As String, displayName As String, isEnabled As Boolean, cancellationToken As CancellationToken) As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserMutationRequestDto)(
            "Security.User.Update",
            New SecurityUserMutationRequestDto() With {.Username = If(username, String.Empty), .NewUsername = If(newUsername, String.Empty), .DisplayName = If(displayName, String.Empty), .IsEnabled = isEnabled},
            cancellationToken, 5)
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Only Username and IsEnabled are filled in the shared mutation DTO. Its other fields keep
        ''' the DTO's defaults.
        ''' </summary>
        Public Async Function SetSecurityUserEnabledAsync(username As String, isEnabled As Boolean, cancellationToken As CancellationToken) As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserMutationRequestDto)(
            "Security.User.SetEnabled",
            New SecurityUserMutationRequestDto() With {.Username = If(username, String.Empty), .IsEnabled = isEnabled},
            cancellationToken, 5)
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' reason is optional, and both its default "" and Nothing reach the server as an empty
        ''' string. For example, DeleteSecurityUserAsync("ops", token) sends Username "ops" and
        ''' Reason "".
        ''' </summary>
        Public Async Function DeleteSecurityUserAsync(username As String, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserMutationRequestDto)(
            "Security.User.Delete",
            New SecurityUserMutationRequestDto() With {.Username = If(username, String.Empty), .Reason = If(reason, String.Empty)},
            cancellationToken, 5)
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' The new password goes in the Password field, together with an optional reason. Unlike
        ''' ChangeCurrentUserPasswordAsync, no current password is sent.
        ''' </summary>
        Public Async Function ResetSecurityUserPasswordAsync(username As String, password As String, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserMutationRequestDto)(
            "Security.User.ResetPassword",
            New SecurityUserMutationRequestDto() With {.Username = If(username, String.Empty), .Password = If(password, String.Empty), .Reason = If(reason, String.Empty)},
            cancellationToken, 5)
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' This is the only method that uses a dedicated two-factor reset DTO, which carries just
        ''' the username and reason. Its reply is still read as SecurityUserMutationResponseDto.
        ''' </summary>
        Public Async Function ResetSecurityUserTwoFactorAsync(username As String, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserTwoFactorResetRequestDto)(
            "Security.User.TwoFactor.Reset",
            New SecurityUserTwoFactorResetRequestDto() With {.Username = If(username, String.Empty), .Reason = If(reason, String.Empty)},
            cancellationToken, 5)
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' No username is sent; the DTO carries CurrentPassword and puts the new value in Password.
        ''' Only the operation name distinguishes this request from an admin password reset.
        ''' </summary>
        Public Async Function ChangeCurrentUserPasswordAsync(currentPassword As String, newPassword As String, cancellationToken As CancellationToken) As Task(Of SecurityUserMutationResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of SecurityUserMutationRequestDto)(
            "Security.CurrentUser.ChangePassword",
            New SecurityUserMutationRequestDto() With {.CurrentPassword = If(currentPassword, String.Empty), .Password = If(newPassword, String.Empty)},
            cancellationToken, 5)
            If Not envelope.Success Then
                Throw New StudioAdminRequestException(envelope.ErrorCode, envelope.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of SecurityUserMutationResponseDto)(envelope.PayloadJson)
        End Function

    End Class
End Namespace
