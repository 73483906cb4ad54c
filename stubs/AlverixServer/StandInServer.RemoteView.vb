' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Remote View sessions, and the device's view endpoint played on loopback: it takes the
' viewer's TLS connection with a certificate of its own (the one the session pins), checks the
' handshake and sends blank frames.
Imports System.Buffers.Binary
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private NotInheritable Class RemoteViewSession
        Public Property Status As RemoteViewSessionStatus
        Public Property DeviceId As Guid
        Public Property Token As String
        Public Property Fps As Integer
        Public Property Endpoint As RemoteViewEndpoint
    End Class

    Private ReadOnly _remoteViewSessions As New Dictionary(Of Guid, RemoteViewSession)()

    Private Sub RegisterRemoteViewKinds()
        Register(Of RemoteViewSessionRequestDto)("RemoteView.Session.Request", AddressOf RequestRemoteView, "remote.view")
        Register(Of RemoteViewSessionActionRequestDto)("RemoteView.Session.Get", Function(s, r) WithRemoteViewSession(r.SessionId, Function(session) RemoteViewReply(session, True, String.Empty)), "remote.view")
        Register(Of RemoteViewSessionActionRequestDto)("RemoteView.Control.Request", AddressOf RequestRemoteControl, "remote.control")
        Register(Of RemoteViewSessionActionRequestDto)("RemoteView.Session.Stop", AddressOf StopRemoteView, "remote.view")
    End Sub

    ''' <summary>
    ''' Starts the device's view endpoint when the device is online and its agent policy allows
    ''' Remote View; no one sits at the device, so the session is active at once.
    ''' </summary>
    Private Function RequestRemoteView(session As AdminSession, request As RemoteViewSessionRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        If Not device.IsOnline Then Return Ok(New RemoteViewSessionResponseDto With {.Message = $"{device.MachineName} is offline."})
        If Not State.GetEffectiveAgentPolicy(device, Nothing, Nothing).AllowRemoteView Then
            Return Ok(New RemoteViewSessionResponseDto With {.Message = $"The agent policy of {device.MachineName} does not allow Remote View."})
        End If
        Dim viewSession As New RemoteViewSession With {
            .DeviceId = device.DeviceId,
            .Token = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32)),
            .Fps = Math.Clamp(request.Fps, 1, 30),
            .Status = New RemoteViewSessionStatus With {
                .SessionId = Guid.NewGuid(),
                .State = RemoteViewSessionState.Active,
                .ConsentMode = RemoteViewConsentMode.None,
                .LastMessage = $"Remote View is active on {device.MachineName}."
            }
        }
        viewSession.Endpoint = New RemoteViewEndpoint(viewSession, _stopping.Token)
        viewSession.Status.ViewerPort = viewSession.Endpoint.Port
        viewSession.Status.MediaCertificateFingerprint = viewSession.Endpoint.CertificateFingerprint
        _remoteViewSessions(viewSession.Status.SessionId) = viewSession
        Return RemoteViewReply(viewSession, True, viewSession.Status.LastMessage, viewSession.Token)
    End Function

    Private Function RequestRemoteControl(session As AdminSession, request As RemoteViewSessionActionRequestDto) As AdminResponseEnvelope
        Return WithRemoteViewSession(request.SessionId, Function(viewSession)
                                                            Dim status = viewSession.Status
                                                            If status.State <> RemoteViewSessionState.Active AndAlso status.State <> RemoteViewSessionState.ControlDenied Then
                                                                Return RemoteViewReply(viewSession, False, $"Remote Control needs an active session; it is {status.State}.")
                                                            End If
                                                            Dim device = State.FindDevice(viewSession.DeviceId)
                                                            If device IsNot Nothing AndAlso State.GetEffectiveAgentPolicy(device, Nothing, Nothing).AllowRemoteControl Then
                                                                status.State = RemoteViewSessionState.ControlActive
                                                                status.LastMessage = "Remote Control is active."
                                                            Else
                                                                status.State = RemoteViewSessionState.ControlDenied
                                                                status.LastMessage = "Remote Control was denied by the agent policy."
                                                            End If
                                                            Return RemoteViewReply(viewSession, True, status.LastMessage)
                                                        End Function)
    End Function

    Private Function StopRemoteView(session As AdminSession, request As RemoteViewSessionActionRequestDto) As AdminResponseEnvelope
        Return WithRemoteViewSession(request.SessionId, Function(viewSession)
                                                            viewSession.Endpoint.Stop()
                                                            viewSession.Status.State = RemoteViewSessionState.Ended
                                                            viewSession.Status.ViewerPort = Nothing
                                                            viewSession.Status.LastMessage = "Remote View session ended."
                                                            Return RemoteViewReply(viewSession, True, viewSession.Status.LastMessage)
                                                        End Function)
    End Function

    Private Function WithRemoteViewSession(sessionId As Guid, action As Func(Of RemoteViewSession, AdminResponseEnvelope)) As AdminResponseEnvelope
        Dim viewSession As RemoteViewSession = Nothing
        Return If(_remoteViewSessions.TryGetValue(sessionId, viewSession), action(viewSession), Fail("NotFound", "The Remote View session was not found."))
    End Function

    Private Shared Function RemoteViewReply(viewSession As RemoteViewSession, success As Boolean, message As String, Optional token As String = "") As AdminResponseEnvelope
        Return Ok(New RemoteViewSessionResponseDto With {.Success = success, .Message = message, .SessionToken = token, .Status = viewSession.Status})
    End Function

    ''' <summary>
    ''' The device's view endpoint: TLS on 127.0.0.1 with a certificate of its own. A viewer that
    ''' presents the session id and token gets the handshake reply and then blank full frames at
    ''' the session's rate; what the viewer sends (control and input) is read and dropped.
    ''' </summary>
    Private NotInheritable Class RemoteViewEndpoint

        Private Const FrameWidth As Integer = 320
        Private Const FrameHeight As Integer = 200

        Private ReadOnly _session As RemoteViewSession
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly _certificate As X509Certificate2 = CreateCertificate()
        Private ReadOnly _stopping As CancellationTokenSource

        Public Sub New(session As RemoteViewSession, serverStopping As CancellationToken)
            _session = session
            _stopping = CancellationTokenSource.CreateLinkedTokenSource(serverStopping)
            _listener.Start()
            _stopping.Token.Register(Sub() _listener.Stop())
            Task.Run(Function() AcceptLoopAsync())
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(_listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public ReadOnly Property CertificateFingerprint As String
            Get
                Return Global.Alverix.Common.CertificateFingerprint.FromCertificate(_certificate)
            End Get
        End Property

        Public Sub [Stop]()
            _stopping.Cancel()
        End Sub

        Private Async Function AcceptLoopAsync() As Task
            While Not _stopping.IsCancellationRequested
                Try
                    Dim client = Await _listener.AcceptTcpClientAsync(_stopping.Token).ConfigureAwait(False)
                    Dim unused = ServeViewerAsync(client)
                Catch ex As Exception When _stopping.IsCancellationRequested OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                    Return
                End Try
            End While
        End Function

        Private Async Function ServeViewerAsync(client As TcpClient) As Task
            Dim token = _stopping.Token
            Try
                Using client
                    Using stream As New SslStream(client.GetStream(), False)
                        Using token.Register(Sub() client.Dispose())
                            Await stream.AuthenticateAsServerAsync(New SslServerAuthenticationOptions With {
                                .ServerCertificate = _certificate,
                                .EnabledSslProtocols = SslProtocols.Tls12 Or SslProtocols.Tls13
                            }, token).ConfigureAwait(False)
                            Dim failure = Await ReadHandshakeAsync(stream, token).ConfigureAwait(False)
                            Await WriteHandshakeReplyAsync(stream, failure, token).ConfigureAwait(False)
                            If failure IsNot Nothing Then Return
                            Dim unused = DrainInputAsync(stream, token)
                            Dim frame = CreateBlankFrame()
                            Dim frameNumber = 0L
                            While Not token.IsCancellationRequested
                                frameNumber += 1
                                Await WriteFrameAsync(stream, frameNumber, frame, token).ConfigureAwait(False)
                                Await Task.Delay(1000 \ _session.Fps, token).ConfigureAwait(False)
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' The viewer left or the session stopped.
            End Try
        End Function

        ''' <summary>
        ''' Reads "RVHS", version 1, the session id and the token; returns why it is refused, or
        ''' Nothing.
        ''' </summary>
        Private Async Function ReadHandshakeAsync(stream As Stream, token As CancellationToken) As Task(Of String)
            Dim header(27) As Byte
            Await stream.ReadExactlyAsync(header, token).ConfigureAwait(False)
            If Not header.AsSpan(0, 4).SequenceEqual(RemoteViewMediaProtocol.HandshakeMagic) Then Return "Invalid handshake."
            If BinaryPrimitives.ReadInt32LittleEndian(header.AsSpan(4)) <> 1 Then Return "Unsupported protocol version."
            Dim tokenLength = BinaryPrimitives.ReadInt32LittleEndian(header.AsSpan(24))
            If tokenLength < 1 OrElse tokenLength > 4096 Then Return "Invalid viewer token."
            Dim tokenBytes(tokenLength - 1) As Byte
            Await stream.ReadExactlyAsync(tokenBytes, token).ConfigureAwait(False)
            If New Guid(header.AsSpan(8, 16)) <> _session.Status.SessionId OrElse
               Not CryptographicOperations.FixedTimeEquals(tokenBytes, Text.Encoding.UTF8.GetBytes(_session.Token)) Then
                Return "The viewer token does not match the Remote View session."
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' "RVHA", version, accepted, width, height, then the message.
        ''' </summary>
        Private Shared Async Function WriteHandshakeReplyAsync(stream As Stream, failure As String, token As CancellationToken) As Task
            Dim message = Text.Encoding.UTF8.GetBytes(If(failure, $"Remote View handshake accepted. {FrameWidth}x{FrameHeight}."))
            Dim reply(24 + message.Length - 1) As Byte
            RemoteViewMediaProtocol.HandshakeResponseMagic.CopyTo(reply, 0)
            BinaryPrimitives.WriteInt32LittleEndian(reply.AsSpan(4), 1)
            BinaryPrimitives.WriteInt32LittleEndian(reply.AsSpan(8), If(failure Is Nothing, 1, 0))
            BinaryPrimitives.WriteInt32LittleEndian(reply.AsSpan(12), FrameWidth)
            BinaryPrimitives.WriteInt32LittleEndian(reply.AsSpan(16), FrameHeight)
            BinaryPrimitives.WriteInt32LittleEndian(reply.AsSpan(20), message.Length)
            message.CopyTo(reply, 24)
            Await stream.WriteAsync(reply, token).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' A full frame: "RVFR", version, frame number, UTC ticks, width, height, payload length,
        ''' then the image.
        ''' </summary>
        Private Shared Async Function WriteFrameAsync(stream As Stream, frameNumber As Long, image As Byte(), token As CancellationToken) As Task
            Dim header(35) As Byte
            RemoteViewMediaProtocol.FrameMagic.CopyTo(header, 0)
            BinaryPrimitives.WriteInt32LittleEndian(header.AsSpan(4), 1)
            BinaryPrimitives.WriteInt64LittleEndian(header.AsSpan(8), frameNumber)
            BinaryPrimitives.WriteInt64LittleEndian(header.AsSpan(16), DateTimeOffset.UtcNow.UtcTicks)
            BinaryPrimitives.WriteInt32LittleEndian(header.AsSpan(24), FrameWidth)
            BinaryPrimitives.WriteInt32LittleEndian(header.AsSpan(28), FrameHeight)
            BinaryPrimitives.WriteInt32LittleEndian(header.AsSpan(32), image.Length)
            Await stream.WriteAsync(header, token).ConfigureAwait(False)
            Await stream.WriteAsync(image, token).ConfigureAwait(False)
        End Function

        Private Shared Async Function DrainInputAsync(stream As Stream, token As CancellationToken) As Task
            Dim buffer(4095) As Byte
            Try
                While Await stream.ReadAsync(buffer, token).ConfigureAwait(False) > 0
                End While
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' An uncompressed 24-bit BMP of one dark grey, which the viewer decodes like any frame.
        ''' </summary>
        Private Shared Function CreateBlankFrame() As Byte()
            Dim pixelBytes = FrameWidth * 3 * FrameHeight
            Dim image(54 + pixelBytes - 1) As Byte
            image(0) = AscW("B"c)
            image(1) = AscW("M"c)
            BinaryPrimitives.WriteInt32LittleEndian(image.AsSpan(2), image.Length)
            BinaryPrimitives.WriteInt32LittleEndian(image.AsSpan(10), 54)
            BinaryPrimitives.WriteInt32LittleEndian(image.AsSpan(14), 40)
            BinaryPrimitives.WriteInt32LittleEndian(image.AsSpan(18), FrameWidth)
            BinaryPrimitives.WriteInt32LittleEndian(image.AsSpan(22), FrameHeight)
            BinaryPrimitives.WriteInt16LittleEndian(image.AsSpan(26), 1)
            BinaryPrimitives.WriteInt16LittleEndian(image.AsSpan(28), 24)
            BinaryPrimitives.WriteInt32LittleEndian(image.AsSpan(34), pixelBytes)
            image.AsSpan(54).Fill(&H20)
            Return image
        End Function

    End Class

End Class
