' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. It lets Alverix Studio sign in and run its requests against state kept in memory.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

''' <summary>
''' The admin endpoint: TLS on 127.0.0.1 with a certificate made at start or kept from an earlier
''' one, one <see cref="AdminSession"/> per connection, and a table of request kinds that each area
''' file fills from its own Register*Kinds method, each kind with the permissions it needs.
''' </summary>
Partial Public NotInheritable Class StandInServer
    Implements IDisposable

    Public Const DefaultPort As Integer = 45751

    Private ReadOnly _kinds As New Dictionary(Of String, KindRegistration)(StringComparer.Ordinal)
    Private ReadOnly _sessions As New ConcurrentDictionary(Of AdminSession, Byte)()
    Private ReadOnly _stopping As New CancellationTokenSource()
    Private _listener As TcpListener

    Public ReadOnly Property State As ServerState
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property CertificateFingerprint As String
    Friend ReadOnly Property Certificate As X509Certificate2

    ''' <summary>
    ''' The file the certificate is kept in across restarts; Nothing when it lives in memory only.
    ''' </summary>
    Friend ReadOnly Property CertificatePath As String

    Private Sub New(state As ServerState)
        Me.State = state
        RegisterSignInKinds()
        RegisterSecurityKinds()
        RegisterDevicesKinds()
        RegisterPackageKinds()
        RegisterAdministrationKinds()
        RegisterDashboardKinds()
    End Sub

    ''' <summary>
    ''' Loads the seed, takes the certificate and starts listening on 127.0.0.1; port 0 takes any
    ''' free port, which <see cref="Port"/> then tells. The certificate is read from
    ''' certificatePath, or made and saved there when the file is missing, so that a client's
    ''' stored pin still matches after a restart; without a path it is made for this run only.
    ''' </summary>
    Public Shared Function Start(port As Integer, seedPath As String, Optional certificatePath As String = Nothing) As StandInServer
        Dim server As New StandInServer(ServerState.Load(seedPath))
        server._CertificatePath = certificatePath
        Dim kept = certificatePath IsNot Nothing AndAlso File.Exists(certificatePath)
        server._Certificate = If(kept, X509CertificateLoader.LoadPkcs12FromFile(certificatePath, Nothing), CreateCertificate())
        If certificatePath IsNot Nothing AndAlso Not kept Then File.WriteAllBytes(certificatePath, server.Certificate.Export(X509ContentType.Pfx))
        server._CertificateFingerprint = Global.Alverix.Common.CertificateFingerprint.FromCertificate(server.Certificate)
        server._listener = New TcpListener(IPAddress.Loopback, port)
        server._listener.Start()
        server._Port = CType(server._listener.LocalEndpoint, IPEndPoint).Port
        Task.Run(Function() server.AcceptLoopAsync())
        Return server
    End Function

    ''' <summary>
    ''' Stops listening and closes every session.
    ''' </summary>
    Public Sub [Stop]()
        If _stopping.IsCancellationRequested Then Return
        _stopping.Cancel()
        _listener?.Stop()
        DropAllConnections()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>
    ''' Closes every open connection while the server keeps listening, as a restart or a network
    ''' fault would.
    ''' </summary>
    Public Sub DropAllConnections()
        For Each session In _sessions.Keys
            session.Close()
        Next
    End Sub

    ''' <summary>
    ''' Pushes an event to every signed-in session. Areas call it when their state changes; the
    ''' task ends when every session has been written to or has failed.
    ''' </summary>
    Public Function BroadcastEventAsync(Of TPayload)(eventName As String, payload As TPayload) As Task
        Dim envelope As New AdminEventEnvelope With {
            .EventName = eventName,
            .PayloadJson = JsonProtocolSerializer.SerializeObject(payload)
        }
        Return Task.WhenAll(_sessions.Keys.Where(Function(s) s.User IsNot Nothing).Select(Function(s) s.TrySendAsync(envelope)))
    End Function

    Friend ReadOnly Property SessionCount As Integer
        Get
            Return _sessions.Count
        End Get
    End Property

    Private Async Function AcceptLoopAsync() As Task
        While Not _stopping.IsCancellationRequested
            Dim client As TcpClient
            Try
                client = Await _listener.AcceptTcpClientAsync(_stopping.Token).ConfigureAwait(False)
            Catch ex As Exception When _stopping.IsCancellationRequested OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim session As New AdminSession(Me, client)
            _sessions(session) = 0
            Dim unused = session.RunAsync(_stopping.Token).ContinueWith(Sub(t) _sessions.TryRemove(session, Nothing))
        End While
    End Function

    Private Shared Function CreateCertificate() As X509Certificate2
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=Alverix Stand-in Server", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Using created = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1))
                ' Re-imported from PFX so that SslStream can use the private key on every OS, and
                ' exportable so that Start can keep it in a file.
                Return X509CertificateLoader.LoadPkcs12(created.Export(X509ContentType.Pfx), Nothing, X509KeyStorageFlags.Exportable)
            End Using
        End Using
    End Function

