' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. One admin connection to it.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Transport

''' <summary>
''' One TLS connection: a single reader answers each request in turn, while replies and pushed
''' events share the stream under one write lock. Sign-in progress is kept here, so a challenge
''' is only good on the connection that asked for it.
''' </summary>
Public NotInheritable Class AdminSession

    Private Const HandshakeTimeoutSeconds As Integer = 15

    Private ReadOnly _server As StandInServer
    Private ReadOnly _client As TcpClient
    Private ReadOnly _transport As New JsonMessageTransport()
    Private ReadOnly _writeLock As New SemaphoreSlim(1, 1)
    Private _stream As SslStream

    Friend Sub New(server As StandInServer, client As TcpClient)
        _server = server
        _client = client
    End Sub

    ''' <summary>
    ''' The signed-in user; Nothing until the password and any second factor are verified.
    ''' </summary>
    Public Property User As UserAccount

    ''' <summary>
    ''' How the user signed in (Password, Totp, RecoveryCode or TrustedDevice), for the audit.
    ''' </summary>
    Public Property AuthMode As String

    Friend Property PasswordChallenge As PendingPasswordChallenge
    Friend Property TwoFactorChallenge As PendingTwoFactorChallenge

    ''' <summary>
    ''' The secret offered by Current.Setup.Begin until Current.Setup.Complete confirms it.
    ''' </summary>
    Friend Property PendingSetupSecret As String

    Friend Async Function RunAsync(cancellationToken As CancellationToken) As Task
        Try
            _stream = New SslStream(_client.GetStream(), False)
            Using handshakeCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                handshakeCts.CancelAfter(TimeSpan.FromSeconds(HandshakeTimeoutSeconds))
                Await _stream.AuthenticateAsServerAsync(New SslServerAuthenticationOptions With {
                    .ServerCertificate = _server.Certificate,
                    .EnabledSslProtocols = SslProtocols.Tls12 Or SslProtocols.Tls13,
                    .ClientCertificateRequired = False
                }, handshakeCts.Token).ConfigureAwait(False)
            End Using

            While True
                Dim json = Await _transport.ReadJsonAsync(_stream, cancellationToken).ConfigureAwait(False)
                If json Is Nothing Then Exit While
                Dim request = JsonProtocolSerializer.DeserializeObject(Of AdminRequestEnvelope)(json)
                If request Is Nothing Then Exit While
                Await SendAsync(_server.Dispatch(Me, request), cancellationToken).ConfigureAwait(False)
            End While
        Catch ex As Exception
            ' The client left, broke the framing or the server is stopping: the session just ends.
        Finally
            Close()
        End Try
    End Function

    Friend Async Function SendAsync(Of TMessage)(message As TMessage, cancellationToken As CancellationToken) As Task
        Await _writeLock.WaitAsync(cancellationToken).ConfigureAwait(False)
        Try
            Await _transport.SendJsonAsync(_stream, JsonProtocolSerializer.SerializeObject(message), cancellationToken).ConfigureAwait(False)
        Finally
            _writeLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Writes an event; a connection that can't take it is closed instead.
    ''' </summary>
    Friend Async Function TrySendAsync(envelope As AdminEventEnvelope) As Task
        Try
            Await SendAsync(envelope, CancellationToken.None).ConfigureAwait(False)
        Catch ex As Exception
            Close()
        End Try
    End Function

    Public Sub Close()
        User = Nothing
        _stream?.Dispose()
        _client.Dispose()
    End Sub

End Class

Friend NotInheritable Class PendingPasswordChallenge
    Public Property ChallengeId As Guid
    Public Property Username As String
    Public Property Nonce As Byte()
    Public Property ExpiresUtc As DateTimeOffset
End Class

''' <summary>
''' A password that was right, waiting for its second factor (or for two-factor setup).
''' </summary>
Friend NotInheritable Class PendingTwoFactorChallenge
    Public Property ChallengeId As Guid
    Public Property User As UserAccount
    Public Property AuthState As String
    Public Property ExpiresUtc As DateTimeOffset
    Public Property FailedAttempts As Integer
    Public Property SetupSecret As String
End Class
