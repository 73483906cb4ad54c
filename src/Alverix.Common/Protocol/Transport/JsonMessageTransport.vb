Imports System.Buffers.Binary
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace Protocol.Transport

    ''' <summary>
    ''' Frames each JSON message as a 4-byte big-endian length followed by that many bytes of
    ''' UTF-8. Writes on one stream must be serialized by the caller.
    ''' </summary>
    Public Class JsonMessageTransport

        Public Const MaxMessageBytes As Integer = 64 * 1024 * 1024

        Public Async Function SendJsonAsync(stream As Stream, json As String, cancellationToken As CancellationToken) As Task
            Dim body = Encoding.UTF8.GetBytes(If(json, String.Empty))
            If body.Length > MaxMessageBytes Then
                Throw New InvalidDataException($"Message of {body.Length} bytes exceeds the {MaxMessageBytes} byte limit.")
            End If
            Dim frame(3 + body.Length) As Byte
            BinaryPrimitives.WriteInt32BigEndian(frame.AsSpan(0, 4), body.Length)
            Buffer.BlockCopy(body, 0, frame, 4, body.Length)
            Await stream.WriteAsync(frame, 0, frame.Length, cancellationToken).ConfigureAwait(False)
            Await stream.FlushAsync(cancellationToken).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Returns Nothing when the stream ends cleanly before a frame starts; a frame cut short
        ''' or an impossible length is an error.
        ''' </summary>
        Public Async Function ReadJsonAsync(stream As Stream, cancellationToken As CancellationToken) As Task(Of String)
            Dim header(3) As Byte
            If Not Await ReadExactAsync(stream, header, cancellationToken, allowEndOfStream:=True).ConfigureAwait(False) Then
                Return Nothing
            End If
            Dim length = BinaryPrimitives.ReadInt32BigEndian(header)
            If length < 0 OrElse length > MaxMessageBytes Then
                Throw New InvalidDataException($"Invalid message length {length}.")
            End If
            Dim body(length - 1) As Byte
            Await ReadExactAsync(stream, body, cancellationToken, allowEndOfStream:=False).ConfigureAwait(False)
            Return Encoding.UTF8.GetString(body)
        End Function

        Private Shared Async Function ReadExactAsync(stream As Stream, buffer As Byte(), cancellationToken As CancellationToken, allowEndOfStream As Boolean) As Task(Of Boolean)
            Dim offset = 0
            While offset < buffer.Length
                Dim read = Await stream.ReadAsync(buffer, offset, buffer.Length - offset, cancellationToken).ConfigureAwait(False)
                If read = 0 Then
                    If allowEndOfStream AndAlso offset = 0 Then Return False
                    Throw New EndOfStreamException("The connection closed in the middle of a message.")
                End If
                offset += read
            End While
            Return True
        End Function

    End Class

End Namespace
