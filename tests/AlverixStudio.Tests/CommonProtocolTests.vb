Imports System.IO
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Transport

''' <summary>
''' The shared library's wire pieces: the JSON serializer both ends use, and the length-prefixed
''' framing of the admin stream.
''' </summary>
Public Class CommonProtocolTests

    <Fact>
    Public Sub SerializerRoundTripsAnEnvelopeAndMatchesNamesIgnoringCase()
        Dim request As New AdminRequestEnvelope With {.RequestId = Guid.NewGuid(), .Kind = "Device.List", .PayloadJson = "{""groupId"":null}"}

        Dim copy = JsonProtocolSerializer.DeserializeObject(Of AdminRequestEnvelope)(JsonProtocolSerializer.SerializeObject(request))
        Dim lowerCase = JsonProtocolSerializer.DeserializeObject(Of AdminResponseEnvelope)($"{{""requestid"":""{request.RequestId}"",""SUCCESS"":true,""errorcode"":""AccessDenied""}}")

        Assert.Equal(request.RequestId, copy.RequestId)
        Assert.Equal(request.Kind, copy.Kind)
        Assert.Equal(request.PayloadJson, copy.PayloadJson)
        Assert.Equal(request.RequestId, lowerCase.RequestId)
        Assert.True(lowerCase.Success)
        Assert.Equal("AccessDenied", lowerCase.ErrorCode)
        Assert.Null(JsonProtocolSerializer.DeserializeObject(Of AdminEventEnvelope)(" "))
    End Sub

    <Fact>
    Public Async Function TransportFramesMessagesInOrderAndEndsCleanly() As Task
        Dim transport As New JsonMessageTransport()
        Using stream As New MemoryStream()
            Await transport.SendJsonAsync(stream, "{""kind"":""Server.Status.Get""}", CancellationToken.None)
            Await transport.SendJsonAsync(stream, "{""name"":""Zoë ✓""}", CancellationToken.None)
            Assert.Equal({0, 0, 0, 28}, stream.ToArray().Take(4).Select(Function(b) CInt(b)))
            stream.Position = 0

            Assert.Equal("{""kind"":""Server.Status.Get""}", Await transport.ReadJsonAsync(stream, CancellationToken.None))
            Assert.Equal("{""name"":""Zoë ✓""}", Await transport.ReadJsonAsync(stream, CancellationToken.None))
            Assert.Null(Await transport.ReadJsonAsync(stream, CancellationToken.None))
        End Using
    End Function

    <Theory>
    <InlineData("00000A", GetType(EndOfStreamException))>
    <InlineData("0000000A7B7D", GetType(EndOfStreamException))>
    <InlineData("FFFFFFFF", GetType(InvalidDataException))>
    Public Async Function TransportRejectsCutOrImpossibleFrames(frameHex As String, expected As Type) As Task
        Using stream As New MemoryStream(Convert.FromHexString(frameHex))
            Await Assert.ThrowsAsync(expected, Function() New JsonMessageTransport().ReadJsonAsync(stream, CancellationToken.None))
        End Using
    End Function

End Class