#Region "Request kinds"

    Private NotInheritable Class KindRegistration
        Public Property AllowAnonymous As Boolean
        Public Property Permissions As String()
        Public Property Handler As Func(Of AdminSession, String, AdminResponseEnvelope)
    End Class

    ''' <summary>
    ''' A kind for signed-in users holding one of the permissions (none listed: any signed-in
    ''' user). The payload is read into TRequest before the handler runs, through
    ''' <see cref="RunAudited"/>, which audits the kinds that change something.
    ''' </summary>
    Private Sub Register(Of TRequest)(kind As String, handler As Func(Of AdminSession, TRequest, AdminResponseEnvelope), ParamArray permissions As String())
        _kinds(kind) = New KindRegistration With {
            .Permissions = permissions,
            .Handler = Function(session, json) RunAudited(kind, session, JsonProtocolSerializer.DeserializeObject(Of TRequest)(json), handler)
        }
    End Sub

    ''' <summary>
    ''' A kind answered before sign-in.
    ''' </summary>
    Private Sub RegisterSignInKind(Of TRequest)(kind As String, handler As Func(Of AdminSession, TRequest, AdminResponseEnvelope))
        Register(kind, handler)
        _kinds(kind).AllowAnonymous = True
    End Sub

    ''' <summary>
    ''' Answers one request. Handlers run one at a time under the state lock, so they read and
    ''' change the state without locks of their own.
    ''' </summary>
    Friend Function Dispatch(session As AdminSession, request As AdminRequestEnvelope) As AdminResponseEnvelope
        Dim registration As KindRegistration = Nothing
        Dim response As AdminResponseEnvelope
        SyncLock State.Sync
            If Not _kinds.TryGetValue(If(request.Kind, String.Empty), registration) Then
                response = Fail("UnknownKind", $"The Alverix stand-in server does not know the request kind '{request.Kind}'.")
            ElseIf Not registration.AllowAnonymous AndAlso session.User Is Nothing Then
                response = Fail("NotAuthenticated", $"Sign in before sending {request.Kind}.")
            ElseIf Not registration.AllowAnonymous AndAlso Not State.HasAnyPermission(session.User, registration.Permissions) Then
                response = Fail("AccessDenied", $"{request.Kind} needs the permission {String.Join(" or ", registration.Permissions)}.")
            Else
                Try
                    response = registration.Handler(session, request.PayloadJson)
                Catch ex As JsonException
                    response = Fail("InvalidPayload", $"The payload of {request.Kind} could not be read: {ex.Message}")
                End Try
            End If
        End SyncLock
        response.RequestId = request.RequestId
        Return response
    End Function

    Friend Shared Function Ok(Of TPayload)(payload As TPayload) As AdminResponseEnvelope
        Return New AdminResponseEnvelope With {
            .Success = True,
            .PayloadJson = JsonProtocolSerializer.SerializeObject(payload)
        }
    End Function

    Friend Shared Function Fail(errorCode As String, message As String) As AdminResponseEnvelope
        Return New AdminResponseEnvelope With {.Success = False, .ErrorCode = errorCode, .Message = message}
    End Function

#End Region

End Class
