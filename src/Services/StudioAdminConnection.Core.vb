Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Transport
Imports NLog

Namespace Services

    ''' <summary>
    ''' The connection's core: one TLS stream per sign-in, one reader loop that hands replies to
    ''' their pending request by RequestId and raises events, and serialized writes, because UI
    ''' calls overlap on the same stream.
    ''' </summary>
    Partial Public Class StudioAdminConnection
        Implements IDisposable

#Region "Fields"

        Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
        Private Shared _lastInstanceId As Long

        Private Const ConnectTimeoutSeconds As Integer = 15
        Private Const UploadRequestTimeoutSeconds As Integer = 120

        Private ReadOnly _transport As New JsonMessageTransport()
        Private ReadOnly _pendingRequests As New ConcurrentDictionary(Of Guid, TaskCompletionSource(Of AdminResponseEnvelope))()
        Private ReadOnly _writeLock As New SemaphoreSlim(1, 1)
        Private ReadOnly _stateLock As New Object()

        Private _client As TcpClient
        Private _stream As SslStream
        Private _readerCancellation As CancellationTokenSource
        Private _isAuthenticated As Boolean
        Private _serverIdentityThumbprint As String = String.Empty
        Private _connectionGeneration As Long

#End Region

#Region "Public surface"

        ''' <summary>
        ''' Raised on the reader thread for every message the server pushes.
        ''' </summary>
        Public Event AdminEventReceived As EventHandler(Of AdminEventEnvelope)

        ''' <summary>
        ''' Raised once for each open connection that ends, whoever ends it.
        ''' </summary>
        Public Event ConnectionClosed As EventHandler(Of StudioAdminConnectionClosedEventArgs)

        Public ReadOnly Property InstanceId As Long = Interlocked.Increment(_lastInstanceId)

        Public ReadOnly Property IsConnected As Boolean
            Get
                Dim client = _client
                Return client IsNot Nothing AndAlso client.Connected AndAlso _stream IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsAuthenticated As Boolean
            Get
                Return _isAuthenticated AndAlso IsConnected
            End Get
        End Property

        Public Async Function GetServerStatusAsync(cancellationToken As CancellationToken) As Task(Of ServerStatusResponseDto)
            EnsureAuthenticated()
            Dim response = Await RequestServerStatusEnvelopeAsync(cancellationToken).ConfigureAwait(False)
            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of ServerStatusResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Ends the session: the reader stops, the socket closes, every pending request fails, and
        ''' ConnectionClosed is raised if a connection was open.
        ''' </summary>
        Public Sub Close(reason As String)
            Dim client As TcpClient
            Dim stream As SslStream
            Dim readerCancellation As CancellationTokenSource
            SyncLock _stateLock
                client = _client
                stream = _stream
                readerCancellation = _readerCancellation
                _client = Nothing
                _stream = Nothing
                _readerCancellation = Nothing
                _isAuthenticated = False
                _serverIdentityThumbprint = String.Empty
            End SyncLock

            If client Is Nothing AndAlso stream Is Nothing Then Return
            Logger.Info("Studio admin connection closed. ConnectionInstance={0}; Reason={1}", InstanceId, reason)

            readerCancellation?.Cancel()
            stream?.Dispose()
            client?.Dispose()
            readerCancellation?.Dispose()

            For Each pendingId In _pendingRequests.Keys
                Dim pending As TaskCompletionSource(Of AdminResponseEnvelope) = Nothing
                If _pendingRequests.TryRemove(pendingId, pending) Then
                    pending.TrySetException(New IOException($"The admin connection was closed ({reason})."))
                End If
            Next

            RaiseEvent ConnectionClosed(Me, New StudioAdminConnectionClosedEventArgs(reason))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close("disposed")
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "Connect and read"

        Private Shared Async Function ConnectTcpClientAsync(serverHost As String, serverPort As Integer, cancellationToken As CancellationToken, attemptId As Long, generation As Long) As Task(Of TcpClient)
            Dim client As New TcpClient()
            Try
                Await client.ConnectAsync(serverHost, serverPort, cancellationToken).ConfigureAwait(False)
                Return client
            Catch
                Logger.Debug("Studio admin TCP connect did not complete. Attempt={0}; Generation={1}", attemptId, generation)
                client.Dispose()
                Throw
            End Try
        End Function

        Private Sub StartReaderLoop(stream As SslStream, generation As Long, attemptId As Long)
            Dim readerCancellation As New CancellationTokenSource()
            SyncLock _stateLock
                _readerCancellation = readerCancellation
            End SyncLock
            Dim token = readerCancellation.Token
            Task.Run(Function() ReadLoopAsync(stream, generation, attemptId, token))
        End Sub

        Private Function IsCurrentConnection(stream As SslStream, generation As Long) As Boolean
            Return stream IsNot Nothing AndAlso
                   ReferenceEquals(_stream, stream) AndAlso
                   Volatile.Read(_connectionGeneration) = generation
        End Function

        ''' <summary>
        ''' A message with an EventName is an event; any other is the reply to the pending request
        ''' with its RequestId. The end of the stream ends the reader with an error, so the
        ''' connection is closed.
        ''' </summary>
        Private Sub DispatchIncomingAdminMessage(json As String)
            If json Is Nothing Then
                Throw New EndOfStreamException("The Server closed the admin connection.")
            End If

            Dim eventEnvelope = JsonProtocolSerializer.DeserializeObject(Of AdminEventEnvelope)(json)
            If eventEnvelope IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(eventEnvelope.EventName) Then
                RaiseEvent AdminEventReceived(Me, eventEnvelope)
                Return
            End If

            Dim response = JsonProtocolSerializer.DeserializeObject(Of AdminResponseEnvelope)(json)
            Dim pending As TaskCompletionSource(Of AdminResponseEnvelope) = Nothing
            If response IsNot Nothing AndAlso _pendingRequests.TryRemove(response.RequestId, pending) Then
                pending.TrySetResult(response)
            Else
                Logger.Debug("Studio admin reply without a pending request ignored. RequestId={0}", response?.RequestId)
            End If
        End Sub

        Private Shared Function GetRemoteCertificateThumbprint(stream As SslStream) As String
            If stream?.RemoteCertificate Is Nothing Then Return String.Empty
            Return CertificateFingerprint.FromCertificate(New X509Certificate2(stream.RemoteCertificate))
        End Function

        Private Shared Function IsLocalRuntimeDependencyFailure(ex As Exception) As Boolean
            Dim current = ex
            While current IsNot Nothing
                If TypeOf current Is FileNotFoundException OrElse
                   TypeOf current Is FileLoadException OrElse
                   TypeOf current Is BadImageFormatException Then
                    Return True
                End If
                current = current.InnerException
            End While
            Return False
        End Function

