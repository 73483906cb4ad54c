Namespace Protocol.Admin

    ''' <summary>
    ''' One request on the admin stream. PayloadJson is the request DTO serialized on its own, so
    ''' the receiver can pick the DTO type from Kind before reading it.
    ''' </summary>
    Public Class AdminRequestEnvelope
        Public Property RequestId As Guid
        Public Property Kind As String
        Public Property PayloadJson As String
    End Class

    ''' <summary>
    ''' The answer to the request with the same RequestId. A blank EventName tells it apart from
    ''' an event on the shared stream.
    ''' </summary>
    Public Class AdminResponseEnvelope
        Public Property RequestId As Guid
        Public Property Success As Boolean
        Public Property Message As String
        Public Property ErrorCode As String
        Public Property PayloadJson As String
    End Class

    ''' <summary>
    ''' A message the server pushes without a request; a non-empty EventName marks it.
    ''' </summary>
    Public Class AdminEventEnvelope
        Public Property EventName As String
        Public Property PayloadJson As String
    End Class

End Namespace
