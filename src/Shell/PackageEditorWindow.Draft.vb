' Loads a saved package draft's package.json into the editor's fields and lists, and packs the
' draft workspace into a package zip. It also keeps the editor's UI state in step with its data:
' dirty and publish buttons, red required-field borders, the busy overlay, and a debounced file
' watcher that rebuilds the content tree. Content paths are resolved through GetContentPath so
' they cannot leave the content root. Dependency lists are kept numbered 1..n, because
' ValidateDependencies rejects any other order.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class PackageEditorWindow
    Inherits Window

    ''' <summary>
    ''' Fills the editor from package.json when the draft has one. Any parse or read error is shown
    ''' in the status bar, and fields already filled before the error keep their values.
    ''' </summary>
    Private Sub LoadDraftManifestIfPresent()
        Dim manifestPath = Path.Combine(_workspaceRoot, "package.json")
        If Not File.Exists(manifestPath) Then
            Return
        End If

        Try
            Using document = JsonDocument.Parse(File.ReadAllText(manifestPath))
                Dim root = document.RootElement
                ' GetJsonString turns missing or non-string properties into empty text, so absent
                ' fields clear the boxes instead of throwing.
                ProductBox.Text = GetJsonString(root, "product")
                VersionBox.Text = GetJsonString(root, "version")
                NotesBox.Text = GetJsonString(root, "notes")
                DescriptionBox.Text = GetJsonString(root, "description")
                PublisherBox.Text = GetJsonString(root, "publisher")
                PackageEditorUtilities.SetComboSelectedTag(PackageTypeBox, PackageEditorUtilities.NormalizePackageTypeForEditor(GetJsonString(root, "packageType"), "command"))
                Dim architecture = GetJsonString(root, "architecture")
                PackageEditorUtilities.SetComboSelectedTag(ArchitectureBox, architecture)
                ' A non-blank architecture in the draft counts as a user choice; an empty one
                ' leaves the flag false.
                _architectureUserSet = Not String.IsNullOrWhiteSpace(architecture)

                Dim installElement As JsonElement
                If root.TryGetProperty("install", installElement) Then
                    InstallCommandBox.Text = GetJsonString(installElement, "command")
                    InstallExitCodesBox.Text = GetJsonIntArrayText(installElement, "expectedExitCodes")
                    ' The MSI and MSIX exit-code boxes mirror the generic install list, so
                    ' switching mode later shows the same codes.
                    MsiInstallExitCodesBox.Text = InstallExitCodesBox.Text
                    MsixInstallExitCodesBox.Text = InstallExitCodesBox.Text
                    If IsMsiMode() Then PackageEditorUtilities.SetComboSelectedTag(MsiUiModeBox, PackageEditorUtilities.InferMsiUiModeFromCommand(InstallCommandBox.Text))
                End If

                Dim uninstallElement As JsonElement
                If root.TryGetProperty("uninstall", uninstallElement) Then
                    UninstallCommandBox.Text = GetJsonString(uninstallElement, "command")
                    UninstallExitCodesBox.Text = GetJsonIntArrayText(uninstallElement, "expectedExitCodes")
                    MsiUninstallExitCodesBox.Text = UninstallExitCodesBox.Text
                    MsixUninstallExitCodesBox.Text = UninstallExitCodesBox.Text
                    ' The uninstall command only sets the MSI UI mode when the install command
                    ' left it at "default", so an inferred install mode takes precedence.
                    If IsMsiMode() AndAlso String.Equals(GetSelectedComboTag(MsiUiModeBox), "default", StringComparison.OrdinalIgnoreCase) Then
                        PackageEditorUtilities.SetComboSelectedTag(MsiUiModeBox, PackageEditorUtilities.InferMsiUiModeFromCommand(UninstallCommandBox.Text))
                    End If
                End If
                ' Defaults are applied after both install and uninstall are read, so they fill
                ' only what the draft left empty.
                EnsureMsiExpectedExitCodeDefaults()
                If IsMsixMode() Then InferMsixHelperFieldsFromCommands()
                EnsureMsixExpectedExitCodeDefaults()

                Dim detectionElement As JsonElement
                If root.TryGetProperty("detection", detectionElement) Then
                    PackageEditorUtilities.SetComboSelectedTag(DetectionOperatorBox, FirstNonEmpty(GetJsonString(detectionElement, "operator"), "and"))
                    LoadDetectionRules(detectionElement)
                End If

                Dim rebootElement As JsonElement
                If root.TryGetProperty("reboot", rebootElement) Then
                    PackageEditorUtilities.SetComboSelectedTag(RebootBehaviourBox, FirstNonEmpty(GetJsonString(rebootElement, "behaviour"), "none"))
                    PackageEditorUtilities.SetComboSelectedTag(RebootWhenBox, FirstNonEmpty(GetJsonString(rebootElement, "when"), "waitForNextBoot"))
                End If

                Dim dependencies As JsonElement
                If root.TryGetProperty("dependencies", dependencies) Then
                    LoadDependencies(dependencies, "installBefore", _installBeforeDependencies)
                    LoadDependencies(dependencies, "installAfter", _installAfterDependencies)
                End If
            End Using
        Catch ex As Exception
            StatusText.Text = $"Draft metadata could not be loaded. {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the detection list from the "rules" array. Rules with an unknown type or an empty
    ''' built value are dropped.
    ''' </summary>
    Private Sub LoadDetectionRules(detection As JsonElement)
        _detectionRules.Clear()
        Dim rules As JsonElement
        If Not detection.TryGetProperty("rules", rules) OrElse rules.ValueKind <> JsonValueKind.Array Then
            Return
        End If

        For Each rule In rules.EnumerateArray()
            Dim ruleType = GetJsonString(rule, "type")
            Dim value = BuildDetectionValue(ruleType, rule)
            If Not String.IsNullOrWhiteSpace(ruleType) AndAlso Not String.IsNullOrWhiteSpace(value) Then
                _detectionRules.Add(New LocalDetectionRuleRow With {
                    .RuleType = ruleType,
                    .Value = value
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Flattens a rule into one pipe-joined string. For example, registryValueEquals with path
    ''' HKLM\Soft, valueName Ver and expectedValue 2 becomes "HKLM\Soft|Ver|2". The type is matched
    ''' case-insensitively, and a null type becomes an unknown type.
    ''' </summary>
    Private Shared Function BuildDetectionValue(ruleType As String, rule As JsonElement) As String
        Select Case If(ruleType, String.Empty).ToLowerInvariant()
            Case "fileexists", "filenotexists", "registrykeyexists"
                Return GetJsonString(rule, "path")
            Case "filechecksum"
                Return $"{GetJsonString(rule, "path")}|{GetJsonString(rule, "hash")}"
            Case "registryvalueexists"
                Return $"{GetJsonString(rule, "path")}|{GetJsonString(rule, "valueName")}"
            Case "registryvalueequals"
                Return $"{GetJsonString(rule, "path")}|{GetJsonString(rule, "valueName")}|{GetJsonString(rule, "expectedValue")}"
            Case "msiproductinstalled"
                Return GetJsonString(rule, "productCode")
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Loads one dependency list. Order comes from position among kept rows, not from any "order"
    ''' in the file. For example, for [valid, missing version, valid] the kept rows get orders 1 and
    ''' 2.
    ''' </summary>
    Private Shared Sub LoadDependencies(root As JsonElement, propertyName As String, target As System.Collections.ObjectModel.ObservableCollection(Of LocalDependencyRow))
        target.Clear()
        Dim dependencies As JsonElement
        If Not root.TryGetProperty(propertyName, dependencies) OrElse dependencies.ValueKind <> JsonValueKind.Array Then
            Return
        End If

        Dim order = 1
        For Each dependency In dependencies.EnumerateArray()
            Dim product = GetJsonString(dependency, "product")
            Dim version = GetJsonString(dependency, "version")
            If Not String.IsNullOrWhiteSpace(product) AndAlso Not String.IsNullOrWhiteSpace(version) Then
                target.Add(New LocalDependencyRow With {
                    .Order = order,
                    .Product = product,
                    .Version = version
                })
                order += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns empty for a missing, null or non-string property. TryGetProperty needs an object
    ''' element, so a non-object here throws, and the catch in LoadDraftManifestIfPresent reports
    ''' it.
    ''' </summary>
    Private Shared Function GetJsonString(root As JsonElement, propertyName As String) As String
        Dim [property] As JsonElement
        If Not root.TryGetProperty(propertyName, [property]) OrElse [property].ValueKind <> JsonValueKind.String Then
            Return String.Empty
        End If

        Return If([property].GetString(), String.Empty)
    End Function

    ''' <summary>
    ''' Formats a number array as comma-separated text; for example, [0, 3010] gives "0, 3010".
    ''' Non-number items are skipped. GetInt32 throws on a number that does not fit an Int32.
    ''' </summary>
    Private Shared Function GetJsonIntArrayText(root As JsonElement, propertyName As String) As String
        Dim [property] As JsonElement
        If Not root.TryGetProperty(propertyName, [property]) OrElse [property].ValueKind <> JsonValueKind.Array Then
            Return String.Empty
        End If

        Dim values As New List(Of String)()
        For Each item In [property].EnumerateArray()
            ' Invariant culture keeps the digits free of locale-specific formatting.
            If item.ValueKind = JsonValueKind.Number Then values.Add(item.GetInt32().ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(", ", values)
    End Function

    Private Sub DeleteDraftWorkspace()
        ' The watcher is released first so deleting the workspace does not trigger content
        ' refreshes.
        DisposeContentWatcher()
        Dim removeError = String.Empty
        If Not PackageDraftStore.TryDeleteDraft(_workspaceRoot, removeError) Then
            If Not String.IsNullOrWhiteSpace(removeError) Then
                StatusText.Text = removeError
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes package.json at the zip root and every file under the content root below "content/".
    ''' </summary>
    Private Sub BuildPackageZip(packagePath As String)
        ' ZipFile.Open in Create mode will not open an existing file, so any previous package is
        ' removed first.
        If File.Exists(packagePath) Then File.Delete(packagePath)
        Using archive = ZipFile.Open(packagePath, ZipArchiveMode.Create)
            ' An explicit "content/" entry makes the folder exist in the archive even when there
            ' are no content files.
            archive.CreateEntry("content/")
            ZipFileExtensions.CreateEntryFromFile(archive, Path.Combine(_workspaceRoot, "package.json"), "package.json", CompressionLevel.Optimal)

            For Each directoryPath In Directory.EnumerateDirectories(_contentRoot, "*", SearchOption.AllDirectories)
                Dim relativeDirectory = Path.GetRelativePath(_contentRoot, directoryPath).Replace("\"c, "/"c).TrimEnd("/"c)
                ' Directory entries keep empty subfolders, which would otherwise have no entry in
                ' the archive.
                If Not String.IsNullOrWhiteSpace(relativeDirectory) Then archive.CreateEntry($"content/{relativeDirectory}/")
            Next

            For Each filePath In Directory.EnumerateFiles(_contentRoot, "*", SearchOption.AllDirectories)
                ' Zip entry names use '/' separators, so Windows backslashes are replaced.
                Dim relativePath = Path.GetRelativePath(_contentRoot, filePath).Replace("\"c, "/"c)
                ZipFileExtensions.CreateEntryFromFile(archive, filePath, $"content/{relativePath}", CompressionLevel.Optimal)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Shows the overlay with an indeterminate bar and disables the editor until HideBusy is
    ''' called.
    ''' </summary>
    Private Sub ShowBusy(busyTitle As String, message As String)
        BuildOverlayTitle.Text = busyTitle
        BuildOverlayText.Text = message
        If Not BuildOverlayProgressBar Is Nothing Then
            BuildOverlayProgressBar.IsIndeterminate = True
            BuildOverlayProgressBar.Value = 0
        End If
        BuildOverlay.Visibility = Visibility.Visible
        EditorContentGrid.IsEnabled = False
        Cursor = Input.Cursors.Wait
    End Sub

    Private Sub SetBusyProgress(percent As Integer, message As String)
        BuildOverlayText.Text = message
        If Not BuildOverlayProgressBar Is Nothing Then
            BuildOverlayProgressBar.IsIndeterminate = False
            ' The percentage is clamped to the bar's range; for example, 150 shows as 100 and -5
            ' as 0.
            BuildOverlayProgressBar.Value = Math.Max(0, Math.Min(100, percent))
        End If
    End Sub

    Private Sub HideBusy()
        BuildOverlay.Visibility = Visibility.Collapsed
        EditorContentGrid.IsEnabled = True
        ' Clearing the local cursor returns the window to its default cursor.
        Cursor = Nothing
    End Sub

    Private Sub UpdatePublishActionState()
        If PublishServerButton Is Nothing Then Return

        Dim manifestJson As String = Nothing
        ' The validation message is computed up front; it becomes the tooltip when publishing is
        ' blocked.
        Dim validationError = TryBuildManifestJson(manifestJson, True)
        Dim canPublish = String.IsNullOrWhiteSpace(validationError)

        ' Without an authenticated server connection, the button stays disabled whatever the
        ' validation result.
        If _adminConnection Is Nothing OrElse Not _adminConnection.IsAuthenticated Then
            PublishServerButton.IsEnabled = False
            PublishServerButton.ToolTip = "Connect to Alverix Server before publishing."
            Return
        End If

        PublishServerButton.IsEnabled = canPublish
        PublishServerButton.ToolTip = If(PublishServerButton.IsEnabled, "Save and publish this draft package to Alverix Server.", validationError)
    End Sub

    Private Sub UpdateEditorActionStates()
        If Not SaveDraftButton Is Nothing Then
            SaveDraftButton.IsEnabled = _isDirty
        End If
        UpdatePublishActionState()
        UpdateRequiredFieldBorders()
    End Sub

    ''' <summary>
    ''' A red border marks each required value that is missing; the product is also flagged when
    ''' IsSafeProduct rejects its trimmed text.
    ''' </summary>
    Private Sub UpdateRequiredFieldBorders()
        SetRequiredTextBorder(ProductBox, String.IsNullOrWhiteSpace(ProductBox.Text) OrElse Not IsSafeProduct(ProductBox.Text.Trim()))
        SetRequiredTextBorder(VersionBox, String.IsNullOrWhiteSpace(VersionBox.Text))
        SetRequiredComboBorder(PackageTypeBox, String.IsNullOrWhiteSpace(GetSelectedComboTag(PackageTypeBox)))
        SetRequiredComboBorder(ArchitectureBox, String.IsNullOrWhiteSpace(GetSelectedComboTag(ArchitectureBox)))
        SetRequiredTextBorder(InstallCommandBox, String.IsNullOrWhiteSpace(InstallCommandBox.Text))
    End Sub

    Private Shared Sub SetRequiredTextBorder(requiredTextBox As TextBox, showRequired As Boolean)
        If requiredTextBox Is Nothing Then Return
        If showRequired Then
            requiredTextBox.BorderBrush = New SolidColorBrush(Color.FromRgb(214, 69, 69))
        Else
            ' Binding back to the themed resource replaces the red local brush, so the border
            ' follows theme changes again.
            requiredTextBox.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")
        End If
    End Sub

    Private Shared Sub SetRequiredComboBorder(requiredComboBox As ComboBox, showRequired As Boolean)
        If requiredComboBox Is Nothing Then Return
        If showRequired Then
            requiredComboBox.BorderBrush = New SolidColorBrush(Color.FromRgb(214, 69, 69))
        Else
            requiredComboBox.SetResourceReference(Control.BorderBrushProperty, "ComboBoxBorderBrush")
        End If
    End Sub

    ''' <summary>
    ''' Copies files flat into the target folder, overwriting existing files. Missing sources are
    ''' skipped, and among same-named files the last one copied wins.
    ''' </summary>
    Private Shared Sub CopyFilesToContentFolder(filePaths As IEnumerable(Of String), targetFolder As String)
        Directory.CreateDirectory(targetFolder)
        For Each filePath In filePaths
            If File.Exists(filePath) Then
                File.Copy(filePath, Path.Combine(targetFolder, Path.GetFileName(filePath)), True)
            End If
        Next
    End Sub

    Private Sub InitializeContentWatcher()
        ' Any earlier watcher is disposed so only one watcher feeds refreshes.
        DisposeContentWatcher()
        _contentWatcher = New FileSystemWatcher(_contentRoot) With {
            .IncludeSubdirectories = True,
            .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.Size Or NotifyFilters.LastWrite
        }
        AddHandler _contentWatcher.Created, AddressOf ContentWatcher_Changed
        AddHandler _contentWatcher.Changed, AddressOf ContentWatcher_Changed
        AddHandler _contentWatcher.Deleted, AddressOf ContentWatcher_Changed
        AddHandler _contentWatcher.Renamed, AddressOf ContentWatcher_Renamed
        _contentWatcher.EnableRaisingEvents = True
    End Sub

    Private Sub DisposeContentWatcher()
        If _contentWatcher Is Nothing Then Return
        RemoveHandler _contentWatcher.Created, AddressOf ContentWatcher_Changed
        RemoveHandler _contentWatcher.Changed, AddressOf ContentWatcher_Changed
        RemoveHandler _contentWatcher.Deleted, AddressOf ContentWatcher_Changed
        RemoveHandler _contentWatcher.Renamed, AddressOf ContentWatcher_Renamed
        _contentWatcher.Dispose()
        _contentWatcher = Nothing
    End Sub

    Private Sub ContentWatcher_Changed(sender As Object, e As FileSystemEventArgs)
        ScheduleContentRefresh()
    End Sub

    Private Sub ContentWatcher_Renamed(sender As Object, e As RenamedEventArgs)
        ScheduleContentRefresh()
    End Sub

    ''' <summary>
    ''' Watcher events arrive off the UI thread, so the timer is restarted on the dispatcher. A
    ''' burst of events keeps pushing the tick back and ends in a single refresh.
    ''' </summary>
    Private Sub ScheduleContentRefresh()
        Dispatcher.BeginInvoke(New Action(Sub()
                                              _contentRefreshTimer.Stop()
                                              _contentRefreshTimer.Start()
                                          End Sub))
    End Sub

    Private Sub ContentRefreshTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping the timer makes each tick run once per burst of changes.
        _contentRefreshTimer.Stop()
        RefreshContentRows()
        MarkDirty()
        StatusText.Text = "Content list refreshed."
    End Sub

    Private Sub UpdateContentActionStates()
        Dim selected = GetSelectedContentRow()
        ' The root row cannot be renamed or deleted.
        Dim canModify = selected IsNot Nothing AndAlso Not selected.IsRoot
        If Not RenameContentButton Is Nothing Then RenameContentButton.IsEnabled = canModify
        If Not DeleteContentButton Is Nothing Then DeleteContentButton.IsEnabled = canModify
    End Sub

    Private Sub MarkDirty()
        ' Changes made while fields are being loaded do not count as user edits.
        If _isInitializing Then Return
        _isDirty = True
        UpdateEditorActionStates()
    End Sub

    Private Function GetSelectedContentRow() As ContentFileRow
        Return TryCast(ContentTree.SelectedItem, ContentFileRow)
    End Function

    ''' <summary>
    ''' Returns the folder new content should go into. A selected file gives its parent folder. With
    ''' no selection, the remembered folder is used, or else the content root.
    ''' </summary>
    Private Function GetSelectedContentFolderPath() As String
        Dim row = GetSelectedContentRow()
        If row Is Nothing Then
            If Not String.IsNullOrWhiteSpace(_selectedContentFolderRelativePath) Then
                Return GetContentPath(_selectedContentFolderRelativePath)
            End If
            Return _contentRoot
        End If
        If row.IsRoot Then Return _contentRoot
        Dim rowPath = GetContentPath(row.RelativePath)
        Return If(row.IsDirectory, rowPath, Path.GetDirectoryName(rowPath))
    End Function

    Private Function GetSelectedContentRelativePath() As String
        Dim row = GetSelectedContentRow()
        If row IsNot Nothing Then Return row.RelativePath
        Return _selectedContentFolderRelativePath
    End Function

    ''' <summary>
    ''' Produces the '/'-separated form that FindContentRow and ExpandContentParents compare
    ''' against.
    ''' </summary>
    Private Function GetRelativeContentPath(fullPath As String) As String
        Return Path.GetRelativePath(_contentRoot, fullPath).Replace("\"c, "/"c)
    End Function

    ''' <summary>
    ''' Expands the ancestors so the target's container exists, then selects it. The pending path is
    ''' cleared only once a container is found; otherwise it is left as it was.
    ''' </summary>
    Private Sub SelectContentRow(relativePath As String)
        Dim target = FindContentRow(_contentRows, relativePath)
        If target Is Nothing Then Return
        ExpandContentParents(_contentRows, relativePath)
        Dim item = FindTreeViewItem(ContentTree, target)
        If item IsNot Nothing Then
            item.IsSelected = True
            item.BringIntoView()
            _pendingSelectContentRelativePath = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search over the row tree, matching paths case-insensitively.
    ''' </summary>
    Private Shared Function FindContentRow(rows As IEnumerable(Of ContentFileRow), relativePath As String) As ContentFileRow
        For Each row In rows
            If String.Equals(row.RelativePath, relativePath, StringComparison.OrdinalIgnoreCase) Then Return row
            Dim child = FindContentRow(row.Children, relativePath)
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

    Private Sub ExpandContentParents(rows As IEnumerable(Of ContentFileRow), relativePath As String)
        For Each row In rows
            ' Row "a" is an ancestor of "a/b/c". The trailing '/' stops "ab/c" from matching row
            ' "a".
            If Not relativePath.StartsWith($"{row.RelativePath}/", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim item = FindTreeViewItem(ContentTree, row)
            If item IsNot Nothing Then
                item.IsExpanded = True
                ' The layout update creates the child containers that the next level of recursion
                ' needs to find.
                item.UpdateLayout()
            End If
            ExpandContentParents(row.Children, relativePath)
            ' Only one row can be the ancestor at each level, so the search stops there.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' UpdateLayout creates containers for items that have not been built yet. The search then
    ''' descends only through containers that already exist; a null container ends that branch.
    ''' </summary>
    Private Shared Function FindTreeViewItem(parentControl As ItemsControl, item As Object) As TreeViewItem
        If parentControl Is Nothing Then Return Nothing
        parentControl.UpdateLayout()
        Dim containerItem = TryCast(parentControl.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
        If containerItem IsNot Nothing Then Return containerItem

        For Each childItem In parentControl.Items
            Dim childParent = TryCast(parentControl.ItemContainerGenerator.ContainerFromItem(childItem), TreeViewItem)
            Dim found = FindTreeViewItem(childParent, item)
            If found IsNot Nothing Then Return found
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks up the visual tree from start, including start itself, and returns the first element
    ''' of type T.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(start As DependencyObject) As T
        Dim current = start
        Do While current IsNot Nothing
            Dim result = TryCast(current, T)
            If result IsNot Nothing Then Return result
            current = VisualTreeHelper.GetParent(current)
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a relative path under the content root and rejects anything that leaves it, such as
    ''' "../x" or a rooted path. The prefix ends with a separator so a sibling like "content2" does
    ''' not pass as inside "content".
    ''' </summary>
    Private Function GetContentPath(relativePath As String) As String
        Dim resolvedPath = Path.GetFullPath(Path.Combine(_contentRoot, If(relativePath, String.Empty)))
        Dim contentRoot = Path.GetFullPath(_contentRoot)
        Dim rootPrefix = contentRoot.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not resolvedPath.Equals(contentRoot, StringComparison.OrdinalIgnoreCase) AndAlso
           Not resolvedPath.StartsWith(rootPrefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Content path is outside the workspace.")
        End If

        Return resolvedPath
    End Function

    Private Sub AddDependency(target As System.Collections.ObjectModel.ObservableCollection(Of LocalDependencyRow), opposite As System.Collections.ObjectModel.ObservableCollection(Of LocalDependencyRow), dependencyProductBox As ComboBox, dependencyVersionBox As ComboBox, listName As String)
        Dim product = GetComboText(dependencyProductBox)
        Dim version = GetComboText(dependencyVersionBox)
        If String.IsNullOrWhiteSpace(product) OrElse String.IsNullOrWhiteSpace(version) Then
            StatusText.Text = "Choose a dependency product and version."
            Return
        End If
        ' A product and version pair may appear only once across both the install-before and
        ' install-after lists.
        If target.Any(Function(row) row.Product.Equals(product, StringComparison.OrdinalIgnoreCase) AndAlso row.Version.Equals(version, StringComparison.OrdinalIgnoreCase)) OrElse
           opposite.Any(Function(row) row.Product.Equals(product, StringComparison.OrdinalIgnoreCase) AndAlso row.Version.Equals(version, StringComparison.OrdinalIgnoreCase)) Then
            StatusText.Text = "That dependency already exists."
            Return
        End If
        ' Appending at Count + 1 keeps the 1..n numbering.
        target.Add(New LocalDependencyRow With {.Order = target.Count + 1, .Product = product, .Version = version})
        MarkDirty()
        StatusText.Text = $"{listName} dependency added."
    End Sub

    Private Sub RemoveSelectedDependency(dependencyListBox As ListBox, target As System.Collections.ObjectModel.ObservableCollection(Of LocalDependencyRow))
        Dim selected = TryCast(dependencyListBox.SelectedItem, LocalDependencyRow)
        If selected Is Nothing Then Return
        target.Remove(selected)
        ' Renumbering closes the gap; for example, removing order 2 of 3 leaves orders 1 and 2.
        RenumberDependencies(target)
        MarkDirty()
        StatusText.Text = "Dependency removed."
    End Sub

    Private Sub PopulateDependencyVersions(dependencyProductBox As ComboBox, dependencyVersionBox As ComboBox)
        Dim product = GetComboText(dependencyProductBox)
        Dim versions As List(Of String) = Nothing
        If String.IsNullOrWhiteSpace(product) OrElse Not _packageVersionsByProduct.TryGetValue(product, versions) Then
            dependencyVersionBox.ItemsSource = Nothing
            Return
        End If

        ' The first known version is selected by default. An unknown product clears the version
        ' choices.
        dependencyVersionBox.ItemsSource = versions
        If versions.Count > 0 Then
            dependencyVersionBox.SelectedIndex = 0
        End If
    End Sub

    Private Shared Function GetComboText(sourceComboBox As ComboBox) As String
        Dim selected = TryCast(sourceComboBox.SelectedItem, String)
        If Not String.IsNullOrWhiteSpace(selected) Then Return selected.Trim()
        ' When nothing is selected, falls back to the text typed in an editable combo box.
        Return If(sourceComboBox.Text, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Writes order from enumeration position, so the output is 1..n even if a row's Order field
    ''' differs.
    ''' </summary>
    Private Shared Function BuildDependencyArray(items As IEnumerable(Of LocalDependencyRow)) As JsonArray
        Dim dependencyArray As New JsonArray
        Dim order = 1
        For Each item In items
            dependencyArray.Add(New JsonObject From {
                {"order", order},
                {"product", item.Product},
                {"version", item.Version}
            })
            order += 1
        Next
        Return dependencyArray
    End Function

    Private Shared Function ValidateDependencies(items As System.Collections.ObjectModel.ObservableCollection(Of LocalDependencyRow), listName As String) As String
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To items.Count - 1
            Dim item = items(i)
            ' Orders must be exactly 1..n in list order.
            If item.Order <> i + 1 Then Return $"{listName} dependency order is invalid."
            If String.IsNullOrWhiteSpace(item.Product) OrElse String.IsNullOrWhiteSpace(item.Version) Then Return $"{listName} has a dependency without product/version."
            ' Chr(0) separates product and version, so "ab"+"c" and "a"+"bc" do not produce the
            ' same key.
            If Not seen.Add($"{item.Product}{Chr(0)}{item.Version}") Then Return $"{listName} has a duplicate dependency."
        Next
        Return String.Empty
    End Function

    Private Shared Sub RenumberDependencies(items As System.Collections.ObjectModel.ObservableCollection(Of LocalDependencyRow))
        For i = 0 To items.Count - 1
            items(i).Order = i + 1
        Next
    End Sub

End Class
End Namespace
