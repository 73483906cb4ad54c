' Opens an admin session with a server and reports the outcome as an AdminConnectionResult. The
' sign-in method first closes any earlier link, then connects TCP, runs the TLS handshake, starts
' the reader loop, and sends a password challenge and proof. It ends in one of three ways: a full
' result with server status, a pending two-factor result that keeps the link open, or a failure
' result. The two verify methods finish a pending two-factor challenge on that same open link, so
' they depend on the sign-in method having returned a pending ChallengeId first.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

Partial Public Class StudioAdminConnection
    Implements IDisposable

    ''' <summary>
    ''' Failures come back as results with a FailureKind and message rather than as exceptions. The
    ''' only exception that escapes is cancellation requested through the caller's token.
    ''' </summary>
    Public Async Function AuthenticateAndGetServerStatusAsync(serverHost As String, adminPort As Integer, username As String, password As String, cancellationToken As CancellationToken, Optional attemptId As Long = 0) As Task(Of AdminConnectionResult)
        ' The masked form is used in every log line below, so the raw username only travels inside
        ' the request DTO.
        Dim maskedUsername As String = LogPrivacy.MaskUsername(username)
        Logger.Info("Studio admin connect/auth attempt {0} started. ConnectionInstance={1}; Target={2}:{3}; Username={4}; CancellationRequested={5}", attemptId, Me.InstanceId, serverHost, adminPort, maskedUsername, cancellationToken.IsCancellationRequested)
        Try
            ' Any previous client and stream are released before _client and _stream are replaced,
            ' so two attempts never share one socket.
            Close($"preparing attempt {attemptId}")
            ' Each attempt gets a new, strictly increasing generation number that is handed to the
            ' reader loop. For example, attempt 7 might run as generation 12 while an earlier loop
            ' still holds generation 11.
            Dim connectionGeneration As Long = Interlocked.Increment(_connectionGeneration)
            Logger.Debug("Studio admin attempt {0} created connection generation {1}. ConnectionInstance={2}", attemptId, connectionGeneration, Me.InstanceId)
            ' The linked source fires on either the caller's cancellation or the connect timeout.
            ' It is disposed when this Using block ends, so the timeout covers only the TCP
            ' connect and the TLS handshake.
            Using timeoutCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                timeoutCts.CancelAfter(TimeSpan.FromSeconds(ConnectTimeoutSeconds))

                Logger.Debug("Studio admin TCP connect started. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort)
                ' The timeout token is passed so that an unreachable host ends in an
                ' OperationCanceledException after ConnectTimeoutSeconds instead of hanging.
                _client = Await ConnectTcpClientAsync(serverHost, adminPort, timeoutCts.Token, attemptId, connectionGeneration)
                Logger.Info("Studio admin TCP connection established. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort)

                Logger.Info("Studio admin TLS handshake started. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort)
                ' The handshake uses the host name as well as the connected client, and its result
                ' becomes the stream that the reader loop and all later requests use.
                _stream = Await AuthenticateAsync(_client, serverHost, adminPort, timeoutCts.Token)
                ' The server certificate's thumbprint is kept from the finished handshake as the
                ' identity of this connection.
                _serverIdentityThumbprint = GetRemoteCertificateThumbprint(_stream)
                Logger.Info("Studio admin TLS handshake completed. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort)
                ' The loop starts before any request is sent, so replies to the challenge and
                ' proof requests below have a reader on this stream.
                StartReaderLoop(_stream, connectionGeneration, attemptId)
            End Using

            Logger.Debug("Studio admin password challenge request sent. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername)
            ' From here on, requests use the caller's token plus SendRequestWithTimeoutAsync's own
            ' timeout argument, not the connect timeout. The begin step sends only the username,
            ' and its reply feeds the proof step.
            Dim challengeBeginEnvelope As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(Of AdminPasswordChallengeBeginRequestDto)(
                "Admin.Auth.PasswordChallenge.Begin",
                New AdminPasswordChallengeBeginRequestDto() With {.Username = username},
                cancellationToken,
                5)

            ' If the server refuses the challenge, the link is closed and a blank server message
            ' is replaced with "Authentication failed."
            If Not challengeBeginEnvelope.Success Then
                Logger.Warn("Studio admin password challenge failed. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}; Message={6}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername, challengeBeginEnvelope.Message)
                Close($"authentication challenge failed in attempt {attemptId}")
                Return New AdminConnectionResult() With {
                    .IsConnected = True,
                    .IsAuthenticated = False,
                    .Message = If(String.IsNullOrWhiteSpace(challengeBeginEnvelope.Message), "Authentication failed.", challengeBeginEnvelope.Message)
                }
            End If

            ' The challenge data from the server is combined with the password in
            ' CreateAdminPasswordProofRequest to build the proof request.
            Dim challengeBegin As AdminPasswordChallengeBeginResponseDto = JsonProtocolSerializer.DeserializeObject(Of AdminPasswordChallengeBeginResponseDto)(challengeBeginEnvelope.PayloadJson)
            Logger.Debug("Studio admin auth proof request sent. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername)
            Dim authEnvelope As AdminResponseEnvelope = Await SendRequestWithTimeoutAsync(Of AdminAuthenticateProofRequestDto)(
                "Admin.Authenticate.Proof",
                CreateAdminPasswordProofRequest(username, password, challengeBegin),
                cancellationToken,
                5)
            Logger.Debug("Studio admin auth response received. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Success={5}; ErrorCode={6}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, authEnvelope.Success, authEnvelope.ErrorCode)
            If Not authEnvelope.Success Then
                Logger.Warn("Studio admin authentication failed. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}; Message={6}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername, authEnvelope.Message)
                Close($"authentication failed in attempt {attemptId}")
                Return New AdminConnectionResult() With {
                    .IsConnected = True,
                    .IsAuthenticated = False,
                    .Message = If(String.IsNullOrWhiteSpace(authEnvelope.Message), "Authentication failed.", authEnvelope.Message)
                }
            End If

            Dim authPayload As AdminAuthenticateResponseDto = JsonProtocolSerializer.DeserializeObject(Of AdminAuthenticateResponseDto)(authEnvelope.PayloadJson)
            ' An envelope can succeed while Authenticated is still false, so the payload is
            ' checked separately from the envelope's Success flag.
            If Not authPayload.Authenticated Then
                ' Both conditions must hold. A pending state with no ChallengeId falls through to
                ' the rejection path below and closes the link.
                If IsTwoFactorPendingState(authPayload.State) AndAlso
                    authPayload.ChallengeId.HasValue Then
                    Logger.Info("Studio admin authentication requires additional verification. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}; State={6}",
                        attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername, authPayload.State)
                    ' The link is left open and _isAuthenticated stays False, because
                    ' VerifyTwoFactorTotpAsync or VerifyTwoFactorRecoveryCodeAsync must continue
                    ' on this same stream. No server status is requested yet.
                    Return BuildConnectionResultFromAuthPayload(authPayload, Nothing, Nothing)
                End If

                Logger.Warn("Studio admin authentication was rejected by server. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}; Message={6}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername, authPayload.Message)
                Close($"authentication rejected in attempt {attemptId}")
                Return New AdminConnectionResult() With {
                    .IsConnected = True,
                    .IsAuthenticated = False,
                    .Message = If(String.IsNullOrWhiteSpace(authPayload.Message), "Authentication failed.", authPayload.Message)
                }
            End If

            ' The flag is set before the status request, so the connection counts as authenticated
            ' even if that request fails.
            _isAuthenticated = True
            Logger.Info("Studio admin authentication succeeded. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername)

            Logger.Debug("Studio admin post-auth server status request started. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort)
            Dim statusEnvelope As AdminResponseEnvelope = Await RequestServerStatusEnvelopeAsync(cancellationToken)
            Logger.Debug("Studio admin post-auth server status response received. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Success={5}; ErrorCode={6}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, statusEnvelope.Success, statusEnvelope.ErrorCode)
            ' A failed status request does not close the link or undo authentication. The identity
            ' fields are still returned, and the message falls back to the ErrorCode when the
            ' server message is blank.
            If Not statusEnvelope.Success Then
                Logger.Warn("Studio admin authenticated but server status failed. Attempt={0}; ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Message={5}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, statusEnvelope.Message)
                Return New AdminConnectionResult() With {
                    .IsConnected = True,
                    .IsAuthenticated = True,
                    .UserId = authPayload.UserId,
                    .Username = authPayload.Username,
                    .DisplayName = authPayload.DisplayName,
                    .Roles = If(authPayload.Roles, New List(Of String)()),
                    .EffectivePermissions = If(authPayload.EffectivePermissions, New List(Of String)()),
                    .IsProtected = authPayload.IsProtected,
                    .IsFullAdmin = authPayload.IsFullAdmin,
                    .Message = If(String.IsNullOrWhiteSpace(statusEnvelope.Message), statusEnvelope.ErrorCode, statusEnvelope.Message)
                }
            End If

            Dim payload As ServerStatusResponseDto = JsonProtocolSerializer.DeserializeObject(Of ServerStatusResponseDto)(statusEnvelope.PayloadJson)
            Logger.Info("Studio admin connect/auth attempt {0} completed. ConnectionInstance={1}; Generation={2}; Target={3}:{4}; Username={5}", attemptId, Me.InstanceId, connectionGeneration, serverHost, adminPort, maskedUsername)
            ' The authenticated identity is merged with the deserialized server status and the
            ' status envelope's message.
            Return BuildConnectionResultFromAuthPayload(authPayload, payload, statusEnvelope.Message)
        Catch ex As OperationCanceledException
            Logger.Info("Studio admin connect/auth attempt {0} cancelled. ConnectionInstance={1}; Target={2}:{3}; Username={4}", attemptId, Me.InstanceId, serverHost, adminPort, maskedUsername)
            Close($"attempt {attemptId} cancelled")
            ' Caller cancellation is rethrown after cleanup. Any other cancellation becomes a
            ' ServerUnavailable result with the connect-timeout message, including a cancellation
            ' raised after the handshake.
            If cancellationToken.IsCancellationRequested Then
                Throw
            End If
            Return New AdminConnectionResult() With {
                .IsConnected = False,
                .FailureKind = AdminConnectionFailureKind.ServerUnavailable,
                .Message = $"Timed out connecting to {serverHost}:{adminPort} after {ConnectTimeoutSeconds} seconds."
            }
        Catch ex As SocketException
            Logger.Error(ex, "Studio admin TCP connect failed. Attempt={0}; ConnectionInstance={1}; Target={2}:{3}; Username={4}; ExceptionType={5}; ExceptionMessage={6}", attemptId, Me.InstanceId, serverHost, adminPort, maskedUsername, ex.GetType().FullName, ex.Message)
            Close($"socket failure in attempt {attemptId}")
            ' The socket error text is appended to the message, for example "Server unavailable at
            ' host:9000. " followed by that text.
            Return New AdminConnectionResult() With {
                .IsConnected = False,
                .FailureKind = AdminConnectionFailureKind.ServerUnavailable,
                .Message = $"Server unavailable at {serverHost}:{adminPort}. {ex.Message}"
            }
        Catch ex As Exception
            ' Exceptions that IsLocalRuntimeDependencyFailure classifies as local component
            ' problems get their own FailureKind and a fixed message. All other exceptions fall
            ' through to ConnectionFailed.
            If IsLocalRuntimeDependencyFailure(ex) Then
                Logger.Error(ex, "Studio admin connect/auth attempt {0} failed due to local Studio dependency/version mismatch. ConnectionInstance={1}; Target={2}:{3}; Username={4}; ExceptionType={5}; ExceptionMessage={6}", attemptId, Me.InstanceId, serverHost, adminPort, maskedUsername, ex.GetType().FullName, ex.Message)
                Close($"local runtime dependency failure in attempt {attemptId}")
                Return New AdminConnectionResult() With {
                    .IsConnected = False,
                    .FailureKind = AdminConnectionFailureKind.LocalRuntimeDependencyFailure,
                    .Message = "Studio failed to load a required local component. Rebuild and restart Studio/Server."
                }
            End If
            Logger.Error(ex, "Studio admin connect/auth attempt {0} failed. ConnectionInstance={1}; Target={2}:{3}; Username={4}; ExceptionType={5}; ExceptionMessage={6}", attemptId, Me.InstanceId, serverHost, adminPort, maskedUsername, ex.GetType().FullName, ex.Message)
            Close($"failure in attempt {attemptId}")
            Return New AdminConnectionResult() With {
                .IsConnected = False,
                .FailureKind = AdminConnectionFailureKind.ConnectionFailed,
                .Message = $"Admin connection failed: {ex.Message}"
            }
        End Try
    End Function

    ''' <summary>
    ''' The challengeId must come from a pending result of AuthenticateAndGetServerStatusAsync on
    ''' this instance. Nothing passed for any device string is sent as an empty string, so the
    ''' request never carries Nothing in those fields.
    ''' </summary>
    Public Async Function VerifyTwoFactorTotpAsync(challengeId As Guid, code As String, cancellationToken As CancellationToken, Optional trustThisDevice As Boolean = False, Optional trustedDeviceName As String = "", Optional trustedDeviceWindowsUserName As String = "", Optional trustedDeviceClientLabel As String = "") As Task(Of AdminConnectionResult)
        Return Await CompleteTwoFactorChallengeAsync(Of AdminTwoFactorVerifyTotpRequestDto)(
            "Admin.Auth.TwoFactor.VerifyTotp",
            New AdminTwoFactorVerifyTotpRequestDto() With {
                .ChallengeId = challengeId,
                .Code = code,
                .TrustThisDevice = trustThisDevice,
                .TrustedDeviceName = If(trustedDeviceName, String.Empty),
                .TrustedDeviceWindowsUserName = If(trustedDeviceWindowsUserName, String.Empty),
                .TrustedDeviceClientLabel = If(trustedDeviceClientLabel, String.Empty)
            },
            cancellationToken)
    End Function

    ''' <summary>
    ''' Matches the TOTP path except for the operation name and the RecoveryCode field. Both are
    ''' completed through CompleteTwoFactorChallengeAsync, and null device strings are sent as empty
    ''' strings.
    ''' </summary>
    Public Async Function VerifyTwoFactorRecoveryCodeAsync(challengeId As Guid, recoveryCode As String, cancellationToken As CancellationToken, Optional trustThisDevice As Boolean = False, Optional trustedDeviceName As String = "", Optional trustedDeviceWindowsUserName As String = "", Optional trustedDeviceClientLabel As String = "") As Task(Of AdminConnectionResult)
        Return Await CompleteTwoFactorChallengeAsync(Of AdminTwoFactorVerifyRecoveryCodeRequestDto)(
            "Admin.Auth.TwoFactor.VerifyRecoveryCode",
            New AdminTwoFactorVerifyRecoveryCodeRequestDto() With {
                .ChallengeId = challengeId,
                .RecoveryCode = recoveryCode,
                .TrustThisDevice = trustThisDevice,
                .TrustedDeviceName = If(trustedDeviceName, String.Empty),
                .TrustedDeviceWindowsUserName = If(trustedDeviceWindowsUserName, String.Empty),
                .TrustedDeviceClientLabel = If(trustedDeviceClientLabel, String.Empty)
            },
            cancellationToken)
    End Function

End Class

End Namespace
