' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Chunked uploads with reuse of content already held, the file cache built from them,
' and sending an uploaded file to a device.
Imports System.Security.Cryptography
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Sub RegisterUploadKinds()
        ' Uploads feed package imports, file sends and the file cache, so each of their rights
        ' may upload.
        Dim uploaders = {"packages.author", "packages.publish", "server.manage_file_cache"}
        Register(Of UploadBeginRequestDto)("Upload.Begin", AddressOf BeginUpload, uploaders)
        Register(Of UploadChunkRequestDto)("Upload.Chunk", AddressOf ReceiveUploadChunk, uploaders)
        Register(Of UploadCompleteRequestDto)("Upload.Complete", AddressOf CompleteUpload, uploaders)
        Register(Of UploadCancelRequestDto)("Upload.Cancel", AddressOf CancelUpload, uploaders)
        Register(Of FileCacheListRequestDto)("FileCache.List", AddressOf ListFileCache, "server.manage_file_cache")
        Register(Of FileCacheDeleteRequestDto)("FileCache.Delete", AddressOf DeleteFromFileCache, "server.manage_file_cache")
        Register(Of FileSendFromPayloadRequestDto)("FileTransfer.SendFromPayload", AddressOf SendFileFromPayload, "packages.publish")
    End Sub

    ''' <summary>
    ''' Content already held under the same SHA-256 and size is a cache hit: no upload is opened.
    ''' </summary>
    Private Function BeginUpload(session As AdminSession, request As UploadBeginRequestDto) As AdminResponseEnvelope
        Dim sha256 = If(request?.Sha256, String.Empty).Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(request?.OriginalFileName) OrElse request.SizeBytes < 0 OrElse sha256.Length <> 64 Then
            Return Ok(New UploadBeginResponseDto With {.Status = "Rejected", .StatusMessage = "An upload needs a file name, a size and a SHA-256."})
        End If
        Dim cached = State.Payloads.FirstOrDefault(Function(p) p.Sha256 = sha256 AndAlso p.Bytes.LongLength = request.SizeBytes)
        If cached IsNot Nothing Then
            ServerState.TouchPayload(cached, $"Reused for {request.OriginalFileName}")
            Return Ok(New UploadBeginResponseDto With {
                .Status = "ServerCacheHit",
                .PayloadId = cached.PayloadId,
                .StatusMessage = $"Server upload stage skipped; the Server already holds this content as {cached.OriginalFileName}."
            })
        End If

        Dim upload As New PendingUpload With {
            .UploadId = Guid.NewGuid(),
            .PayloadId = Guid.NewGuid(),
            .OriginalFileName = IO.Path.GetFileName(request.OriginalFileName.Replace("\"c, "/"c)),
            .SizeBytes = request.SizeBytes,
            .Sha256 = sha256,
            .UploadedBy = session.User.Username,
            .CreatedAtUtc = DateTimeOffset.UtcNow
        }
        State.PendingUploads(upload.UploadId) = upload
        Return Ok(New UploadBeginResponseDto With {
            .Status = "Ready",
            .UploadId = upload.UploadId,
            .PayloadId = upload.PayloadId,
            .ChunkSizeBytes = ServerState.UploadChunkSizeBytes
        })
    End Function

    ''' <summary>
    ''' Chunks must arrive in order and stay within the declared size.
    ''' </summary>
    Private Function ReceiveUploadChunk(session As AdminSession, request As UploadChunkRequestDto) As AdminResponseEnvelope
        Dim upload As PendingUpload = Nothing
        If Not State.PendingUploads.TryGetValue(request.UploadId, upload) Then Return UploadNotFound()
        Dim bytes = If(request.Bytes, Array.Empty(Of Byte)())
        If request.Offset <> upload.Received.Length Then
            Return Ok(New UploadChunkResponseDto With {.Status = "Rejected", .StatusMessage = $"Expected the chunk at offset {upload.Received.Length}, got {request.Offset}."})
        End If
        If upload.Received.Length + bytes.Length > upload.SizeBytes Then
            Return Ok(New UploadChunkResponseDto With {.Status = "Rejected", .StatusMessage = "The upload is larger than its declared size."})
        End If
        upload.Received.Write(bytes)
        Return Ok(New UploadChunkResponseDto With {.Status = "Accepted"})
    End Function

    ''' <summary>
    ''' Checks size and SHA-256 before the file joins the cache; a mismatch discards the upload.
    ''' </summary>
    Private Function CompleteUpload(session As AdminSession, request As UploadCompleteRequestDto) As AdminResponseEnvelope
        Dim upload As PendingUpload = Nothing
        If Not State.PendingUploads.Remove(request.UploadId, upload) Then Return UploadNotFound()
        Dim bytes = upload.Received.ToArray()
        Dim hash = Convert.ToHexString(SHA256.HashData(bytes))
        If bytes.LongLength <> upload.SizeBytes OrElse hash <> upload.Sha256 Then
            Return Ok(New UploadCompleteResponseDto With {.Status = "Failed", .StatusMessage = $"The received {bytes.LongLength} bytes don't match the declared size and SHA-256; the upload was discarded."})
        End If
        Dim payload As New PayloadRecord With {
            .PayloadId = upload.PayloadId,
            .OriginalFileName = upload.OriginalFileName,
            .Bytes = bytes,
            .Sha256 = hash,
            .UploadedBy = upload.UploadedBy,
            .CreatedAtUtc = upload.CreatedAtUtc,
            .CompletedAtUtc = DateTimeOffset.UtcNow
        }
        State.Payloads.Add(payload)
        Return Ok(New UploadCompleteResponseDto With {
            .Status = "Completed",
            .PayloadId = payload.PayloadId,
            .OriginalFileName = payload.OriginalFileName,
            .SizeBytes = bytes.LongLength,
            .Sha256 = hash
        })
    End Function

    Private Function CancelUpload(session As AdminSession, request As UploadCancelRequestDto) As AdminResponseEnvelope
        If Not State.PendingUploads.Remove(request.UploadId) Then Return UploadNotFound()
        Return Ok(New UploadChunkResponseDto With {.Status = "Cancelled", .StatusMessage = request.Reason})
    End Function

    Private Function ListFileCache(session As AdminSession, request As FileCacheListRequestDto) As AdminResponseEnvelope
        Return Ok(New FileCacheListResponseDto With {
            .Items = State.Payloads.OrderByDescending(Function(p) p.CreatedAtUtc).Select(AddressOf ServerState.ToFileCacheItem).ToList()
        })
    End Function

    Private Function DeleteFromFileCache(session As AdminSession, request As FileCacheDeleteRequestDto) As AdminResponseEnvelope
        Dim ids = If(request?.PayloadIds, New List(Of Guid)())
        Dim deleted = State.Payloads.RemoveAll(Function(p) ids.Contains(p.PayloadId))
        Return Ok(New FileCacheDeleteResponseDto With {.DeletedCount = deleted, .StatusMessage = $"Deleted {deleted} of {ids.Count} cached file(s)."})
    End Function

    Private Function SendFileFromPayload(session As AdminSession, request As FileSendFromPayloadRequestDto) As AdminResponseEnvelope
        Return Ok(SendCachedFile(request))
    End Function

    ''' <summary>
    ''' Sends a cached file to one approved device, named by id or machine name, as a "Send File"
    ''' task; the Server console's file.send /cache comes this way as well. Destinations that are
    ''' never valid are refused here too; whether full paths are allowed is the Studio's check,
    ''' made from the server settings before it uploads.
    ''' </summary>
    Private Function SendCachedFile(request As FileSendFromPayloadRequestDto) As FileSendFromPayloadResponseDto
        Dim payload = State.FindPayload(If(request?.PayloadId, Guid.Empty))
        If payload Is Nothing Then Return New FileSendFromPayloadResponseDto With {.Message = "The uploaded file was not found on the Server. Upload it again."}
        Dim targetId As Guid
        Dim isId = Guid.TryParse(request.Target, targetId)
        Dim device = State.ApprovedDevices().FirstOrDefault(Function(d) If(isId, d.DeviceId = targetId, ServerState.SameText(d.MachineName, request.Target)))
        If device Is Nothing Then Return New FileSendFromPayloadResponseDto With {.Message = $"No approved device is named {request.Target}."}
        Dim destinationError As String = Nothing
        If Not FileTransferDestinationValidator.ValidateDestination(request.DestinationPath, destinationError, allowFullPath:=True) Then
            Return New FileSendFromPayloadResponseDto With {.Message = destinationError}
        End If

        Dim size = payload.Bytes.LongLength
        Dim sendBytes = If(request.StopAfterBytes.HasValue, Math.Min(request.StopAfterBytes.Value, size), size)
        Dim task = State.RecordDeviceTask("Send File", device, payload.OriginalFileName,
                                          Function(d) If(d.IsOnline, Nothing, $"{d.MachineName} is offline."), "FileTransfer")
        task.BytesTotal = size
        task.BytesDone = If(task.IsFailed, 0, sendBytes)
        ServerState.TouchPayload(payload, $"Sent to {device.MachineName}")
        Return New FileSendFromPayloadResponseDto With {
            .Success = Not task.IsFailed,
            .Message = $"Transfer {task.TaskId} of {payload.OriginalFileName} to {device.MachineName}: {task.ResultSummary}",
            .PayloadId = payload.PayloadId,
            .TransferGuid = Guid.Parse(task.TaskId),
            .Target = device.MachineName,
            .SourceFileName = payload.OriginalFileName,
            .DestinationPath = If(request.DestinationPath, String.Empty),
            .Overwrite = request.Overwrite
        }
    End Function

    Private Shared Function UploadNotFound() As AdminResponseEnvelope
        Return Fail("UploadNotFound", "No open upload has that id; it was completed, cancelled or never begun.")
    End Function

End Class
