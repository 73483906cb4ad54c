' Runs the admin connection's two-factor flows by sending named protocol commands. Calls tied to a
' challenge carry a challenge id and go through shared helpers that either complete the challenge
' or send a typed request. The Current calls act on the signed-in account and check authentication
' first. Each Current call sends its request with the same timeout argument and turns an
' unsuccessful response into a StudioAdminRequestException carrying the server's error code and
' message. Otherwise it deserializes the payload JSON into the expected response type. Setup takes
' two steps: begin, then complete with a code.
Imports System.Net.Security
Imports System.Text.Json
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ' LBC-62: Completes a 2FA challenge by sending only the trusted-device token.
        Public Async Function VerifyTwoFactorTrustedDeviceAsync(challengeId As Guid, trustedDeviceId As String, token As String, cancellationToken As CancellationToken) As Task(Of AdminConnectionResult)
            ' A null device id or token becomes an empty string, so the request DTO never carries
            ' Nothing in those fields.
            Return Await CompleteTwoFactorChallengeAsync(
                "Admin.Auth.TwoFactor.TrustedDevice.Verify",
                New AdminTwoFactorTrustedDeviceVerifyRequestDto() With {
                    .ChallengeId = challengeId,
                    .TrustedDeviceId = If(trustedDeviceId, String.Empty),
                    .Token = If(token, String.Empty)
                },
                cancellationToken)
        End Function

        Public Async Function BeginTwoFactorSetupAsync(challengeId As Guid, cancellationToken As CancellationToken) As Task(Of AdminTwoFactorSetupBeginResponseDto)
            ' There is no EnsureAuthenticated here, because this step is identified by challengeId
            ' rather than by the current session.
            Dim response = Await SendTypedRequestAsync(Of AdminTwoFactorSetupBeginRequestDto, AdminTwoFactorSetupBeginResponseDto)(
                "Admin.Auth.TwoFactor.SetupBegin",
                New AdminTwoFactorSetupBeginRequestDto() With {
                    .ChallengeId = challengeId
                },
                cancellationToken,
                5)
            Return response
        End Function

        Public Async Function CompleteTwoFactorSetupAsync(challengeId As Guid, code As String, cancellationToken As CancellationToken) As Task(Of AdminConnectionResult)
            ' Shares the challenge completion path with trusted-device verification; only the
            ' command name and the DTO differ.
            Return Await CompleteTwoFactorChallengeAsync(
                "Admin.Auth.TwoFactor.SetupComplete",
                New AdminTwoFactorSetupCompleteRequestDto() With {
                    .ChallengeId = challengeId,
                    .Code = code
                },
                cancellationToken)
        End Function

        Public Async Function GetCurrentTwoFactorStatusAsync(cancellationToken As CancellationToken) As Task(Of AdminTwoFactorStatusResponseDto)
            ' Runs before the request is built or sent, so the authentication check always comes
            ' first for Current commands.
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(
                "Admin.Auth.TwoFactor.Current.Status.Get",
                New AdminTwoFactorStatusGetRequestDto(),
                cancellationToken,
                5)

            ' A failed response never reaches deserialization, so callers get either a DTO or an
            ' exception, never a partly filled result.
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of AdminTwoFactorStatusResponseDto)(response.PayloadJson)
        End Function

        Public Async Function BeginCurrentTwoFactorSetupAsync(cancellationToken As CancellationToken) As Task(Of AdminTwoFactorSetupBeginResponseDto)
            EnsureAuthenticated()
            ' Starts setup for the signed-in account, so no challenge id is needed, unlike
            ' BeginTwoFactorSetupAsync.
            Dim response = Await SendRequestWithTimeoutAsync(
                "Admin.Auth.TwoFactor.Current.Setup.Begin",
                New AdminTwoFactorCurrentSetupBeginRequestDto(),
                cancellationToken,
                5)

            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of AdminTwoFactorSetupBeginResponseDto)(response.PayloadJson)
        End Function

        Public Async Function CompleteCurrentTwoFactorSetupAsync(code As String, cancellationToken As CancellationToken) As Task(Of AdminTwoFactorRecoveryCodesRegenerateResponseDto)
            EnsureAuthenticated()
            ' Completion answers with the recovery-codes response type, the same one
            ' RegenerateCurrentTwoFactorRecoveryCodesAsync returns. A null code is sent as an
            ' empty string.
            Dim response = Await SendRequestWithTimeoutAsync(
                "Admin.Auth.TwoFactor.Current.Setup.Complete",
                New AdminTwoFactorCurrentSetupCompleteRequestDto() With {
                    .Code = If(code, String.Empty)
                },
                cancellationToken,
                5)

            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of AdminTwoFactorRecoveryCodesRegenerateResponseDto)(response.PayloadJson)
        End Function

        Public Async Function RegenerateCurrentTwoFactorRecoveryCodesAsync(verificationCode As String, useRecoveryCode As Boolean, cancellationToken As CancellationToken) As Task(Of AdminTwoFactorRecoveryCodesRegenerateResponseDto)
            EnsureAuthenticated()
            ' The verification code (empty if Nothing) and the useRecoveryCode flag are sent to
            ' the server in the same request.
            Dim response = Await SendRequestWithTimeoutAsync(
                "Admin.Auth.TwoFactor.Current.RecoveryCodes.Regenerate",
                New AdminTwoFactorRecoveryCodesRegenerateRequestDto() With {
                    .VerificationCode = If(verificationCode, String.Empty),
                    .UseRecoveryCode = useRecoveryCode
                },
                cancellationToken,
                5)

            ' The same failure handling as the other Current calls applies, so the server's error
            ' code reaches the caller through the exception.
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If

            ' The deserialized payload is what the caller gets back after regeneration succeeds.
            Return JsonProtocolSerializer.DeserializeObject(Of AdminTwoFactorRecoveryCodesRegenerateResponseDto)(response.PayloadJson)
        End Function

    End Class

End Namespace
