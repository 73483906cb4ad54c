' Drives the package browser in the main window, working from the list row the user has selected.
' When the context menu opens, it shows or enables each package command from the selected row's
' kind, the admin connection's authentication and the user's package permissions. Importing a zip
' as a draft runs in a fixed order: create the draft folder, extract, validate, then write
' `.draft.json`; if anything fails before that, the partial draft is removed. Other helpers read a
' package's identity straight from a zip, ask for confirmation in a themed modal dialog, drive the
' progress overlay and format sizes and approval states for display.
Imports System.IO
Imports System.IO.Compression
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Windows.Media
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Right-clicking selects the row under the cursor first, so `SelectedItem` here is the row
    ''' that was clicked. Each command receives two things: a condition on the row kind, and a
    ''' stricter condition that adds connection and permission checks.
    ''' </summary>
    Private Sub PackageListContextMenu_Opened(sender As Object, e As RoutedEventArgs)

        Dim selectedPackageRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        ' True when nothing is selected or the row is in the "server" section, so draft rows never
        ' get the server commands.
        Dim canEditPackage As Boolean =
            selectedPackageRow Is Nothing OrElse String.Equals(selectedPackageRow.SectionKey, "server", StringComparison.OrdinalIgnoreCase)
        Dim isDraftSelection = String.Equals(selectedPackageRow?.SectionKey, "draft", StringComparison.OrdinalIgnoreCase)
        Dim isSectionHeader = selectedPackageRow IsNot Nothing AndAlso selectedPackageRow.IsSectionHeader
        Dim isServerSection As Boolean = isSectionHeader AndAlso selectedPackageRow.IsServerRow
        Dim isDraftSection As Boolean = isSectionHeader AndAlso selectedPackageRow.IsDraftSection
        Dim isProductRow As Boolean = selectedPackageRow IsNot Nothing AndAlso selectedPackageRow.IsPackageHeader AndAlso selectedPackageRow.IsServerRow
        ' A server version row is the only selection that the version-level commands (edit,
        ' export, approve, retire, block, import, delete) can act on.
        Dim isPackageVersionlSelection As Boolean = selectedPackageRow IsNot Nothing AndAlso selectedPackageRow.IsVersionRow AndAlso selectedPackageRow.IsServerRow
        Dim isDraftPackageVersionSelection As Boolean = selectedPackageRow IsNot Nothing AndAlso selectedPackageRow.IsDraftRow AndAlso selectedPackageRow.IsVersionRow
        ' With no selection this is empty, so it matches none of the state names checked below.
        Dim packageApprovalState As String = If(selectedPackageRow?.ApprovalState, String.Empty)
        ' Both the window's own connection state and the connection object must report
        ' authenticated; either one alone is not enough.
        Dim canManagePackageVersions As Boolean =
            isPackageVersionlSelection AndAlso
            Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
            Me._adminConnection.IsAuthenticated

        If PackageNewMenuItem IsNot Nothing Then
            ' "New" is always passed as shown; only its permission condition can change.
            SetMenuItemVisibilityByPermission(PackageNewMenuItem, True, CanAuthorPackages())
        End If

        If PackageImportToServerMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(
            PackageImportToServerMenuItem,
            isServerSection,
            isServerSection AndAlso
                Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
                Me._adminConnection.IsAuthenticated AndAlso CanPublishPackages())
        End If

        If PackageImportAsDraftMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageImportAsDraftMenuItem, isDraftSection, isDraftSection AndAlso CanAuthorPackages())
        End If
        If PackageEditMetadataMenuItem IsNot Nothing Then
            ' Unlike Edit as Draft, editing metadata checks only permissions and not the admin
            ' connection.
            SetMenuItemVisibilityByPermission(PackageEditMetadataMenuItem, canEditPackage, isPackageVersionlSelection AndAlso HasAnyPermission("packages.author", "packages.publish"))
        End If
        If PackageEditAsDraftMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(
            PackageEditAsDraftMenuItem,
            canEditPackage,
            isPackageVersionlSelection AndAlso
                Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
                Me._adminConnection.IsAuthenticated AndAlso CanAuthorPackages())
        End If
        If PackageExportMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageExportMenuItem, canEditPackage,
                isPackageVersionlSelection AndAlso
                Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
                Me._adminConnection.IsAuthenticated AndAlso CanViewPackages())
        End If

        If PackageApprovalSeparator IsNot Nothing Then
            PackageApprovalSeparator.Visibility = If(isPackageVersionlSelection, Visibility.Visible, Visibility.Collapsed)
        End If

        ' Each state command is blocked when the version is already in that state. For example, an
        ' "Approved" version blocks Approve, while Retire, Block and Import still depend on
        ' permissions.
        If PackageApproveVersionMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(
            PackageApproveVersionMenuItem, canEditPackage,
                canManagePackageVersions AndAlso CanApprovePackageVersions() AndAlso
                    Not String.Equals(packageApprovalState, "Approved", StringComparison.OrdinalIgnoreCase))
        End If

        If PackageRetireVersionMenuItem IsNot Nothing Then
            ' Retire is also blocked for "Imported" versions, not only for versions that are
            ' already "Retired".
            SetMenuItemVisibilityByPermission(
            PackageRetireVersionMenuItem, canEditPackage,
                canManagePackageVersions AndAlso CanRetirePackageVersions() AndAlso
                    Not String.Equals(packageApprovalState, "Retired", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.Equals(packageApprovalState, "Imported", StringComparison.OrdinalIgnoreCase))
        End If

        If PackageBlockVersionMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(
            PackageBlockVersionMenuItem, canEditPackage,
                canManagePackageVersions AndAlso CanBlockPackageVersions() AndAlso
                    Not String.Equals(packageApprovalState, "Blocked", StringComparison.OrdinalIgnoreCase))
        End If

        If PackageImportVersionMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageImportVersionMenuItem, canEditPackage,
                canManagePackageVersions AndAlso CanApprovePackageVersions() AndAlso
                    Not String.Equals(packageApprovalState, "Imported", StringComparison.OrdinalIgnoreCase))
        End If
        If PackageDeleteVersionMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(
            PackageDeleteVersionMenuItem,
            canEditPackage,
            isPackageVersionlSelection AndAlso
                Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
                Me._adminConnection.IsAuthenticated AndAlso CanDeletePackages())
        End If

        If PackageRenameProductMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageRenameProductMenuItem, canEditPackage, isProductRow AndAlso
            Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
                Me._adminConnection.IsAuthenticated AndAlso HasAnyPermission("packages.publish", "packages.delete"))
        End If

        If PackageDeleteProductMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageDeleteProductMenuItem, canEditPackage,
                isProductRow AndAlso
                Me._connectionState = MainWindow.StudioAdminConnectionState.Authenticated AndAlso
                Me._adminConnection.IsAuthenticated AndAlso CanDeletePackages())
        End If

        If PackageOpenDraftMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageOpenDraftMenuItem, isDraftPackageVersionSelection, isDraftPackageVersionSelection AndAlso CanAuthorPackages())
        End If

        If PackageDeleteDraftMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(PackageDeleteDraftMenuItem, isDraftPackageVersionSelection, isDraftPackageVersionSelection AndAlso HasAnyPermission("packages.author", "packages.delete"))
        End If

        If PackageContextSeparator IsNot Nothing Then
            ' This reads the `Visibility` left by the calls above, so it must stay after them. The
            ' separator appears only if at least one command is visible.
            Dim hasCommandItems As Boolean = {
            PackageNewMenuItem,
            PackageImportToServerMenuItem,
            PackageImportAsDraftMenuItem,
            PackageEditMetadataMenuItem,
            PackageEditAsDraftMenuItem,
            PackageExportMenuItem,
            PackageApproveVersionMenuItem,
            PackageRetireVersionMenuItem,
            PackageBlockVersionMenuItem,
            PackageImportVersionMenuItem,
            PackageDeleteVersionMenuItem,
            PackageRenameProductMenuItem,
            PackageDeleteProductMenuItem,
            PackageOpenDraftMenuItem,
            PackageDeleteDraftMenuItem
        }.Any(Function(item) item IsNot Nothing AndAlso item.Visibility = Visibility.Visible)
            PackageContextSeparator.Visibility = If(hasCommandItems, Visibility.Visible, Visibility.Collapsed)
        End If

        If PackageRefreshMenuItem IsNot Nothing Then
            ' Refresh stays visible whatever is selected and whatever the permissions are.
            PackageRefreshMenuItem.Visibility = Visibility.Visible
        End If

    End Sub
    Private Sub PackageImportAsDraftMenuItem_Click(sender As Object, e As RoutedEventArgs)

        ' Permission is checked again on click, so the handler refuses even if the menu state is
        ' stale.
        If Not CanAuthorPackages() Then
            PackageStatusText.Text = "Permission denied."
            Return
        End If
        Dim dialog As New OpenFileDialog()
        dialog.Title = "Import Package as Draft"
        dialog.Filter = "Alverix package zip (*.zip)|*.zip|All files (*.*)|*.*"
        dialog.Multiselect = False

        If Not dialog.ShowDialog(Me) Then
            PackageStatusText.Text = "Import as Draft cancelled."
            Return
        End If

        ' The draft folder is created before the `Try` so that the `Finally` block can delete it
        ' on any failure.
        Dim draftPath = PackageDraftStore.CreateDraftRoot()
        Dim completed = False
        Try
            PackageStatusText.Text = "Importing package as draft..."
            ' The order matters: validation needs the extracted files, and metadata is written
            ' only once the package is known to be valid.
            ExtractPackageZipToDraft(dialog.FileName, draftPath)
            ValidateImportedPackageDraft(draftPath)
            WriteDraftImportMetadata(draftPath, dialog.FileName)

            ' Set before refresh and opening the editor, so a failure in those steps keeps the
            ' fully written draft instead of deleting it.
            completed = True
            RefreshPackageDrafts()
            OpenPackageDraftEditor(draftPath)
            PackageStatusText.Text = "Package imported as a local draft."
        Catch ex As Exception
            PackageStatusText.Text = $"Import as Draft failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Import as Draft", PackageStatusText.Text)
        Finally
            If Not completed Then PackageDraftStore.DeletePartialDraft(draftPath, "Import as Draft")
        End Try

    End Sub
    ''' <summary>
    ''' Builds a modal confirmation window in code and returns True only when the confirm button is
    ''' clicked. Enter confirms, because that button is the default. Escape, Cancel or closing the
    ''' window all give False through `GetValueOrDefault`.
    ''' </summary>
    Private Function ConfirmPackageServerAction(title As String, messageText As String, confirmText As String) As Boolean
        ' Declared before the window is built so the button lambdas below can capture it and close
        ' it.
        Dim dialog As Window = Nothing
        ' The theme brushes may be absent; the background then falls back to the main window's
        ' background and the text to white.
        Dim dialogBackground = TryCast(TryFindResource("WindowBackgroundBrush"), Brush)
        Dim dialogForeground = TryCast(TryFindResource("PrimaryTextBrush"), Brush)
        dialog = New Window() With {
            .Title = title,
            .Owner = Me,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .ResizeMode = ResizeMode.NoResize,
            .SizeToContent = SizeToContent.WidthAndHeight,
            .ShowInTaskbar = False,
            .Background = If(dialogBackground, Background)
        }

        Dim layout = New Grid With {
            .Margin = New Thickness(20),
            .MinWidth = 480,
            .MaxWidth = 620
        }
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim messageBox = New TextBlock() With {
            .Text = messageText,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, SectionGapSize),
            .Foreground = If(dialogForeground, System.Windows.Media.Brushes.White)
        }
        Grid.SetRow(messageBox, 0)
        layout.Children.Add(messageBox)

        Dim actions = New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }

        Dim confirmButton = New Button() With {
            .Content = confirmText,
            .MinWidth = 112,
            .Margin = New Thickness(0, 0, 8, 0),
            .IsDefault = True
        }
        Dim cancelButton = New Button() With {
            .Content = "Cancel",
            .MinWidth = 96,
            .IsCancel = True
        }

        AddHandler confirmButton.Click, Sub(sender As Object, e As RoutedEventArgs)
                                            dialog.DialogResult = True
                                            dialog.Close()
                                        End Sub
        AddHandler cancelButton.Click, Sub(sender As Object, e As RoutedEventArgs)
                                           dialog.DialogResult = False
                                           dialog.Close()
                                       End Sub

        actions.Children.Add(confirmButton)
        actions.Children.Add(cancelButton)
        Grid.SetRow(actions, 1)
        layout.Children.Add(actions)

        dialog.Content = layout

        ' Attached before `ShowDialog`, because `ShowDialog` blocks until the dialog closes.
        NativeWindowChromeThemeService.Attach(dialog)
        Return dialog.ShowDialog().GetValueOrDefault(False)
    End Function
    ''' <summary>
    ''' Builds "product-version.zip" from trimmed parts and replaces characters that are invalid in
    ''' file names with "_". For example, " Widget " and "1.0/beta" give "Widget-1.0_beta.zip". When
    ''' both parts are blank, the bare "-" trims to empty and the name becomes "package.zip".
    ''' </summary>
    Private Shared Function MakeSafePackageExportFileName(product As String, version As String) As String
        Dim rawName = $"{(If(product, String.Empty)).Trim()}-{(If(version, String.Empty)).Trim()}"
        If String.IsNullOrWhiteSpace(rawName.Trim("-"c, " "c)) Then
            rawName = "package"
        End If

        Dim invalidChars = Path.GetInvalidFileNameChars()
        For Each invalidChar In invalidChars
            rawName = rawName.Replace(invalidChar, "_"c)
        Next

        Return $"{rawName}.zip"
    End Function
    ''' <summary>
    ''' Matches the product case-insensitively against the loaded summaries; an unknown product or a
    ''' missing version list counts as 0.
    ''' </summary>
    Private Function GetServerPackageVersionCount(product As String) As Integer
        Dim summary = _packageSummaries.FirstOrDefault(Function(item) String.Equals(item.Product, product, StringComparison.OrdinalIgnoreCase))
        If summary Is Nothing OrElse summary.Versions Is Nothing Then Return 0
        Return summary.Versions.Count
    End Function
    Private Sub PackageOpenDraftMenuItem_Click(sender As Object, e As RoutedEventArgs)

        Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        ' Header rows and server rows are ignored, so only a draft version row opens the editor.
        If selectedRow Is Nothing OrElse Not selectedRow.IsDraftRow Then Return
        OpenPackageDraftEditor(selectedRow.DraftPath)

    End Sub
    Private Sub PackageDeleteDraftMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' The menu gating is repeated here; either author or delete permission is enough to remove
        ' a local draft.
        If Not HasAnyPermission("packages.author", "packages.delete") Then
            PackageStatusText.Text = "Permission denied."
            Return
        End If

        Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        If selectedRow Is Nothing OrElse Not selectedRow.IsDraftRow Then Return

        If Not AlverixDialogService.ConfirmDanger(
            Me,
            "Delete Draft",
            $"Delete draft package '{selectedRow.DisplayName}'? This only deletes the local Studio draft."
        ) Then
            Return
        End If

        Try
            Dim errorMessage = String.Empty
            Dim deleted = PackageDraftStore.TryDeleteDraft(selectedRow.DraftPath, errorMessage)
            ' The list is refreshed and the details cleared whether or not the delete succeeded,
            ' so the view is rebuilt from what is on disk.
            RefreshPackageDrafts()
            ClearPackageDetails("Draft package", "Draft packages are saved locally on this Studio device until published.")
            ' On failure the status shows the store's error message, which may be empty; the
            ' warning dialog appears only when there is a message to show.
            PackageStatusText.Text = If(deleted, "Draft package deleted.", errorMessage)
            If Not deleted AndAlso Not String.IsNullOrWhiteSpace(errorMessage) Then
                AlverixDialogService.ShowWarning(Me, "Delete Draft", errorMessage)
            End If
        Catch ex As Exception
            PackageStatusText.Text = $"Draft delete failed. {ex.Message}"
            AlverixDialogService.ShowWarning(Me, "Delete Draft", PackageStatusText.Text)
        End Try
    End Sub

    ''' <summary>
    ''' The percentage is clamped to 0–100, so 150 shows as 100 and -5 as 0. A blank title becomes
    ''' "Package Progress".
    ''' </summary>
    Private Sub ShowPackageProgress(title As String, message As String, percent As Integer)
        If PackageProgressOverlay Is Nothing Then Return
        PackageProgressTitleText.Text = If(String.IsNullOrWhiteSpace(title), "Package Progress", title)
        PackageProgressMessageText.Text = If(message, String.Empty)
        PackageProgressBar.Value = Math.Max(0, Math.Min(100, percent))
        PackageProgressOverlay.Visibility = Visibility.Visible

    End Sub
    Private Sub HidePackageProgress()
        If PackageProgressOverlay Is Nothing Then Return
        PackageProgressOverlay.Visibility = Visibility.Collapsed
        ' The bar is reset so the next overlay starts from zero rather than from the last value.
        PackageProgressBar.Value = 0

    End Sub
    ''' <summary>
    ''' Extracts every zip entry under the draft folder and refuses any entry whose resolved path
    ''' falls outside it. Entries written before a rejected one stay on disk; the import caller's
    ''' `Finally` removes the partial draft.
    ''' </summary>
    Private Shared Sub ExtractPackageZipToDraft(zipPath As String, draftPath As String)

        Directory.CreateDirectory(draftPath)
        ' The trailing separator makes the prefix check exact: with root "C:\d\draft\", a path in
        ' "C:\d\draft2\" does not pass.
        Dim draftRoot = Path.GetFullPath(draftPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

        Using archive = ZipFile.OpenRead(zipPath)
            For Each entry In archive.Entries
                If String.IsNullOrWhiteSpace(entry.FullName) Then Continue For
                Dim relativePath = entry.FullName.Replace("/"c, Path.DirectorySeparatorChar)
                ' `GetFullPath` resolves ".." segments, so an entry such as "../evil.txt" lands
                ' outside the root and is rejected.
                Dim targetPath = Path.GetFullPath(Path.Combine(draftPath, relativePath))
                If Not targetPath.StartsWith(draftRoot, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("Package zip contains an unsafe path.")
                End If

                ' Entry names ending in a slash are directory entries and only create folders.
                If entry.FullName.EndsWith("/", StringComparison.Ordinal) OrElse entry.FullName.EndsWith("\", StringComparison.Ordinal) Then
                    Directory.CreateDirectory(targetPath)
                Else
                    Dim parent = Path.GetDirectoryName(targetPath)
                    If Not String.IsNullOrWhiteSpace(parent) Then Directory.CreateDirectory(parent)
                    ' Overwrite is off, so a zip holding the same file name twice throws instead
                    ' of silently replacing the file.
                    entry.ExtractToFile(targetPath, False)
                End If
            Next
        End Using

    End Sub
    ''' <summary>
    ''' Applies the same `package.json` and schemaVersion 2 checks as an import, but creates a
    ''' missing content folder instead of rejecting the package. Its error messages refer to a
    ''' downloaded package.
    ''' </summary>
    Private Shared Sub ValidateExtractedDraft(draftPath As String)

        Dim metadataPath = Path.Combine(draftPath, "package.json")
        If Not File.Exists(metadataPath) Then
            Throw New InvalidDataException("Downloaded package did not contain package.json at the zip root.")
        End If

        Using document = Text.Json.JsonDocument.Parse(File.ReadAllText(metadataPath))
            Dim schemaVersion As Text.Json.JsonElement
            ' The value must be a JSON number equal to 2. `GetInt32` throws a `FormatException`
            ' for a number that is not an Int32, such as 2.5.
            If Not document.RootElement.TryGetProperty("schemaVersion", schemaVersion) OrElse schemaVersion.ValueKind <> Text.Json.JsonValueKind.Number OrElse schemaVersion.GetInt32() <> 2 Then
                Throw New InvalidDataException("Downloaded package metadata is not schemaVersion 2.")
            End If
        End Using

        Dim contentPath = Path.Combine(draftPath, "content")
        If Not Directory.Exists(contentPath) Then Directory.CreateDirectory(contentPath)

    End Sub
    ''' <summary>
    ''' Used for zips the user imports: `package.json` and a content folder must both sit at the
    ''' root of the extracted draft.
    ''' </summary>
    Private Shared Sub ValidateImportedPackageDraft(draftPath As String)

        Dim metadataPath = Path.Combine(draftPath, "package.json")
        If Not File.Exists(metadataPath) Then
            Throw New InvalidDataException("Package zip did not contain package.json at the zip root.")
        End If

        Using document = Text.Json.JsonDocument.Parse(File.ReadAllText(metadataPath))
            Dim schemaVersion As Text.Json.JsonElement
            If Not document.RootElement.TryGetProperty("schemaVersion", schemaVersion) OrElse schemaVersion.ValueKind <> Text.Json.JsonValueKind.Number OrElse schemaVersion.GetInt32() <> 2 Then
                Throw New InvalidDataException("Package metadata is not schemaVersion 2.")
            End If
        End Using

        Dim contentPath = Path.Combine(draftPath, "content")
        If Not Directory.Exists(contentPath) Then
            Throw New InvalidDataException("Package zip did not contain a content folder at the zip root.")
        End If

    End Sub
    ''' <summary>
    ''' Writes `.draft.json`, marking the draft as coming from a server package version. It replaces
    ''' any existing file.
    ''' </summary>
    Private Shared Sub WriteDraftSourceMetadata(draftPath As String, product As String, version As String)
        Dim metadataPath = Path.Combine(draftPath, ".draft.json")
        Dim now = DateTimeOffset.UtcNow
        ' The draft id is the last segment of the draft folder path. Created and modified share
        ' one instant, written in round-trip "O" format.
        Dim metadata = New Text.Json.Nodes.JsonObject() From {
    {"draftId", Path.GetFileName(Path.GetFullPath(draftPath))},
    {"createdUtc", now.ToString("O")},
    {"modifiedUtc", now.ToString("O")},
    {"source", "ServerPackage"},
    {"sourceProduct", If(product, String.Empty)},
    {"sourceVersion", If(version, String.Empty)}
}

        File.WriteAllText(metadataPath, metadata.ToJsonString(New Text.Json.JsonSerializerOptions() With {.WriteIndented = True}))
    End Sub
    ''' <summary>
    ''' Same layout as the server-source metadata, but it records the source as "Imported" and keeps
    ''' only the zip's file name, not its full path.
    ''' </summary>
    Private Shared Sub WriteDraftImportMetadata(draftPath As String, sourceZipPath As String)
        Dim metadataPath = Path.Combine(draftPath, ".draft.json")
        Dim now = DateTimeOffset.UtcNow
        Dim metadata = New Text.Json.Nodes.JsonObject() From {
            {"draftId", Path.GetFileName(Path.GetFullPath(draftPath))},
            {"createdUtc", now.ToString("O")},
            {"modifiedUtc", now.ToString("O")},
            {"source", "Imported"},
            {"sourceFile", Path.GetFileName(sourceZipPath)}
        }

        File.WriteAllText(metadataPath, metadata.ToJsonString(New Text.Json.JsonSerializerOptions() With {.WriteIndented = True}))

    End Sub
    ''' <summary>
    ''' Checks a zip's structure and reads its product and version without extracting anything.
    ''' </summary>
    Private Shared Function ReadPackageIdentityFromZip(zipPath As String) As PackageZipIdentity

        If String.IsNullOrWhiteSpace(zipPath) OrElse Not File.Exists(zipPath) Then
            Throw New FileNotFoundException("Package zip file was not found.", zipPath)
        End If

        Using archive = ZipFile.OpenRead(zipPath)
            ' Backslashes are normalised to "/" so zips built either way match. Only a root-level
            ' `package.json` counts; "sub/package.json" does not.
            Dim metadataEntry = archive.Entries.FirstOrDefault(
            Function(entry) String.Equals(entry.FullName.Replace("\"c, "/"c), "package.json", StringComparison.OrdinalIgnoreCase))
            If metadataEntry Is Nothing Then
                Throw New InvalidDataException("Package zip did not contain package.json at the zip root.")
            End If
            ' Any entry under "content/" counts, so a zip with only an empty "content/" directory
            ' entry passes.
            Dim hasContentFolder = archive.Entries.Any(
            Function(entry) entry.FullName.Replace("\"c, "/"c).StartsWith("content/", StringComparison.OrdinalIgnoreCase))
            If Not hasContentFolder Then
                Throw New InvalidDataException("Package zip did not contain a content folder at the zip root.")
            End If

            Using metadataStream = metadataEntry.Open()
                ' The entry stream is parsed directly, so nothing is written to disk.
                Using document = Text.Json.JsonDocument.Parse(metadataStream)
                    Dim root = document.RootElement
                    Dim schemaVersion As Text.Json.JsonElement
                    If Not root.TryGetProperty("schemaVersion", schemaVersion) OrElse schemaVersion.ValueKind <> Text.Json.JsonValueKind.Number OrElse schemaVersion.GetInt32() <> 2 Then
                        Throw New InvalidDataException("Package metadata is not schemaVersion 2.")
                    End If

                    Dim product = ReadRequiredPackageString(root, "product")
                    Dim version = ReadRequiredPackageString(root, "version")
                    Return New PackageZipIdentity With {
                    .Product = product,
                    .Version = version
                }
                End Using
            End Using
        End Using

    End Function
    ''' <summary>
    ''' Rejects a missing property, a non-string value such as the number 2, and a string that is
    ''' empty or whitespace-only. All three give the same "missing" error. The returned value is
    ''' trimmed.
    ''' </summary>
    Private Shared Function ReadRequiredPackageString(root As Text.Json.JsonElement, propertyName As String) As String
        Dim value As Text.Json.JsonElement
        If Not root.TryGetProperty(propertyName, value) OrElse value.ValueKind <> Text.Json.JsonValueKind.String Then
            Throw New InvalidDataException($"Package metadata is missing {propertyName}.")
        End If

        Dim result = If(value.GetString(), String.Empty).Trim()
        If String.IsNullOrWhiteSpace(result) Then
            Throw New InvalidDataException($"Package metadata is missing {propertyName}.")
        End If
        Return result

    End Function

    ''' <summary>
    ''' The toggle button's `DataContext` is the row it belongs to. A section header toggles its
    ''' whole section. A package header toggles its product, passing along the currently selected
    ''' product and version.
    ''' </summary>
    Private Sub PackageProductToggleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim row = TryCast(TryCast(sender, FrameworkElement)?.DataContext, PackageBrowserRow)
        If row Is Nothing Then Return
        If row.IsSectionHeader Then
            TogglePackageSection(row.SectionKey)
            ' Marked handled so the click stops here instead of bubbling further.
            e.Handled = True
            Return
        End If
        If row.IsPackageHeader Then
            Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
            Dim currentProduct = If(selectedRow?.Product, String.Empty)
            Dim currentVersion = If(selectedRow?.Version, String.Empty)
            TogglePackageProduct(row.SectionKey, row.Product, currentProduct, currentVersion)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the list item under the cursor before the context menu opens, so
    ''' `PackageListContextMenu_Opened` reads the row that was right-clicked. Clicks on empty space
    ''' leave the selection unchanged.
    ''' </summary>
    Private Sub PackageList_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim listBoxItem = FindVisualParent(Of ListBoxItem)(TryCast(e.OriginalSource, DependencyObject))
        If listBoxItem Is Nothing Then Return
        listBoxItem.Focus()
        listBoxItem.IsSelected = True
    End Sub

    Private Sub PackageEditor_Closed(sender As Object, e As EventArgs)
        Dim editorWindow = TryCast(sender, PackageMetadataEditorWindow)
        If editorWindow Is Nothing Then Return
        ' Both handlers are detached and the window is dropped from the tracking list, so a closed
        ' editor is no longer referenced or notified.
        RemoveHandler editorWindow.MetadataSaved, AddressOf PackageEditor_MetadataSaved
        RemoveHandler editorWindow.Closed, AddressOf PackageEditor_Closed
        _packageEditorWindows.Remove(editorWindow)
    End Sub

    ''' <summary>
    ''' A blank or whitespace-only value shows as "-".
    ''' </summary>
    Private Shared Function EmptyMarker(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), "-", value)
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or the units run out. For example, 1536 gives
    ''' "1.5 KB" and 1023 gives "1023 B". A negative count shows as "0 B", and values past TB stay
    ''' in TB, so 2^50 bytes is "1024 TB".
    ''' </summary>
    Private Shared Function FormatByteSize(bytes As Long) As String
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim size = CDbl(Math.Max(0, bytes))
        Dim unitIndex = 0
        Do While size >= 1024 AndAlso unitIndex < units.Length - 1
            size = size / 1024
            unitIndex += 1
        Loop

        If unitIndex = 0 Then
            Return $"{Math.Max(0, bytes)} B"
        End If

        Return $"{size:0.##} {units(unitIndex)}"
    End Function
    ''' <summary>
    ''' Only "Approved", compared case-insensitively, counts as deployable. Any other state is named
    ''' in the text; for example, "Retired" gives "Deployable: No, package version is Retired".
    ''' </summary>
    Private Shared Function FormatPackageDeployableText(approvalState As String) As String

        If String.Equals(approvalState, "Approved", StringComparison.OrdinalIgnoreCase) Then Return "Deployable: Yes"
        If String.IsNullOrWhiteSpace(approvalState) Then Return "Deployable: No"
        Return $"Deployable: No, package version is {approvalState}"
    End Function

End Class
End Namespace
