' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Uploaded files: uploads in progress, and the verified payloads of the file cache that
' package imports and file sends refer to by PayloadId.
Imports Alverix.Protocol.Admin

''' <summary>
''' A verified upload, kept in memory and reused for any later upload of the same SHA-256.
''' </summary>
Public Class PayloadRecord
    Public Property PayloadId As Guid
    Public Property OriginalFileName As String = String.Empty
    Public Property Bytes As Byte()
    Public Property Sha256 As String = String.Empty
    Public Property UploadedBy As String = String.Empty
    Public Property CreatedAtUtc As DateTimeOffset
    Public Property CompletedAtUtc As DateTimeOffset?
    Public Property LastUsedAtUtc As DateTimeOffset?
    Public Property LastUse As String = String.Empty
End Class

''' <summary>
''' An open upload: the declared size and hash, and the bytes received so far in order.
''' </summary>
Public Class PendingUpload
    Public Property UploadId As Guid
    Public Property PayloadId As Guid
    Public Property OriginalFileName As String = String.Empty
    Public Property SizeBytes As Long
    Public Property Sha256 As String = String.Empty
    Public Property UploadedBy As String = String.Empty
    Public Property CreatedAtUtc As DateTimeOffset
    Public ReadOnly Property Received As New MemoryStream()
End Class

Partial Public NotInheritable Class ServerState

    Public Const UploadChunkSizeBytes As Integer = 256 * 1024

    Public ReadOnly Property Payloads As New List(Of PayloadRecord)()
    Public ReadOnly Property PendingUploads As New Dictionary(Of Guid, PendingUpload)()

    Public Function FindPayload(payloadId As Guid) As PayloadRecord
        Return Payloads.FirstOrDefault(Function(p) p.PayloadId = payloadId)
    End Function

    ''' <summary>
    ''' Marks a payload as used, for the file cache's "last used" column.
    ''' </summary>
    Public Shared Sub TouchPayload(payload As PayloadRecord, use As String)
        payload.LastUsedAtUtc = DateTimeOffset.UtcNow
        payload.LastUse = use
    End Sub

    Public Shared Function ToFileCacheItem(payload As PayloadRecord) As FileCacheItemDto
        Return New FileCacheItemDto With {
            .PayloadId = payload.PayloadId,
            .OriginalFileName = payload.OriginalFileName,
            .SizeBytes = payload.Bytes.LongLength,
            .Status = "Completed",
            .UploadedBy = payload.UploadedBy,
            .CreatedAtUtc = payload.CreatedAtUtc,
            .CompletedAtUtc = payload.CompletedAtUtc,
            .LastUsedAtUtc = payload.LastUsedAtUtc,
            .Sha256 = payload.Sha256,
            .ReferenceDetail = payload.LastUse
        }
    End Function

End Class
