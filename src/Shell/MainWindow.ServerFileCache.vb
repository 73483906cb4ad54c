Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports Microsoft.Win32

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Server file cache page"

        ''' <summary>
        ''' Loads the list the first time the section is shown; later visits keep it until Refresh.
        ''' </summary>
        Private Async Sub EnsureServerFileCacheLoadedAsync()
            If _serverFileCacheLoaded OrElse _serverFileCacheLoadInProgress OrElse Not CanManageServerFileCache() Then Return
            Await LoadServerFileCacheAsync(Guid.Empty)
        End Sub

        Private Async Function LoadServerFileCacheAsync(selectPayloadId As Guid) As Task
            If _serverFileCacheLoadInProgress OrElse Not CanManageServerFileCache() Then Return

            _serverFileCacheLoadInProgress = True
            SetServerFileCacheBusy(True, "Loading the Server file cache...")
            Try
                Dim response = Await _adminConnection.GetServerFileCacheAsync(_connectionCancellation.Token)
                _serverFileCacheRows.Clear()
                For Each item In If(response?.Items, New List(Of FileCacheItemDto)())
                    If item IsNot Nothing Then _serverFileCacheRows.Add(New ServerFileCacheRow(item))
                Next
                _serverFileCacheLoaded = True
                SelectServerFileCachePayload(selectPayloadId)
                Dim totalBytes = _serverFileCacheRows.Sum(Function(row) Math.Max(0L, row.SizeBytes))
                SetServerFileCacheBusy(False, $"{_serverFileCacheRows.Count} cached file(s), {FormatByteSize(totalBytes)}.")
            Catch ex As OperationCanceledException
                SetServerFileCacheBusy(False, "Loading the Server file cache was cancelled.")
            Catch ex As Exception
                SetServerFileCacheBusy(False, $"The Server file cache could not be loaded. {ex.Message}")
            Finally
                _serverFileCacheLoadInProgress = False
                UpdateServerFileCacheButtonState()
            End Try
        End Function

        Private Async Sub ServerFileCacheRefreshButton_Click(sender As Object, e As RoutedEventArgs)
            Await LoadServerFileCacheAsync(If(SelectedServerFileCacheRow()?.PayloadId, Guid.Empty))
        End Sub

        ''' <summary>
        ''' Uploads a local file into the cache, so that later sends reuse it. At most
        ''' MaxLocalBackgroundCacheUploads run at once.
        ''' </summary>
        Private Async Sub ServerFileCacheUploadButton_Click(sender As Object, e As RoutedEventArgs)
            If Not CanManageServerFileCache() Then Return
            If _activeCacheUploads.Count >= MaxLocalBackgroundCacheUploads Then
                ServerFileCacheStatusText.Text = $"Too many cache uploads are already running. Limit={MaxLocalBackgroundCacheUploads}."
                Return
            End If

            Dim picker As New OpenFileDialog With {.Title = "Upload to Server File Cache", .CheckFileExists = True}
            If picker.ShowDialog(Me) <> True Then Return

            Dim uploadId = Guid.NewGuid()
            Dim fileName = IO.Path.GetFileName(picker.FileName)
            Dim progress As New Progress(Of StudioUploadProgress)(Sub(value) ServerFileCacheStatusText.Text = $"Uploading {fileName}... {value.Percent}%")
            Dim uploadTask = _uploadService.UploadLocalFileAsync(picker.FileName, _connectionCancellation.Token, progress)
            _activeCacheUploads(uploadId) = uploadTask
            Try
                Dim result = Await uploadTask
                If result.Success Then
                    ServerFileCacheStatusText.Text = If(String.IsNullOrWhiteSpace(result.Message), $"Uploaded {fileName}.", result.Message)
                    _serverFileCacheLoaded = False
                    Await LoadServerFileCacheAsync(result.PayloadId)
                Else
                    ServerFileCacheStatusText.Text = $"Upload failed. {result.Message}"
                End If
            Catch ex As OperationCanceledException
                ServerFileCacheStatusText.Text = "Upload cancelled."
            Catch ex As Exception
                ServerFileCacheStatusText.Text = $"Upload failed. {ex.Message}"
                AlverixDialogService.ShowError(Me, "Upload to Server File Cache", ex.Message)
            Finally
                Dim finished As Task = Nothing
                _activeCacheUploads.TryRemove(uploadId, finished)
            End Try
        End Sub

        Private Async Sub ServerFileCacheDeleteButton_Click(sender As Object, e As RoutedEventArgs)
            Dim rows = SelectedServerFileCacheRows()
            If rows.Count = 0 OrElse Not CanManageServerFileCache() Then Return

            Dim targetText = If(rows.Count = 1, $"'{rows(0).OriginalFileName}'", $"{rows.Count} cached files")
            If Not AlverixDialogService.ConfirmDanger(Me, "Delete Cached Files", $"Delete {targetText} from the Server file cache? Files still used by a transfer cannot be deleted.") Then Return

            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "server.file_cache.delete", "Delete Cached Files", targetText, _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                ServerFileCacheStatusText.Text = "Delete cancelled."
                Return
            End If

            SetServerFileCacheBusy(True, "Deleting cached files...")
            Try
                Dim response = Await _adminConnection.DeleteServerFileCacheItemsAsync(rows.Select(Function(row) row.PayloadId).ToList(), _connectionCancellation.Token, reasonResult.Reason)
                _serverFileCacheLoaded = False
                Await LoadServerFileCacheAsync(Guid.Empty)
                ServerFileCacheStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"Deleted {response?.DeletedCount} cached file(s).", response.StatusMessage)
            Catch ex As OperationCanceledException
                SetServerFileCacheBusy(False, "Delete cancelled.")
            Catch ex As Exception
                SetServerFileCacheBusy(False, $"Delete failed. {ex.Message}")
                AlverixDialogService.ShowError(Me, "Delete Cached Files", ex.Message)
            End Try
        End Sub

#End Region

    End Class

End Namespace
