' Uploads a local file to the server through the admin connection in stages: validate the path,
' hash the file, ask the server to begin, then either reuse a cached payload or stream the file in
' chunks and ask the server to complete and verify. UploadLocalFileAsync drives the sequence, with
' SendChunksAsync doing the chunk loop and CalculateSha256Async the hash. If chunking or
' completion fails, TryCancelUploadAsync tells the server to drop the partial upload. The shared
' counter of uploads in progress and the UploadActivityChanged event let listeners track activity
' across concurrent calls.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports Alverix.Protocol.Admin
Imports NLog

Namespace Services
    Public NotInheritable Class StudioUploadService
        ''' <summary>
        ''' Used only when the begin response gives no positive chunk size; 256 * 1024 = 262144
        ''' bytes.
        ''' </summary>
        Private Const DefaultChunkSizeBytes As Integer = 256 * 1024
        ''' <summary>
        ''' Every fourth chunk awaits a 1 ms delay instead of a plain yield.
        ''' </summary>
        Private Const CooperativeYieldChunkInterval As Integer = 4
        ''' <summary>
        ''' Limits how often the chunk loop raises activity events and reports progress.
        ''' </summary>
        Private Shared ReadOnly UploadActivityNotificationInterval As TimeSpan = TimeSpan.FromMilliseconds(500)
        Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

        Private ReadOnly _connection As StudioAdminConnection
        ''' <summary>
        ''' Shared by concurrent uploads, so it is changed only through Interlocked and read through
        ''' Volatile.
        ''' </summary>
        Private _activeUploadCount As Integer

        Public Sub New(connection As StudioAdminConnection)
            _connection = connection
        End Sub

        ''' <summary>
        ''' Raised at each stage change and when an upload ends; handlers can read ActiveUploadCount
        ''' for the current total.
        ''' </summary>
        Public Event UploadActivityChanged As EventHandler

        Public ReadOnly Property ActiveUploadCount As Integer
            Get
                Return Volatile.Read(_activeUploadCount)
            End Get
        End Property

        Private Sub RaiseUploadActivityChanged()
            RaiseEvent UploadActivityChanged(Me, EventArgs.Empty)
        End Sub

        Private Shared Function Failure(message As String) As StudioUploadResult
            Return New StudioUploadResult() With {
                .Success = False,
                .Message = message
            }
        End Function

        ''' <summary>
        ''' Ordinary failures come back as a result with Success False. Cancellation during chunking
        ''' or completion is rethrown as OperationCanceledException. Exceptions from hashing or the
        ''' begin call escape unchanged, with only the outer Finally running.
        ''' </summary>
        Public Async Function UploadLocalFileAsync(localPath As String, cancellationToken As CancellationToken, Optional progress As IProgress(Of StudioUploadProgress) = Nothing) As Task(Of StudioUploadResult)
            If String.IsNullOrWhiteSpace(localPath) Then
                Return Failure("Local file path is required.")
            End If

            Dim fullPath As String
            Try
                ' GetFullPath throws on malformed paths; that is turned into a failure result
                ' instead.
                fullPath = IO.Path.GetFullPath(localPath)
            Catch ex As Exception
                Return Failure($"Invalid local file path: {localPath}")
            End Try

            If Not File.Exists(fullPath) Then
                Return Failure($"Local file not found: {fullPath}")
            End If

            ' Incremented only after validation passes, so the early returns above leave the count
            ' alone; the Finally below pairs it with exactly one decrement.
            Interlocked.Increment(_activeUploadCount)
            Try
                Dim localFile As New FileInfo(fullPath)
                progress?.Report(New StudioUploadProgress("Preparing upload", 0, localFile.Length))
                ' The hash goes in the begin request so the server can match it against a payload
                ' it already holds.
                Dim sha256 As String = Await CalculateSha256Async(fullPath, cancellationToken).ConfigureAwait(False)
                Dim beginResponse As UploadBeginResponseDto = Await _connection.BeginUploadAsync(New UploadBeginRequestDto() With {
                    .OriginalFileName = localFile.Name,
                    .OriginalStudioPath = fullPath,
                    .SizeBytes = localFile.Length,
                    .Sha256 = sha256
                }, cancellationToken).ConfigureAwait(False)

                ' On a cache hit, no chunks are sent and no UploadId is needed, but a PayloadId
                ' must be present for the result to be usable.
                If String.Equals(beginResponse.Status, "ServerCacheHit", StringComparison.OrdinalIgnoreCase) Then
                    If beginResponse.PayloadId = Guid.Empty Then
                        Return Failure(If(String.IsNullOrWhiteSpace(beginResponse.StatusMessage), "Server reported an upload cache hit without a PayloadId.", beginResponse.StatusMessage))
                    End If
                    RaiseUploadActivityChanged()
                    progress?.Report(New StudioUploadProgress("Upload reused from Server cache", localFile.Length, localFile.Length))
                    Return New StudioUploadResult() With {
                        .Success = True,
                        .Message = If(String.IsNullOrWhiteSpace(beginResponse.StatusMessage), "Server upload stage skipped; existing cached payload reused.", beginResponse.StatusMessage),
                        .PayloadId = beginResponse.PayloadId,
                        .OriginalFileName = localFile.Name,
                        .SizeBytes = localFile.Length,
                        .Sha256 = sha256,
                        .ServerUploadCacheReused = True
                    }
                End If

                ' Outside a cache hit, an empty UploadId means the server refused the upload, and
                ' its message is passed through when it has one.
                If beginResponse.UploadId = Guid.Empty Then
                    Return Failure(If(String.IsNullOrWhiteSpace(beginResponse.StatusMessage), "Upload could not be started.", beginResponse.StatusMessage))
                End If

                Dim uploadId As Guid = beginResponse.UploadId
                ' For example, a response with ChunkSizeBytes 0 gives 262144, while 65536 is used
                ' as given.
                Dim chunkSize As Integer = If(beginResponse.ChunkSizeBytes > 0, beginResponse.ChunkSizeBytes, DefaultChunkSizeBytes)
                RaiseUploadActivityChanged()
                progress?.Report(New StudioUploadProgress("Uploading package zip", 0, localFile.Length))

                ' VB does not allow Await inside a Catch block, so the outcome is recorded here
                ' and the server-side cancel is awaited after the Try.
                Dim completionFailure As String = String.Empty
                Dim completionFailed As Boolean = False
                Try
                    Await SendChunksAsync(fullPath, uploadId, chunkSize, localFile.Length, progress, cancellationToken).ConfigureAwait(False)
                    Dim completeResponse As UploadCompleteResponseDto = Await _connection.CompleteUploadAsync(New UploadCompleteRequestDto() With {
                        .UploadId = uploadId
                    }, cancellationToken).ConfigureAwait(False)
                    RaiseUploadActivityChanged()
                    progress?.Report(New StudioUploadProgress("Verifying upload", localFile.Length, localFile.Length))
                    If Not String.Equals(completeResponse.Status, "Completed", StringComparison.OrdinalIgnoreCase) Then
                        Return Failure(If(String.IsNullOrWhiteSpace(completeResponse.StatusMessage), "Upload verification failed.", completeResponse.StatusMessage))
                    End If

                    Return New StudioUploadResult() With {
                        .Success = True,
                        .Message = "Upload completed and verified.",
                        .PayloadId = completeResponse.PayloadId,
                        .OriginalFileName = completeResponse.OriginalFileName,
                        .SizeBytes = completeResponse.SizeBytes,
                        .Sha256 = completeResponse.Sha256
                    }
                Catch ex As OperationCanceledException
                    completionFailure = "Upload cancelled."
                    completionFailed = True
                Catch ex As Exception
                    Dim message = If(String.IsNullOrWhiteSpace(ex.Message), "Upload failed.", ex.Message)
                    completionFailure = message
                    completionFailed = True
                End Try

                If completionFailed Then
                    ' Uses CancellationToken.None so the cancel request is still sent when the
                    ' caller's token has already fired; TryCancelUploadAsync never throws.
                    Await TryCancelUploadAsync(uploadId, completionFailure, CancellationToken.None).ConfigureAwait(False)
                    RaiseUploadActivityChanged()
                    ' Matches the exact text set in the cancellation Catch, so only real
                    ' cancellation is rethrown, and it carries the caller's token.
                    If String.Equals(completionFailure, "Upload cancelled.", StringComparison.Ordinal) Then
                        Throw New OperationCanceledException(completionFailure, cancellationToken)
                    End If
                    Return Failure(completionFailure)
                End If

                Return Failure("Upload failed.")
            Finally
                ' Decrement comes before the event, so handlers see the updated count.
                Interlocked.Decrement(_activeUploadCount)
                RaiseUploadActivityChanged()
            End Try
        End Function

        <SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope", Justification:="The stream is disposed when the async upload method exits.")>
        Private Async Function SendChunksAsync(path As String, uploadId As Guid, chunkSize As Integer, totalBytes As Long, progress As IProgress(Of StudioUploadProgress), cancellationToken As CancellationToken) As Task
            ' Math.Max keeps the buffer at least one byte long even if a non-positive size
            ' arrives.
            Dim readBuffer(Math.Max(1, chunkSize) - 1) As Byte
            Dim offset As Long = 0
            Dim chunksSinceYield As Integer = 0
            Dim lastActivityNotificationUtc As DateTimeOffset = DateTimeOffset.MinValue
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, readBuffer.Length, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                Do
                    ' ReadAsync may return fewer bytes than asked, and offset advances by the
                    ' actual count, so each chunk's server offset matches its position in the
                    ' file.
                    Dim bytesRead As Integer = Await stream.ReadAsync(readBuffer.AsMemory(0, readBuffer.Length), cancellationToken).ConfigureAwait(False)
                    If bytesRead = 0 Then
                        Exit Do
                    End If

                    ' The read buffer is reused on the next pass and the last read may be short,
                    ' so each chunk gets its own array of exactly bytesRead bytes.
                    Dim chunk(bytesRead - 1) As Byte
                    Buffer.BlockCopy(readBuffer, 0, chunk, 0, bytesRead)
                    Dim chunkResponse As UploadChunkResponseDto = Await _connection.SendUploadChunkAsync(New UploadChunkRequestDto() With {
                        .UploadId = uploadId,
                        .Offset = offset,
                        .Bytes = chunk
                    }, cancellationToken).ConfigureAwait(False)
                    ' The IOException reaches the caller's general Catch, which cancels the upload
                    ' on the server and returns the status message as the failure.
                    If Not String.Equals(chunkResponse.Status, "Accepted", StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException(If(String.IsNullOrWhiteSpace(chunkResponse.StatusMessage), "Upload chunk was not accepted.", chunkResponse.StatusMessage))
                    End If
                    offset += bytesRead
                    chunksSinceYield += 1
                    Dim utcNow As DateTimeOffset = DateTimeOffset.UtcNow
                    ' The starting value of MinValue makes the first chunk always notify. If
                    ' chunks arrive every 100 ms, about every fifth one raises the event and
                    ' reports progress.
                    If utcNow - lastActivityNotificationUtc >= UploadActivityNotificationInterval Then
                        lastActivityNotificationUtc = utcNow
                        RaiseUploadActivityChanged()
                        progress?.Report(New StudioUploadProgress("Uploading package zip", offset, totalBytes))
                    End If
                    ' Chunks 4, 8, 12 and so on await a 1 ms delay that also honours cancellation;
                    ' the rest only yield.
                    If (chunksSinceYield Mod CooperativeYieldChunkInterval) = 0 Then
                        Await Task.Delay(1, cancellationToken).ConfigureAwait(False)
                    Else
                        Await Task.Yield()
                    End If
                Loop
            End Using
            ' Sends a final full report even when the last chunk fell inside the throttle window.
            progress?.Report(New StudioUploadProgress("Uploading package zip", totalBytes, totalBytes))
        End Function

        Private Async Function TryCancelUploadAsync(uploadId As Guid, reason As String, cancellationToken As CancellationToken) As Task
            ' No server-side upload exists without an id, so there is nothing to cancel.
            If uploadId = Guid.Empty Then Return
            Try
                Await _connection.CancelUploadAsync(New UploadCancelRequestDto() With {
                    .UploadId = uploadId,
                    .Reason = reason
                }, cancellationToken).ConfigureAwait(False)
            Catch ex As Exception
                ' The error is only logged, so the caller still sees the original failure and not
                ' the cancel error.
                Logger.Warn(ex, "Failed to cancel incomplete Studio upload. UploadId={0}; Reason={1}", uploadId, reason)
            End Try
        End Function

        ''' <summary>
        ''' Reads in 1 MiB blocks and returns the hash as hex from Convert.ToHexString. An empty
        ''' file hits a zero-byte read at once and yields the hash of empty input.
        ''' </summary>
        Private Shared Async Function CalculateSha256Async(path As String, cancellationToken As CancellationToken) As Task(Of String)
            Dim readBuffer(1024 * 1024 - 1) As Byte
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, readBuffer.Length, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                Using sha As SHA256 = SHA256.Create()
                    Do
                        Dim bytesRead As Integer = Await stream.ReadAsync(readBuffer.AsMemory(0, readBuffer.Length), cancellationToken).ConfigureAwait(False)
                        If bytesRead > 0 Then
                            sha.TransformBlock(readBuffer, 0, bytesRead, Nothing, 0)
                        End If
                        ' A zero-byte read marks end of file; the final block must be applied
                        ' before sha.Hash is available.
                        If bytesRead = 0 Then
                            sha.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                            Exit Do
                        End If
                    Loop
                    Return Convert.ToHexString(sha.Hash)
                End Using
            End Using
        End Function
    End Class
End Namespace
