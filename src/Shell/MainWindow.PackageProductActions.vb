' Handles three context-menu actions on server rows of the package browser: renaming a product,
' deleting a product with all its versions, and turning one server version into a local editable
' draft. Each handler checks permission and reads the selected PackageBrowserRow. The rename and
' delete handlers then ask for a reason and send a request over the shared admin connection. All
' three can be cancelled through the connection's cancellation token. Success clears the details
' pane and reloads the list or opens the draft editor; failures go to the status text and a
' warning dialog.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Sub PackageRenameProductMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Rename is allowed when the user holds either the publish or the delete permission.
        If Not HasAnyPermission("packages.publish", "packages.delete") Then
            PackageStatusText.Text = "Permission denied."
            Exit Sub
        End If

        Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        ' Only a server-side product header qualifies; any other selection exits silently without
        ' touching the status text.
        If selectedRow Is Nothing OrElse Not selectedRow.IsPackageHeader OrElse Not selectedRow.IsServerRow Then
            Return
        End If

        ' A null product becomes empty and surrounding whitespace is dropped, so the
        ' case-insensitive comparison below is not fooled by stray spaces.
        Dim oldProduct = If(selectedRow.Product, String.Empty).Trim()
        Dim serverVersionCount = GetServerPackageVersionCount(oldProduct)

        Dim renameDialog As New ProductRenameDialog(oldProduct, serverVersionCount) With {.Owner = Me}
        If Not renameDialog.ShowDialog() Then
            PackageStatusText.Text = "Rename product cancelled."
            Exit Sub
        End If

        Dim newProduct = renameDialog.NewProduct
        ' The name the dialog returns is validated again here, and any error is shown both in the
        ' status text and as a warning.
        Dim validationError = ProductRenameDialog.ValidateProductName(newProduct)
        If Not String.IsNullOrWhiteSpace(validationError) Then
            PackageStatusText.Text = validationError
            AlverixDialogService.ShowWarning(Me, "Rename Product", validationError)
            Exit Sub
        End If

        ' The comparison ignores case, so renaming "Tools" to "tools" counts as no change and
        ' nothing is sent to the server.
        If String.Equals(oldProduct, newProduct, StringComparison.OrdinalIgnoreCase) Then
            PackageStatusText.Text = "Rename product cancelled. New product matches the current product."
            Exit Sub
        End If

        Try
            ' The action key and the current product name go to the reason prompt; cancelling the
            ' prompt ends the rename before any server call.
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me,
                                                                                 _adminConnection,
                                                                                 "package.product.rename",
                                                                                 "Rename Package Product",
                                                                                 oldProduct,
                                                                                 _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                PackageStatusText.Text = "Rename product cancelled."
                Exit Sub
            End If

            PackageStatusText.Text = $"Renaming product {oldProduct}..."
            ' The product and package id fields get the same old and new names.
            Dim request As New PackageRenameProductRequestDto With {
                .OldProduct = oldProduct,
                .OldPackageId = oldProduct,
                .NewProduct = newProduct,
                .NewPackageId = newProduct,
                .Reason = reasonResult.Reason
            }
            Dim response = Await _adminConnection.RenamePackageProductAsync(request, _connectionCancellation.Token)
            ' A missing response and a response with Success False both become an exception, so
            ' the general catch below reports them; the server's message is used when it is not
            ' blank.
            If response Is Nothing OrElse Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response?.Message), "Server refused to rename the product.", response.Message))
            End If

            ClearPackageDetails("Product renamed", "Select a package version to view metadata.")
            ' Marking the list as not loaded, then moving the expansion entry from the old key to
            ' the new one, lets the renamed product appear expanded after the reload.
            _packagesLoadedFromServer = False
            _packageExpansionByProduct.Remove(GetPackageExpansionKey("server", oldProduct))
            _packageExpansionByProduct(GetPackageExpansionKey("server", newProduct)) = True
            PackageStatusText.Text = $"Renamed product {oldProduct} to {newProduct}. Refreshing package list..."
            ' The reload is not awaited; the handler returns while it runs, and the new product
            ' name is passed to it.
            LoadPackagesAsync(newProduct, String.Empty)
        Catch ex As OperationCanceledException
            PackageStatusText.Text = "Rename product cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Rename product failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Rename Product", PackageStatusText.Text)
        End Try
    End Sub

    Private Async Sub PackageDeleteProductMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If Not CanDeletePackages() Then
            PackageStatusText.Text = "Permission denied."
            Exit Sub
        End If

        Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        If selectedRow Is Nothing OrElse Not selectedRow.IsPackageHeader OrElse Not selectedRow.IsServerRow Then
            Return
        End If

        ' The count comes from the currently loaded list. With 3 versions the message gains " This
        ' product currently has 3 published version(s)."; with 0 the sentence is left out.
        Dim serverVersionCount = GetServerPackageVersionCount(selectedRow.Product)
        Dim publishedVersionsText = If(serverVersionCount > 0, $" This product currently has {serverVersionCount} published version(s).", String.Empty)
        Dim message = $"Delete Product '{selectedRow.Product}' and all published versions from the Server repository? This removes every version of this product from the Server.{publishedVersionsText} Devices that already cached or installed these packages may still have local cached content. This cannot be undone."
        ' The confirmation comes before the reason prompt, so declining it sends nothing.
        If Not ConfirmPackageServerAction("Delete Product", message, "Delete Product") Then
            PackageStatusText.Text = "Delete product cancelled."
            Exit Sub
        End If

        Try
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me,
                                                                                 _adminConnection,
                                                                                 "package.delete.product",
                                                                                 "Delete Package Product",
                                                                                 selectedRow.Product,
                                                                                 _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                PackageStatusText.Text = "Delete product cancelled."
                Exit Sub
            End If

            PackageStatusText.Text = $"Deleting product {selectedRow.Product}..."
            Dim request As New PackageDeleteProductRequestDto With {
                .Product = selectedRow.Product,
                .PackageId = selectedRow.Product,
                .Force = False,
                .Reason = reasonResult.Reason
            }
            Dim response = Await _adminConnection.DeletePackageProductAsync(request, _connectionCancellation.Token)
            If response Is Nothing OrElse Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response?.Message), "Server refused to delete the package product.", response.Message))
            End If

            ClearPackageDetails("Package deleted", "Select a package version to view metadata.")
            PackageStatusText.Text = $"Deleted product {selectedRow.Product}. Refreshing package list..."
            ' Empty arguments are passed to the reload because the deleted product no longer
            ' exists to select.
            LoadPackagesAsync("", "")
        Catch ex As OperationCanceledException
            PackageStatusText.Text = "Delete product cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Delete product failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Delete Product", PackageStatusText.Text)
        End Try
    End Sub

    Private Async Sub PackageEditAsDraftMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow As PackageBrowserRow = Nothing
        ' Creating a draft needs authoring permission rather than publish or delete permission.
        If Not CanAuthorPackages() Then
            PackageStatusText.Text = "Permission denied."
            Return
        Else
            selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
            ' Only a server version row qualifies, not a product header.
            If selectedRow Is Nothing OrElse Not selectedRow.IsVersionRow OrElse Not selectedRow.IsServerRow Then
                Return
            End If
        End If

        Try
            PackageStatusText.Text = $"Downloading {selectedRow.Product} {selectedRow.Version}..."
            ' Progress is shown at 0% before the download starts; the Finally block hides it
            ' whatever the outcome.
            ShowPackageProgress("Creating Draft", $"Downloading {selectedRow.Product} {selectedRow.Version}... 0%", 0)
            Dim draftRoot = Await DownloadServerPackageAsDraftAsync(selectedRow.Product, selectedRow.Version, _connectionCancellation.Token)
            ' The draft list is refreshed before the editor opens, so the new draft is already
            ' listed.
            RefreshPackageDrafts()
            OpenPackageDraftEditor(draftRoot)
            PackageStatusText.Text = $"Draft created from {selectedRow.Product} {selectedRow.Version}."
        Catch ex As OperationCanceledException
            PackageStatusText.Text = "Edit as Draft was cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Edit as Draft failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Edit as Draft", PackageStatusText.Text)
        Finally
            HidePackageProgress()
        End Try
    End Sub

    Private Async Function DownloadServerPackageAsDraftAsync(product As String, version As String, cancellationToken As CancellationToken) As Task(Of String)
        ' Both the window's connection state and the connection itself must report authentication.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            Throw New InvalidOperationException("Connect to Alverix Server before editing a server package as a draft.")
        End If

        Dim cacheRoot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Dorretix", "AlveRix", "Studio", "PackageEditor", "Downloads")
        Directory.CreateDirectory(cacheRoot)
        ' A new GUID in N format (32 hex digits) names each download, so separate downloads do not
        ' collide in the shared cache folder.
        Dim packageFileName = $"{Guid.NewGuid():N}.zip"
        Dim packagePath = Path.Combine(cacheRoot, packageFileName)
        ' The draft root is created before the download so the Finally block can remove it if any
        ' later step fails.
        Dim draftRoot = PackageDraftStore.CreateDraftRoot()
        Dim completed = False
        Try
            ' The Progress object is created on the UI thread and captures its context, so reports
            ' from the background download update the progress display on that thread.
            Dim progress As New Progress(Of Integer)(Sub(value) ShowPackageProgress("Creating Draft", $"Downloading {product} {version}... {value}%", value))
            ' Task.Run keeps the download off the UI thread; the same token can cancel both the
            ' task start and the download.
            Await Task.Run(Function() _adminConnection.DownloadPackageFileAsync(product, version, packagePath, progress, cancellationToken), cancellationToken)

            PackageStatusText.Text = $"Extracting {product} {version} into a draft..."
            ' Extraction and validation run together off the UI thread; a validation error throws
            ' and leaves completed False.
            Await Task.Run(Sub()
                               ExtractPackageZipToDraft(packagePath, draftRoot)
                               ValidateExtractedDraft(draftRoot)
                           End Sub, cancellationToken)
            ' Set only after download, extraction and validation all succeed; the Finally block
            ' uses it to decide whether the draft is kept.
            completed = True
            Return draftRoot
        Finally
            ' The temporary zip is removed in every outcome. IO and access errors are swallowed so
            ' this cleanup cannot replace the original exception or a successful result.
            Try
                If File.Exists(packagePath) Then
                    File.Delete(packagePath)
                End If
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try

            ' Any failure or cancellation removes the partly built draft, with the action name
            ' passed along.
            If Not completed Then
                PackageDraftStore.DeletePartialDraft(draftRoot, "Edit as Draft")
            End If
        End Try
    End Function
End Class
End Namespace