#End Region

#Region "Requests"

        Private Sub EnsureAuthenticated()
            If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
                Throw New InvalidOperationException("The admin connection is not authenticated.")
            End If
        End Sub

        ''' <summary>
        ''' Sends one request and waits for its reply. The timeout covers both the write and the
        ''' wait; only the caller's own cancellation surfaces as OperationCanceledException.
        ''' </summary>
        Private Async Function SendRequestWithTimeoutAsync(Of TRequest)(kind As String,
                                                                       payload As TRequest,
                                                                       cancellationToken As CancellationToken,
                                                                       timeoutSeconds As Integer) As Task(Of AdminResponseEnvelope)
            Dim stream = _stream
            If stream Is Nothing Then
                Throw New InvalidOperationException("The admin connection is not open.")
            End If

            Dim envelope As New AdminRequestEnvelope With {
                .RequestId = Guid.NewGuid(),
                .Kind = kind,
                .PayloadJson = JsonProtocolSerializer.SerializeObject(payload)
            }
            Dim pending As New TaskCompletionSource(Of AdminResponseEnvelope)(TaskCreationOptions.RunContinuationsAsynchronously)
            _pendingRequests(envelope.RequestId) = pending
            Try
                Using timeoutCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                    timeoutCts.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))
                    Await _writeLock.WaitAsync(timeoutCts.Token).ConfigureAwait(False)
                    Try
                        Await _transport.SendJsonAsync(stream, JsonProtocolSerializer.SerializeObject(envelope), timeoutCts.Token).ConfigureAwait(False)
                    Finally
                        _writeLock.Release()
                    End Try
                    Using timeoutCts.Token.Register(Sub() pending.TrySetCanceled(timeoutCts.Token))
                        Return Await pending.Task.ConfigureAwait(False)
                    End Using
                End Using
            Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
                Throw New TimeoutException($"The Server did not answer {kind} within {timeoutSeconds} seconds.", ex)
            Finally
                _pendingRequests.TryRemove(envelope.RequestId, Nothing)
            End Try
        End Function

        Private Async Function SendTypedRequestAsync(Of TRequest, TResponse)(kind As String,
                                                                           payload As TRequest,
                                                                           cancellationToken As CancellationToken,
                                                                           timeoutSeconds As Integer) As Task(Of TResponse)
            Dim response = Await SendRequestWithTimeoutAsync(kind, payload, cancellationToken, timeoutSeconds).ConfigureAwait(False)
            If Not response.Success Then
                Throw New StudioAdminRequestException(response.ErrorCode, response.Message)
            End If
            Return JsonProtocolSerializer.DeserializeObject(Of TResponse)(response.PayloadJson)
        End Function

        Private Function RequestServerStatusEnvelopeAsync(cancellationToken As CancellationToken) As Task(Of AdminResponseEnvelope)
            Return SendRequestWithTimeoutAsync(Of Object)("Server.Status.Get", Nothing, cancellationToken, 5)
        End Function

