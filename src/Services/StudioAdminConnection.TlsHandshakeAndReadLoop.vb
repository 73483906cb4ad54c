' Opens a TLS client stream over a TCP connection, sends single requests directly on it, and runs
' a loop that reads incoming admin messages. AuthenticateAsync produces the SslStream that the
' other two methods read and write. ReadLoopAsync reads until cancelled or until the stream and
' generation pair stops being current. On failure it closes the connection only if that generation
' is still the current one.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports NLog

Namespace Services

Partial Public Class StudioAdminConnection
    Implements IDisposable

    ''' <summary>
    ''' Treats the next JSON message on the stream as the reply, and nothing here matches the reply
    ''' to the request's RequestId.
    ''' </summary>
    Private Async Function SendRequestDirectAsync(Of T)(stream As SslStream, kind As String, payload As T, cancellationToken As CancellationToken) As Task(Of AdminResponseEnvelope)
        ' The payload is serialized on its own into PayloadJson, so its JSON ends up as a string
        ' inside the serialized envelope.
        Dim requestEnvelope As New AdminRequestEnvelope With {
            .RequestId = Guid.NewGuid(),
            .Kind = kind,
            .PayloadJson = JsonProtocolSerializer.SerializeObject(payload)
        }
        Await _transport.SendJsonAsync(stream, JsonProtocolSerializer.SerializeObject(requestEnvelope), cancellationToken)
        Dim responseJson As String = Await _transport.ReadJsonAsync(stream, cancellationToken)
        Return JsonProtocolSerializer.DeserializeObject(Of AdminResponseEnvelope)(responseJson)
    End Function

    Private Async Function ReadLoopAsync(stream As SslStream, generation As Long, attemptId As Long, cancellationToken As CancellationToken) As Task
        Try
            ' Both conditions are checked before each read, so a replaced connection's loop ends
            ' quietly without raising an error.
            While Not cancellationToken.IsCancellationRequested AndAlso IsCurrentConnection(stream, generation)
                Dim message = Await _transport.ReadJsonAsync(stream, cancellationToken)
                DispatchIncomingAdminMessage(message)
            End While
        Catch ex As OperationCanceledException
            Logger.Debug("Studio admin reader loop cancelled. Attempt={0}; ConnectionInstance={1}; Generation={2}", attemptId, InstanceId, generation)
        Catch ex As Exception
            ' A failure in a stale loop is only logged, so it cannot close a newer connection that
            ' has replaced it.
            If IsCurrentConnection(stream, generation) Then
                Logger.Error(ex, "Studio admin reader loop failed; closing current connection. Attempt={0}; ConnectionInstance={1}; Generation={2}", attemptId, InstanceId, generation)
                Close($"reader loop failure for attempt {attemptId}")
            Else
                Logger.Debug(ex, "Stale Studio admin reader loop failed after a newer connection was active. Attempt={0}; ConnectionInstance={1}; Generation={2}; CurrentGeneration={3}", attemptId, InstanceId, generation, Volatile.Read(_connectionGeneration))
            End If
        Finally
            ' Logs on every exit path, whether normal, cancelled or failed.
            Logger.Debug("Studio admin reader loop stopped. Attempt={0}; ConnectionInstance={1}; Generation={2}; CurrentGeneration={3}", attemptId, InstanceId, generation, Volatile.Read(_connectionGeneration))
        End Try
    End Function

    Private Shared Async Function AuthenticateAsync(client As TcpClient, serverHost As String, serverPort As Integer, cancellationToken As CancellationToken) As Task(Of SslStream)
        Dim validator As New StudioServerCertificateValidator(serverHost, serverPort, New StudioServerTrustStore(""))
        ' Passing False as leaveInnerStreamOpen means disposing tlsStream also disposes the
        ' client's network stream.
        Dim tlsStream As New SslStream(client.GetStream(), False, AddressOf validator.ValidateServerCertificate)

        Try
            Dim authenticationOptions As New SslClientAuthenticationOptions With {
                .TargetHost = serverHost,
                .EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12 Or Security.Authentication.SslProtocols.Tls13,
                .CertificateRevocationCheckMode = CertificateRevocationPolicy.HandshakeRevocationMode
            }
            Await tlsStream.AuthenticateAsClientAsync(authenticationOptions, cancellationToken)
            Return tlsStream
        Catch ex As Exception
            ' The caller never receives the stream on failure, so it is disposed here.
            tlsStream.Dispose()
            ' Prefers the validator's message when one was recorded; otherwise the bare Throw
            ' rethrows the original exception with its stack intact.
            If Not String.IsNullOrWhiteSpace(validator.LastValidationFailureMessage) Then
                Throw New InvalidOperationException(validator.LastValidationFailureMessage, ex)
            End If
            Throw
        End Try
    End Function

End Class
End Namespace
