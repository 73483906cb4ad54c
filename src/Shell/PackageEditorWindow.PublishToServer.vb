' Adds content files to a package draft and publishes the draft to Alverix Server. Adding files
' copies the chosen files into the selected content folder on a background thread, then refreshes
' the rows and marks the draft dirty. Publishing needs an authenticated admin connection and an
' upload service, and saves the draft first. It then checks whether the version already exists so
' an overwrite can be confirmed, builds a temporary zip, uploads it with progress and asks the
' server to register the uploaded payload. On success it clears the dirty flag, deletes the draft
' workspace, raises PackagePublished and closes the window, and it tries to delete the temporary
' zip whatever the outcome.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Threading
Imports Alverix.Studio.Shell
Imports Alverix.Studio.Admin
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin
Imports Microsoft.Win32

Namespace Shell
Partial Public Class PackageEditorWindow
    Inherits Window

    Private Async Sub AddFilesButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Multiselect = True,
            .Title = "Add package content files"
        }
        If dialog.ShowDialog(Me) <> True Then
            Return
        End If

        ' The destination is read here, on the UI thread, so the background copy receives only a
        ' plain path value.
        Dim destinationFolder = GetSelectedContentFolderPath()
        ShowBusy("Adding Files", $"Copying {dialog.FileNames.Length} file(s)...")
        Try
            ' Let the progress overlay render before the files are copied.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            ' The copy runs on the thread pool, and any exception it throws is rethrown at this
            ' Await and handled by the Catch below.
            Await Task.Run(Sub() CopyFilesToContentFolder(dialog.FileNames, destinationFolder))
        Catch ex As Exception
            StatusText.Text = $"Add files failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Add Files", StatusText.Text)
            Return
        Finally
            HideBusy()
        End Try

        ' Reached only after a successful copy, because the Catch returns and Finally has already
        ' hidden the overlay.
        RefreshContentRows()
        MarkDirty()
        StatusText.Text = "Content files added."
    End Sub

    Private Async Sub PublishServerButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _adminConnection Is Nothing OrElse Not _adminConnection.IsAuthenticated Then
            StatusText.Text = "Connect to Alverix Server before publishing."
            AlverixDialogService.ShowInfo(Me, "Publish to Server", StatusText.Text)
            Return
        End If

        If _uploadService Is Nothing Then
            StatusText.Text = "Package upload service is unavailable."
            AlverixDialogService.ShowWarning(Me, "Publish to Server", StatusText.Text)
            Return
        End If

        ' A failed save stops publishing here, and no further status is set.
        If Not SaveDraft(True) Then
            Return
        End If

        Dim product = ProductBox.Text.Trim()
        Dim version = VersionBox.Text.Trim()
        ' Stays False unless the existence check finds a match; if the check throws, publishing
        ' stops instead of treating the version as new.
        Dim isOverwrite = False
        Try
            isOverwrite = Await ServerPackageVersionExistsAsync(product, version)
        Catch ex As Exception
            StatusText.Text = $"Publish failed. Could not check existing Server package versions. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Publish to Server", StatusText.Text)
            Return
        End Try

        ' Confirmation is asked only when the version is already on the server, and the same flag
        ' is sent as OverwriteExisting.
        If isOverwrite AndAlso Not ConfirmPackageOverwrite(product, version) Then
            StatusText.Text = "Publish cancelled. Draft was not changed."
            Return
        End If

        ' The "N" format writes the GUID as 32 hex digits without hyphens, giving each publish its
        ' own temporary file name.
        Dim zipPath = Path.Combine(Path.GetTempPath(), $"alverix-package-{Guid.NewGuid():N}.zip")
        ShowBusy("Publishing to Server", "Building package zip...")
        StatusText.Text = "Publishing package to Alverix Server..."
        ' Yielding lets the busy overlay render before the zip build starts.
        Await Dispatcher.Yield(DispatcherPriority.Background)

        Try
            Await Task.Run(Sub() BuildPackageZip(zipPath))

            SetBusyProgress(0, "Uploading package zip to Alverix Server... 0%")
            ' Progress(Of T) is created on the UI thread, so OnUploadProgress callbacks are posted
            ' back to that thread.
            Dim progress = New Progress(Of StudioUploadProgress)(AddressOf OnUploadProgress)
            Dim uploadResult = Await _uploadService.UploadLocalFileAsync(zipPath, _cancellationToken, progress)
            If Not uploadResult.Success Then
                StatusText.Text = $"Publish failed. {uploadResult.Message}"
                AlverixDialogService.ShowWarning(Me, "Publish to Server", StatusText.Text)
                Return
            End If

            SetBusyProgress(100, "Server is validating and registering the package...")
            ' PackageId and Product both receive the same trimmed product text.
            Dim request = New PackageAddFromPayloadRequestDto() With {
                .PayloadId = uploadResult.PayloadId,
                .Product = product,
                .PackageId = product,
                .Version = version,
                .OverwriteExisting = isOverwrite,
                .OriginalCommandText = $"Package Editor publish: {product} {version}"
            }
            Dim response = Await _adminConnection.AddPackageFromPayloadAsync(request, _cancellationToken)
            ' A null response counts as a failure just like Success = False, and a blank message
            ' falls back to the generic text.
            If response Is Nothing OrElse Not response.Success Then
                Dim message = If(response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Message),
                    "Server package import failed.",
                    response.Message)
                StatusText.Text = $"Publish failed. {message}"
                AlverixDialogService.ShowWarning(Me, "Publish to Server", StatusText.Text)
                Return
            End If

            ' The dirty flag is cleared only after the server confirms the import.
            _isDirty = False
            Dim publishedProduct = FirstNonEmpty(response.Product, product)
            Dim publishedVersion = FirstNonEmpty(response.Version, version)
            StatusText.Text = $"Published {publishedProduct} {publishedVersion} to Alverix Server."
            DeleteDraftWorkspace()
            RaiseEvent PackagePublished(Me, New PackagePublishedEventArgs(publishedProduct, publishedVersion))
            ' The overlay is hidden before the modal info dialog opens; Finally calls HideBusy
            ' again afterwards.
            HideBusy()
            AlverixDialogService.ShowInfo(Me, "Publish to Server", $"{StatusText.Text}{Environment.NewLine}{response.Message}")
            Close()
        Catch ex As OperationCanceledException
            StatusText.Text = "Publish was cancelled."
        Catch ex As Exception
            StatusText.Text = $"Publish failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Publish to Server", StatusText.Text)
        Finally
            ' Cleanup failures of these two kinds are only logged, so they don't hide the publish
            ' result; other exception types would leave the Finally block.
            Try
                If File.Exists(zipPath) Then
                    File.Delete(zipPath)
                End If
            Catch ex As IOException
                Logger.Debug(ex, "Temporary package zip cleanup failed. Path={0}", zipPath)
            Catch ex As UnauthorizedAccessException
                Logger.Debug(ex, "Temporary package zip cleanup was denied. Path={0}", zipPath)
            End Try
            HideBusy()
            UpdateEditorActionStates()
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the whole package list and compares product and version case-insensitively; a null
    ''' list counts as "not present". For example, a server package "Tools" with version "1.2.0"
    ''' matches product "tools" and version "1.2.0".
    ''' </summary>
    Private Async Function ServerPackageVersionExistsAsync(ByVal product As String, ByVal version As String) As Task(Of Boolean)
        Dim dto = Await _adminConnection.GetPackagesAsync(_cancellationToken)
        If dto Is Nothing OrElse dto.Packages Is Nothing Then
            Return False
        End If

        Return dto.Packages.Any(Function(item)
                                    If String.Equals(FirstNonEmpty(item.Product, item.PackageId), product, StringComparison.OrdinalIgnoreCase) Then
                                        Return item.Versions IsNot Nothing AndAlso item.Versions.Any(Function(packageVersion)
                                                                     Return String.Equals(packageVersion.Version, version, StringComparison.OrdinalIgnoreCase)
                                                                 End Function)
                                    End If
                                    Return False
                                End Function)
    End Function

End Class

''' <summary>
''' Carries the published product and version; null arguments are stored as empty strings.
''' </summary>
Public NotInheritable Class PackagePublishedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal product As String, ByVal version As String)
        _Product = If(product, String.Empty)
        _Version = If(version, String.Empty)
    End Sub

    Public ReadOnly Property Product As String
    Public ReadOnly Property Version As String

End Class

''' <summary>
''' Carries the saved draft path; a null path is stored as an empty string.
''' </summary>
Public NotInheritable Class PackageDraftSavedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal draftPath As String)
        _DraftPath = If(draftPath, String.Empty)
    End Sub

    Public ReadOnly Property DraftPath As String

End Class

End Namespace
