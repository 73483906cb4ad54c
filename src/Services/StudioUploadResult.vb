Namespace Services

    ''' <summary>
    ''' The outcome of one local file upload; PayloadId names the verified copy on the Server.
    ''' </summary>
    Public Class StudioUploadResult

        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property PayloadId As Guid
        Public Property OriginalFileName As String = String.Empty
        Public Property SizeBytes As Long
        Public Property Sha256 As String = String.Empty

        ''' <summary>
        ''' True when the Server already held the same content and no bytes were sent.
        ''' </summary>
        Public Property ServerUploadCacheReused As Boolean

    End Class

End Namespace