#End Region

#Region "Sign-in"

        ''' <summary>
        ''' The proof is an HMAC-SHA256 over the server's nonce, keyed with the PBKDF2-SHA256 key of
        ''' the password, so the password itself never crosses the wire.
        ''' </summary>
        Private Shared Function CreateAdminPasswordProofRequest(username As String,
                                                                password As String,
                                                                challenge As AdminPasswordChallengeBeginResponseDto) As AdminAuthenticateProofRequestDto
            If challenge Is Nothing Then
                Throw New InvalidOperationException("The Server sent no password challenge.")
            End If
            Dim key = Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(If(password, String.Empty)),
                                                If(challenge.Salt, Array.Empty(Of Byte)()),
                                                challenge.Iterations,
                                                HashAlgorithmName.SHA256,
                                                32)
            Return New AdminAuthenticateProofRequestDto With {
                .Username = username,
                .ChallengeId = challenge.ChallengeId,
                .Proof = HMACSHA256.HashData(key, If(challenge.Nonce, Array.Empty(Of Byte)()))
            }
        End Function

        Private Shared Function IsTwoFactorPendingState(state As String) As Boolean
            Return String.Equals(state, "TwoFactorRequired", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(state, "TwoFactorSetupRequired", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Sends one two-factor step on the connection left open by the password step. A refused
        ''' step carries the server's error code as AuthState, so an invalidated challenge can be
        ''' told apart from a wrong code.
        ''' </summary>
        Private Async Function CompleteTwoFactorChallengeAsync(Of TRequest)(kind As String,
                                                                           payload As TRequest,
                                                                           cancellationToken As CancellationToken) As Task(Of AdminConnectionResult)
            Dim envelope = Await SendRequestWithTimeoutAsync(kind, payload, cancellationToken, 5).ConfigureAwait(False)
            If Not envelope.Success Then
                Logger.Warn("Studio admin two-factor step refused. Kind={0}; ErrorCode={1}", kind, envelope.ErrorCode)
                Return New AdminConnectionResult With {
                    .IsConnected = True,
                    .IsAuthenticated = False,
                    .AuthState = If(envelope.ErrorCode, String.Empty),
                    .Message = If(String.IsNullOrWhiteSpace(envelope.Message), "Two-factor verification failed.", envelope.Message),
                    .ServerIdentityThumbprint = _serverIdentityThumbprint
                }
            End If

            Dim authPayload = JsonProtocolSerializer.DeserializeObject(Of AdminAuthenticateResponseDto)(envelope.PayloadJson)
            If Not authPayload.Authenticated Then
                Return BuildConnectionResultFromAuthPayload(authPayload, Nothing, authPayload.Message)
            End If

            _isAuthenticated = True
            Dim statusEnvelope = Await RequestServerStatusEnvelopeAsync(cancellationToken).ConfigureAwait(False)
            Dim status = If(statusEnvelope.Success, JsonProtocolSerializer.DeserializeObject(Of ServerStatusResponseDto)(statusEnvelope.PayloadJson), Nothing)
            Return BuildConnectionResultFromAuthPayload(authPayload, status, statusEnvelope.Message)
        End Function

        Private Function BuildConnectionResultFromAuthPayload(authPayload As AdminAuthenticateResponseDto,
                                                              status As ServerStatusResponseDto,
                                                              message As String) As AdminConnectionResult
            Return New AdminConnectionResult With {
                .IsConnected = True,
                .IsAuthenticated = authPayload.Authenticated AndAlso _isAuthenticated,
                .Message = If(String.IsNullOrWhiteSpace(message), If(authPayload.Message, String.Empty), message),
                .UserId = authPayload.UserId,
                .Username = If(authPayload.Username, String.Empty),
                .DisplayName = If(authPayload.DisplayName, String.Empty),
                .Roles = If(authPayload.Roles, New List(Of String)()),
                .EffectivePermissions = If(authPayload.EffectivePermissions, New List(Of String)()),
                .IsProtected = authPayload.IsProtected,
                .IsFullAdmin = authPayload.IsFullAdmin,
                .Status = status,
                .AuthState = If(authPayload.State, String.Empty),
                .ChallengeId = authPayload.ChallengeId,
                .ChallengeExpiresUtc = authPayload.ChallengeExpiresUtc,
                .RecoveryCodeAllowed = authPayload.RecoveryCodeAllowed,
                .TrustedDevicesAllowed = authPayload.TrustedDevicesAllowed,
                .TrustedDeviceDays = authPayload.TrustedDeviceDays,
                .TwoFactorMethod = If(String.IsNullOrWhiteSpace(authPayload.TwoFactorMethod), "None", authPayload.TwoFactorMethod),
                .RecoveryCodes = If(authPayload.RecoveryCodes, New List(Of String)()),
                .TrustedDeviceId = If(authPayload.TrustedDeviceId, String.Empty),
                .TrustedDeviceToken = If(authPayload.TrustedDeviceToken, String.Empty),
                .TrustedDeviceExpiresUtc = authPayload.TrustedDeviceExpiresUtc,
                .ServerIdentityThumbprint = _serverIdentityThumbprint
            }
        End Function

#End Region

        Partial Private NotInheritable Class StudioServerCertificateValidator

            Public Sub New(serverHost As String, serverPort As Integer, trustStore As StudioServerTrustStore)
                _serverHost = serverHost
                _serverPort = serverPort
                _trustStore = trustStore
            End Sub

            Public Property LastValidationFailureMessage As String = String.Empty

            ''' <summary>
            ''' Trust comes from the pin, not from a CA chain: an unknown server is trusted only
            ''' when the user accepts it, a pinned one must match and pass the revocation policy,
            ''' and a changed certificate is always refused.
            ''' </summary>
            Public Function ValidateServerCertificate(sender As Object,
                                                      certificate As X509Certificate,
                                                      chain As X509Chain,
                                                      sslPolicyErrors As SslPolicyErrors) As Boolean
                If certificate Is Nothing Then
                    LastValidationFailureMessage = $"The Server at {_serverHost}:{_serverPort} presented no certificate. Connection refused."
                    Return False
                End If

                Dim presented As New X509Certificate2(certificate)
                Dim fingerprint = CertificateFingerprint.FromCertificate(presented)
                Dim record = _trustStore.Find(_serverHost, _serverPort)
                If record Is Nothing Then
                    Return TrustPresentedCertificate(presented, fingerprint, sslPolicyErrors)
                End If

                If Not CertificateFingerprint.EqualsFingerprint(record.CertificateFingerprint, fingerprint) Then
                    LastValidationFailureMessage =
                        $"The Server certificate for {_serverHost}:{_serverPort} does not match the trusted fingerprint. Connection refused."
                    If ShowCertificateChangedWarning(record.CertificateFingerprint, fingerprint) Then
                        _trustStore.Remove(_serverHost, _serverPort)
                    End If
                    Return False
                End If

                If Not ValidateRevocationForPinnedServerCertificate(presented) Then Return False

                _trustStore.MarkSeen(_serverHost, _serverPort)
                LastValidationFailureMessage = String.Empty
                Return True
            End Function

        End Class

    End Class

End Namespace
