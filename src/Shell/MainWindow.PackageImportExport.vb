' Handles three package actions from the main window's menus: importing a local zip to the Server,
' exporting a selected Server version to disk, and deleting a Server version. Each handler checks
' a permission first, then collects input through a file dialog or a confirmation, then awaits
' Server calls with the shared _connectionCancellation token, so a cancelled connection shows up
' as OperationCanceledException and is reported as a cancellation rather than a failure. Import
' and export show a progress dialog that their Finally blocks always hide. Successful import and
' delete start LoadPackagesAsync to refresh the package list, and PackageStatusText reports each
' step.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Microsoft.Win32

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Validates, stages, uploads, and imports a package archive to the Alverix Server.
    ''' </summary>
    Private Async Sub PackageImportToServerMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' The permission check comes before the connection check, so a user without rights sees
        ' "Permission denied." even while disconnected.
        If Not CanPublishPackages() Then
            PackageStatusText.Text = "Permission denied."
            Return
        End If

        ' Both the window's tracked state and the connection object must report authentication,
        ' and either one failing blocks the import.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            PackageStatusText.Text = "Connect to Alverix Server before importing a package."
            Return
        End If

        Dim dialog As New OpenFileDialog() With {
            .Title = "Import Package to Server",
            .Filter = "Alverix package zip (*.zip)|*.zip|All files (*.*)|*.*",
            .Multiselect = False
        }

        If dialog.ShowDialog(Me) <> True Then
            PackageStatusText.Text = "Import to Server cancelled."
            Return
        End If

        Try
            ' Product and version are read from inside the archive before anything is uploaded, so
            ' a malformed zip fails here and reaches the general catch without using the network.
            Dim packageIdentity = ReadPackageIdentityFromZip(dialog.FileName)
            ' The existence result is sent later as OverwriteExisting, so overwrite is requested
            ' only when the version already exists and the operator has confirmed it.
            Dim shouldOverwriteExisting = Await ServerPackageVersionExistsAsync(packageIdentity.Product, packageIdentity.Version)
            If shouldOverwriteExisting Then
                Dim overwriteMessage = $"Product '{packageIdentity.Product}' version '{packageIdentity.Version}' already exists on the Server. Importing it with overwrite will replace the package content and metadata for that version. Devices that already cached or installed the old package may still have that old content locally. Do you want to overwrite the Server package version?"
                If Not ConfirmPackageServerAction("Overwrite Server Package", overwriteMessage, "Overwrite") Then
                    PackageStatusText.Text = "Import to Server cancelled."
                    Return
                End If
            End If

            ShowPackageProgress("Publishing Package", $"Uploading {packageIdentity.Product} {packageIdentity.Version} to Alverix Server... 0%", 0)
            ' The Progress object is created on the UI thread, so each report updates both the
            ' progress dialog and the status text there, using the message and percentage supplied
            ' by the upload service.
            Dim uploadProgress = New Progress(Of StudioUploadProgress)(
                Sub(progress)
                    ShowPackageProgress("Publishing Package", progress.Message, progress.Percentage)
                    PackageStatusText.Text = progress.Message
                End Sub)

            PackageStatusText.Text = $"Uploading {packageIdentity.Product} {packageIdentity.Version} to Alverix Server..."
            Dim uploadResult = Await _uploadService.UploadLocalFileAsync(dialog.FileName, _connectionCancellation.Token, uploadProgress)
            ' A missing or unsuccessful result is turned into an exception carrying the Server's
            ' message, or a fallback text when that message is blank, so it reaches the warning
            ' path below.
            If uploadResult Is Nothing OrElse Not uploadResult.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(uploadResult?.Message), "Package upload failed.", uploadResult.Message))
            End If

            ' The Server-side step reports no percentage, so the bar stays at 100 while the Server
            ' validates and registers the package.
            ShowPackageProgress("Publishing Package", $"Server is validating and registering {packageIdentity.Product} {packageIdentity.Version}...", 100)
            PackageStatusText.Text = $"Importing {packageIdentity.Product} {packageIdentity.Version} on Alverix Server..."
            ' The PayloadId from the upload ties this request to the uploaded bytes, and the
            ' product name is sent as both Product and PackageId.
            Dim response = Await _adminConnection.AddPackageFromPayloadAsync(New PackageAddFromPayloadRequestDto() With {
                    .PayloadId = uploadResult.PayloadId,
                    .Product = packageIdentity.Product,
                    .PackageId = packageIdentity.Product,
                    .Version = packageIdentity.Version,
                    .OverwriteExisting = shouldOverwriteExisting,
                    .OriginalCommandText = $"Studio import: {Path.GetFileName(dialog.FileName)}"
                }, _connectionCancellation.Token)
            If response Is Nothing OrElse Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response?.Message), "Package import failed.", response.Message))
            End If

            ' The Server changed. Invalidate the Server package cache and expand
            ' the imported product so the operator sees the result immediately.
            _packagesLoadedFromServer = False
            ' The key is scoped to "server", which marks the imported product's Server group as
            ' expanded when the list is rebuilt.
            _packageExpansionByProduct(GetPackageExpansionKey("server", packageIdentity.Product)) = True
            ' The reload is started without Await, so the success status and dialog appear without
            ' waiting for the list to finish loading.
            LoadPackagesAsync(packageIdentity.Product, packageIdentity.Version)

            PackageStatusText.Text = $"Imported {packageIdentity.Product} {packageIdentity.Version} to Alverix Server."
            AlverixDialogService.ShowInfo(Me, "Import to Server", $"Imported {packageIdentity.Product} {packageIdentity.Version} to Alverix Server.")
        Catch cancellation As OperationCanceledException
            PackageStatusText.Text = "Import to Server cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Import to Server failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Import to Server", PackageStatusText.Text)
        Finally
            ' This runs on every exit from the Try, including the early Return after the operator
            ' declines to overwrite.
            HidePackageProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Lets the operator save any selected Server package version.
    ''' </summary>
    Private Async Sub PackageExportMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Exporting needs only view permission, not publish permission.
        If Not CanViewPackages() Then
            PackageStatusText.Text = "Permission denied."
            Return
        End If

        Dim row = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        ' Only Server version rows can be exported, and any other selection returns without
        ' changing the status text.
        If row Is Nothing OrElse Not row.IsVersionRow OrElse Not row.IsServerRow Then
            Return
        End If

        Dim defaultExportFileName = MakeSafePackageExportFileName(row.Product, row.Version)
        Dim dialog As New SaveFileDialog() With {
            .Title = "Export Package",
            .Filter = "Alverix package zip (*.zip)|*.zip|All files (*.*)|*.*",
            .FileName = defaultExportFileName,
            .DefaultExt = ".zip",
            .OverwritePrompt = True
        }
        If dialog.ShowDialog(Me) <> True Then
            PackageStatusText.Text = "Package export cancelled."
            Return
        End If

        Try
            PackageStatusText.Text = $"Exporting {row.Product} {row.Version}..."
            ShowPackageProgress("Downloading Package", $"Downloading {row.Product} {row.Version}... 0%", 0)
            ' Reported values are clamped to the range 0 to 100 before display, so a report of 120
            ' shows as 100% and a report of -5 shows as 0%.
            Dim downloadProgress = New Progress(Of Integer)(
                Sub(percentage)
                    Dim boundedPercentage = Math.Max(0, Math.Min(100, percentage))
                    ShowPackageProgress("Downloading Package", $"Downloading {row.Product} {row.Version}... {boundedPercentage}%", boundedPercentage)
                End Sub)

            ' The Progress object was created on the UI thread, so its callback updates the dialog
            ' there while the package downloads.
            Await DownloadPackageZipAsync(row.Product, row.Version, dialog.FileName, downloadProgress, _connectionCancellation.Token)

            PackageStatusText.Text = $"Exported {row.Product} {row.Version} to {dialog.FileName}."
            AlverixDialogService.ShowInfo(Me, "Export Package", $"Package exported:{Environment.NewLine}{dialog.FileName}")
        Catch cancellation As OperationCanceledException
            PackageStatusText.Text = "Package export cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Package export failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Export Package", PackageStatusText.Text)
        Finally
            ' This hides the progress dialog whether the download succeeds, fails or is cancelled.
            HidePackageProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a version from the Server repository after confirmation.
    ''' </summary>
    Private Async Sub PackageDeleteVersionMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Deleting needs its own permission, separate from view and publish.
        If Not CanDeletePackages() Then
            PackageStatusText.Text = "Permission denied."
            Return
        End If

        Dim row = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        ' Deletion uses the same row filter as export, so only Server version rows qualify.
        If row Is Nothing OrElse Not row.IsVersionRow OrElse Not row.IsServerRow Then
            Return
        End If

        Dim message = $"Delete Product '{row.Product}' version '{row.Version}' from the Server repository? This removes the published package version from the Server. Devices that already cached or installed it may still have local cached content. This cannot be undone."
        ' The operator confirms twice: first with this dialog, then through the reason prompt
        ' below, and declining either one stops the delete.
        If Not ConfirmPackageServerAction("Delete Version", message, "Delete Version") Then
            PackageStatusText.Text = "Delete version cancelled."
            Return
        End If

        Try
            ' The reason prompt receives the action key and the admin connection and may come back
            ' with Cancelled set, which is handled as a normal cancellation.
            Dim deleteReason = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "package.delete.version",
                "Delete Package Version",
                $"{row.Product} {row.Version}",
                _connectionCancellation.Token)
            If deleteReason.Cancelled Then
                PackageStatusText.Text = "Delete version cancelled."
                Return
            End If

            PackageStatusText.Text = $"Deleting {row.Product} {row.Version}..."
            ' Force is always False here, so whether a version in use can still be deleted is up
            ' to the Server.
            Dim response = Await _adminConnection.DeletePackageVersionAsync(New PackageDeleteVersionRequestDto() With {
                .Product = row.Product,
                .PackageId = row.Product,
                .Version = row.Version,
                .Force = False,
                .Reason = deleteReason.Reason
            }, _connectionCancellation.Token)

            If response Is Nothing OrElse Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response?.Message), "Server refused to delete the package version.", response.Message))
            End If

            ' The details pane is cleared because the version it may have been showing no longer
            ' exists on the Server.
            ClearPackageDetails("Package deleted", "Select a package version to view metadata.")
            PackageStatusText.Text = $"Deleted {row.Product} {row.Version}. Refreshing package list..."
            ' The list reload is started without Await, so the handler returns while the refresh
            ' is still running.
            LoadPackagesAsync("", "")
        Catch cancellation As OperationCanceledException
            ' The delete path shows no progress dialog, so unlike import and export it needs no
            ' Finally block.
            PackageStatusText.Text = "Delete version cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Delete version failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Delete Version", PackageStatusText.Text)
        End Try
    End Sub

End Class
End Namespace
