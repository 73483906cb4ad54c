Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    ''' <summary>
    ''' Uploads, package import and download, file sending, the Server file cache, the script
    ''' repository and remote execute. Every call throws StudioAdminRequestException when the Server
    ''' refuses it, so callers can tell a missing permission from other failures.
    ''' </summary>
    Partial Public Class StudioAdminConnection

        Private Const PackageDownloadChunkBytes As Integer = 512 * 1024

#Region "Uploads"

        ''' <summary>
        ''' Opens an upload, or answers Status "ServerCacheHit" with the PayloadId of content the
        ''' Server already holds under the same SHA-256.
        ''' </summary>
        Public Async Function BeginUploadAsync(request As UploadBeginRequestDto, cancellationToken As CancellationToken) As Task(Of UploadBeginResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of UploadBeginRequestDto, UploadBeginResponseDto)("Upload.Begin", request, cancellationToken, UploadRequestTimeoutSeconds).ConfigureAwait(False)
        End Function

        Public Async Function SendUploadChunkAsync(request As UploadChunkRequestDto, cancellationToken As CancellationToken) As Task(Of UploadChunkResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of UploadChunkRequestDto, UploadChunkResponseDto)("Upload.Chunk", request, cancellationToken, UploadRequestTimeoutSeconds).ConfigureAwait(False)
        End Function

        Public Async Function CompleteUploadAsync(request As UploadCompleteRequestDto, cancellationToken As CancellationToken) As Task(Of UploadCompleteResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of UploadCompleteRequestDto, UploadCompleteResponseDto)("Upload.Complete", request, cancellationToken, UploadRequestTimeoutSeconds).ConfigureAwait(False)
        End Function

        Public Async Function CancelUploadAsync(request As UploadCancelRequestDto, cancellationToken As CancellationToken) As Task
            EnsureAuthenticated()
            Await SendTypedRequestAsync(Of UploadCancelRequestDto, UploadChunkResponseDto)("Upload.Cancel", request, cancellationToken, 5).ConfigureAwait(False)
        End Function

#End Region

#Region "Packages and file sending"

        ''' <summary>
        ''' Imports an uploaded package zip; the Server reads product and version from its
        ''' package.json. A refused import comes back with Success False and a Message.
        ''' </summary>
        Public Async Function AddPackageFromPayloadAsync(request As PackageAddFromPayloadRequestDto, cancellationToken As CancellationToken) As Task(Of PackageAddFromPayloadResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of PackageAddFromPayloadRequestDto, PackageAddFromPayloadResponseDto)("Package.AddFromPayload", request, cancellationToken, UploadRequestTimeoutSeconds).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Saves one package version's zip to destinationPath chunk by chunk, reporting whole
        ''' percents, and checks the SHA-256 the Server reports. A failed download leaves no file.
        ''' </summary>
        Public Async Function DownloadPackageFileAsync(product As String, version As String, destinationPath As String, progress As IProgress(Of Integer), cancellationToken As CancellationToken) As Task
            Dim expectedSha256 = String.Empty
            Dim completed = False
            Try
                Using stream As New FileStream(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None, PackageDownloadChunkBytes, True),
                      hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                    Dim offset As Long = 0
                    Dim lastPercent = -1
                    Do
                        Dim chunk = Await DownloadPackageChunkAsync(New PackageDownloadChunkRequestDto With {
                            .Product = product,
                            .PackageId = product,
                            .Version = version,
                            .Offset = offset,
                            .MaxBytes = PackageDownloadChunkBytes
                        }, cancellationToken).ConfigureAwait(False)
                        If chunk Is Nothing OrElse Not chunk.Success Then
                            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(chunk?.Message), "Package download failed.", chunk.Message))
                        End If
                        If chunk.Offset <> offset Then
                            Throw New IOException("Package download returned an unexpected chunk offset.")
                        End If
                        If String.IsNullOrWhiteSpace(expectedSha256) Then expectedSha256 = If(chunk.Sha256, String.Empty).Trim()

                        Dim bytes = If(chunk.ChunkBytes, Array.Empty(Of Byte)())
                        Await stream.WriteAsync(bytes.AsMemory(), cancellationToken).ConfigureAwait(False)
                        hash.AppendData(bytes)
                        offset += bytes.Length
                        If chunk.SizeBytes > 0 Then
                            Dim percent = CInt(Math.Min(100L, offset * 100L \ chunk.SizeBytes))
                            If percent <> lastPercent Then
                                lastPercent = percent
                                progress?.Report(percent)
                            End If
                        End If
                        If chunk.IsLastChunk Then Exit Do
                        If bytes.Length = 0 Then
                            Throw New IOException("Package download stopped before the final chunk.")
                        End If
                    Loop

                    If expectedSha256.Length > 0 AndAlso
                       Not String.Equals(Convert.ToHexString(hash.GetHashAndReset()), expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException($"Package download of {product} {version} failed its SHA-256 check.")
                    End If
                End Using
                completed = True
            Finally
                If Not completed Then
                    Try
                        File.Delete(destinationPath)
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sends an uploaded file to one device, named by id or machine name. The Server records
        ''' the transfer as an active task; a refused send comes back with Success False.
        ''' </summary>
        Public Async Function StartFileSendFromPayloadAsync(request As FileSendFromPayloadRequestDto, cancellationToken As CancellationToken) As Task(Of FileSendFromPayloadResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of FileSendFromPayloadRequestDto, FileSendFromPayloadResponseDto)("FileTransfer.SendFromPayload", request, cancellationToken, UploadRequestTimeoutSeconds).ConfigureAwait(False)
        End Function

#End Region

#Region "Server file cache"

        ''' <summary>
        ''' The uploaded payloads the Server keeps, for the Settings page's file cache section.
        ''' </summary>
        Public Async Function GetServerFileCacheAsync(cancellationToken As CancellationToken) As Task(Of FileCacheListResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of FileCacheListRequestDto, FileCacheListResponseDto)("FileCache.List", New FileCacheListRequestDto(), cancellationToken, 5).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Deletes cached payloads; a later upload of the same content sends it again.
        ''' </summary>
        Public Async Function DeleteServerFileCacheItemsAsync(payloadIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of FileCacheDeleteResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of FileCacheDeleteRequestDto, FileCacheDeleteResponseDto)("FileCache.Delete", New FileCacheDeleteRequestDto With {
                .PayloadIds = If(payloadIds, Enumerable.Empty(Of Guid)()).ToList(),
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 5).ConfigureAwait(False)
        End Function

#End Region

#Region "Script repository: scripts"

        ''' <summary>
        ''' The scripts directly in one folder; Nothing is the repository root.
        ''' </summary>
        Public Function GetScriptsAsync(folderId As Guid?, cancellationToken As CancellationToken) As Task(Of ScriptListResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of ScriptListRequestDto, ScriptListResponseDto)("ScriptRepository.Script.List", New ScriptListRequestDto With {.FolderId = folderId}, cancellationToken, 5)
        End Function

        Public Function GetScriptAsync(scriptId As Guid, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            Return SendScriptRequestAsync("ScriptRepository.Script.Get", New ScriptMutationRequestDto With {.ScriptId = scriptId}, cancellationToken)
        End Function

        ''' <summary>
        ''' Saves name, description, type, run context and content; the Server keeps the folder,
        ''' the author and the dates.
        ''' </summary>
        Public Function SaveScriptAsync(script As ScriptDto, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            Return SendScriptRequestAsync("ScriptRepository.Script.Save", New ScriptMutationRequestDto With {.ScriptId = If(script?.ScriptId, Guid.Empty), .Script = script}, cancellationToken)
        End Function

        Public Function CreateScriptAsync(folderId As Guid?, name As String, scriptType As String, runContext As String, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            Return SendScriptRequestAsync("ScriptRepository.Script.Create", New ScriptMutationRequestDto With {
                .FolderId = folderId,
                .Name = name,
                .ScriptType = scriptType,
                .RunContext = runContext
            }, cancellationToken)
        End Function

        Public Function RenameScriptAsync(scriptId As Guid, name As String, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            Return SendScriptRequestAsync("ScriptRepository.Script.Rename", New ScriptMutationRequestDto With {.ScriptId = scriptId, .Name = name}, cancellationToken)
        End Function

        ''' <summary>
        ''' Copies a script, content included, under a new name in the same folder.
        ''' </summary>
        Public Function DuplicateScriptAsync(scriptId As Guid, name As String, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            Return SendScriptRequestAsync("ScriptRepository.Script.Duplicate", New ScriptMutationRequestDto With {.ScriptId = scriptId, .Name = name}, cancellationToken)
        End Function

        ''' <summary>
        ''' Moves a script to another folder; Nothing is the repository root.
        ''' </summary>
        Public Function MoveScriptAsync(scriptId As Guid, folderId As Guid?, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            Return SendScriptRequestAsync("ScriptRepository.Script.Move", New ScriptMutationRequestDto With {.ScriptId = scriptId, .FolderId = folderId}, cancellationToken)
        End Function

        Public Function DeleteScriptAsync(scriptId As Guid, cancellationToken As CancellationToken) As Task(Of ScriptRepositoryMutationResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of ScriptMutationRequestDto, ScriptRepositoryMutationResponseDto)("ScriptRepository.Script.Delete", New ScriptMutationRequestDto With {.ScriptId = scriptId}, cancellationToken, 5)
        End Function

        Private Function SendScriptRequestAsync(kind As String, request As ScriptMutationRequestDto, cancellationToken As CancellationToken) As Task(Of ScriptResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of ScriptMutationRequestDto, ScriptResponseDto)(kind, request, cancellationToken, 5)
        End Function

#End Region

#Region "Remote execute"

        ''' <summary>
        ''' The saved command lines that RemoteExecuteDialog offers.
        ''' </summary>
        Public Function GetRemoteExecuteTemplatesAsync(cancellationToken As CancellationToken) As Task(Of RemoteExecuteTemplateListResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of RemoteExecuteTemplateListRequestDto, RemoteExecuteTemplateListResponseDto)("RemoteExecute.Template.List", New RemoteExecuteTemplateListRequestDto(), cancellationToken, 5)
        End Function

        Public Function CreateRemoteExecuteTemplateAsync(template As RemoteExecuteTemplateDto, cancellationToken As CancellationToken) As Task(Of RemoteExecuteTemplateMutationResponseDto)
            Return SendTemplateRequestAsync("RemoteExecute.Template.Create", New RemoteExecuteTemplateMutationRequestDto With {.Template = template}, cancellationToken)
        End Function

        Public Function UpdateRemoteExecuteTemplateAsync(template As RemoteExecuteTemplateDto, cancellationToken As CancellationToken) As Task(Of RemoteExecuteTemplateMutationResponseDto)
            Return SendTemplateRequestAsync("RemoteExecute.Template.Update", New RemoteExecuteTemplateMutationRequestDto With {.TemplateId = If(template?.TemplateId, Guid.Empty), .Template = template}, cancellationToken)
        End Function

        Public Function DeleteRemoteExecuteTemplateAsync(templateId As Guid, cancellationToken As CancellationToken) As Task(Of RemoteExecuteTemplateMutationResponseDto)
            Return SendTemplateRequestAsync("RemoteExecute.Template.Delete", New RemoteExecuteTemplateMutationRequestDto With {.TemplateId = templateId}, cancellationToken)
        End Function

        ''' <summary>
        ''' Starts the command or script that RemoteExecuteDialog built (its Request) on devices;
        ''' the Server records one active task per device.
        ''' </summary>
        Public Function StartRemoteExecuteAsync(deviceIds As IEnumerable(Of Guid), request As RemoteExecuteStartRequestDto, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceActionResponseDto)
            request.DeviceIds = If(deviceIds, Enumerable.Empty(Of Guid)()).ToList()
            request.GroupId = Nothing
            request.Reason = If(reason, String.Empty)
            Return SendRemoteExecuteStartAsync(request, cancellationToken)
        End Function

        ''' <summary>
        ''' The same on every member device of a group.
        ''' </summary>
        Public Function StartGroupRemoteExecuteAsync(groupId As Guid, request As RemoteExecuteStartRequestDto, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceActionResponseDto)
            request.DeviceIds = New List(Of Guid)()
            request.GroupId = groupId
            request.Reason = If(reason, String.Empty)
            Return SendRemoteExecuteStartAsync(request, cancellationToken)
        End Function

        Private Function SendRemoteExecuteStartAsync(request As RemoteExecuteStartRequestDto, cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of RemoteExecuteStartRequestDto, DeviceActionResponseDto)("RemoteExecute.Start", request, cancellationToken, 5)
        End Function

        Private Function SendTemplateRequestAsync(kind As String, request As RemoteExecuteTemplateMutationRequestDto, cancellationToken As CancellationToken) As Task(Of RemoteExecuteTemplateMutationResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of RemoteExecuteTemplateMutationRequestDto, RemoteExecuteTemplateMutationResponseDto)(kind, request, cancellationToken, 5)
        End Function

#End Region

    End Class

End Namespace
