' Manages the package editor's content panel: renaming, opening and selecting items under the
' draft's content root, and deriving the package type, architecture and msiexec commands from the
' files found there. RefreshContentRows rebuilds the tree from disk, then rescans the MSI and MSIX
' file lists, and only then runs the two inference steps, because both read those lists and that
' folder. Inference and helper updates write combo boxes and text boxes while one of the flags
' _isInferringPackageType, _isApplyingArchitectureInference or _isUpdatingMsiHelper is raised, and
' each flag is reset in a Finally block. Tree selection keeps _selectedContentFolderRelativePath
' in forward-slash form, and closing the window asks to save a dirty draft before the content
' watcher is disposed.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Imports Alverix.Studio.CloudAPI
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Integration
Imports Alverix.Studio.Services

Namespace Shell

''' <summary>
''' Interaction logic for PackageEditorWindow.xaml
''' </summary>
Partial Public Class PackageEditorWindow
    Inherits System.Windows.Window


#Region "Content list functions"

    ''' <summary>
    ''' Renames the selected file or folder inside its current parent folder. The root row is
    ''' refused. A blank result from the prompt ends the method without a message, and a name that
    ''' already exists as either a file or a folder is refused rather than passed to Move.
    ''' </summary>
    Private Sub RenameContentButton_Click(sender As Object, e As RoutedEventArgs)

        Dim selectedItem = GetSelectedContentRow()

        If selectedItem IsNot Nothing Then
            If selectedItem.IsRoot Then
                StatusText.Text = "Package Root cannot be renamed."
                Return
            End If

            ' If() turns a Nothing prompt result into an empty string, so Trim and the blank check
            ' below never receive Nothing.
            Dim newName = If(AlverixDialogService.PromptText(Me, "Rename Content", "New name:", selectedItem.Name),
                             String.Empty).Trim()

            If String.IsNullOrWhiteSpace(newName) Then
                Return
            End If

            ' Path separators are among the invalid file name characters, so a name such as
            ' "sub\app.msi" is rejected instead of moving the item into another folder.
            If newName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                StatusText.Text = "Enter a valid file or folder name."
                Return
            End If

            Dim sourcePath = GetContentPath(selectedItem.RelativePath)
            Dim targetPath = Path.Combine(Path.GetDirectoryName(sourcePath), newName)

            If File.Exists(targetPath) OrElse Directory.Exists(targetPath) Then
                StatusText.Text = "A content item with that name already exists."
                Return
            End If

            ' When the source exists as neither a folder nor a file, nothing moves, but the tree
            ' is still rebuilt from disk.
            If Directory.Exists(sourcePath) Then
                Directory.Move(sourcePath, targetPath)
            ElseIf File.Exists(sourcePath) Then
                File.Move(sourcePath, targetPath)
            End If

            RefreshContentRows()
            MarkDirty()
            StatusText.Text = "Content item renamed."
            Return
        End If

    End Sub

    ''' <summary>
    ''' The folder is created first so the shell always has an existing target. UseShellExecute
    ''' makes the folder open in the system's file browser rather than being run as a program.
    ''' </summary>
    Private Sub OpenContentFolderButton_Click(sender As Object, e As RoutedEventArgs)

        Dim folder = GetSelectedContentFolderPath()
        Directory.CreateDirectory(folder)
        Process.Start(New ProcessStartInfo() With {.FileName = folder, .UseShellExecute = True})

    End Sub

    ''' <summary>
    ''' The row under the mouse is selected before the enable states are computed, so Rename and
    ''' Delete reflect the row that was right-clicked. Both stay disabled when nothing or only the
    ''' Package Root is selected.
    ''' </summary>
    Private Sub ContentTreeContextMenu_Opened(sender As Object, e As RoutedEventArgs)

        SelectContentRowFromContextMenu(sender)
        UpdateContentActionStates()

        Dim selectedRow = GetSelectedContentRow()
        Dim canModifySelection As Boolean = selectedRow IsNot Nothing AndAlso Not selectedRow.IsRoot

        If ContentContextRenameMenuItem IsNot Nothing Then
            ContentContextRenameMenuItem.IsEnabled = canModifySelection
        End If

        If ContentContextDeleteMenuItem IsNot Nothing Then
            ContentContextDeleteMenuItem.IsEnabled = canModifySelection
        End If

    End Sub

    ''' <summary>
    ''' The context-menu handlers below forward to the matching toolbar handlers, passing the menu
    ''' item as the sender, so both entry points share one implementation.
    ''' </summary>
    Private Sub ContentContextAddFiles_Click(sender As Object, e As RoutedEventArgs)

        AddFilesButton_Click(sender, e)

    End Sub

    Private Sub ContentContextNewFolder_Click(sender As Object, e As RoutedEventArgs)

        AddFolderButton_Click(sender, e)

    End Sub

    Private Sub ContentContextRename_Click(sender As Object, e As RoutedEventArgs)

        RenameContentButton_Click(sender, e)

    End Sub

    Private Sub ContentContextDelete_Click(sender As Object, e As RoutedEventArgs)

        RemoveContentButton_Click(sender, e)

    End Sub

    Private Sub ContentContextOpenFolder_Click(sender As Object, e As RoutedEventArgs)

        OpenContentFolderButton_Click(sender, e)

    End Sub

    Private Sub RefreshContentButton_Click(sender As Object, e As RoutedEventArgs)

        RefreshContentRows()
        StatusText.Text = "Content list refreshed."

    End Sub

    ''' <summary>
    ''' The status text is replaced only when SaveDraft returns True.
    ''' </summary>
    Private Sub SaveWorkspaceButton_Click(sender As Object, e As RoutedEventArgs)

        If SaveDraft(True) Then
            StatusText.Text = "Draft saved."
        End If

    End Sub

    ''' <summary>
    ''' Builds a themed modal confirmation in code and returns True only when Overwrite is chosen.
    ''' Enter triggers Overwrite (IsDefault) and Escape triggers Cancel (IsCancel).
    ''' </summary>
    Private Function ConfirmPackageOverwrite(product As String, version As String) As Boolean

        Dim dialog As New Window With {
            .Title = "Overwrite Server Package",
            .Owner = Me,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .ResizeMode = ResizeMode.NoResize,
            .SizeToContent = SizeToContent.WidthAndHeight,
            .ShowInTaskbar = False,
            .Background = If(TryCast(TryFindResource("WindowBackgroundBrush"), Brush), Background)
        }
        ' TryFindResource returns Nothing for a missing key, and TryCast returns Nothing for a
        ' non-Brush value. Either case falls back to white text, as the background above falls
        ' back to this window's own Background.
        Dim primaryTextBrush As Brush = If(TryCast(TryFindResource("PrimaryTextBrush"), Brush),
                                           Brushes.White)

        Dim root As New Grid() With {
            .Margin = New Thickness(20),
            .MinWidth = 460,
            .MaxWidth = 560
        }
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim messageText As New TextBlock() With {
            .Text = $"Product '{product}' version '{version}' already exists on the Server. " &
                     "Overwriting it will replace the package content and metadata for that version. " &
                     "Devices that already cached or installed the old package may still have that old content locally. " &
                     "Do you want to overwrite the Server package version?",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 18),
            .Foreground = primaryTextBrush
        }
        Grid.SetRow(messageText, 0)
        root.Children.Add(messageText)

        Dim buttons As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }

        Dim overwriteButton As New Button() With {
            .Content = "Overwrite",
            .MinWidth = 96,
            .Margin = New Thickness(0, 0, 8, 0),
            .IsDefault = True
        }
        Dim cancelButton As New Button() With {
            .Content = "Cancel",
            .MinWidth = 96,
            .IsCancel = True
        }

        ' Setting DialogResult closes the modal window, and ShowDialog then returns that value.
        AddHandler overwriteButton.Click, Sub(buttonSender, buttonArgs) dialog.DialogResult = True
        AddHandler cancelButton.Click, Sub(buttonSender, buttonArgs) dialog.DialogResult = False

        buttons.Children.Add(overwriteButton)
        buttons.Children.Add(cancelButton)
        Grid.SetRow(buttons, 1)
        root.Children.Add(buttons)

        dialog.Content = root
        NativeWindowChromeThemeService.Attach(dialog)

        ' Closing through the title bar sets no DialogResult, so ShowDialog returns Nothing, which
        ' GetValueOrDefault treats as a refusal.
        Return dialog.ShowDialog().GetValueOrDefault(False)

    End Function

    Private Sub OpenDraftFolderButton_Click(sender As Object, e As RoutedEventArgs)

        ' Creates the content root before opening it, so a draft that has no content yet still
        ' opens an empty folder.
        Directory.CreateDirectory(_contentRoot)
        Process.Start(New ProcessStartInfo() With {.FileName = _contentRoot, .UseShellExecute = True})

    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)

        Close()

    End Sub

    ''' <summary>
    ''' WPF does not select a TreeViewItem on a right click by itself. Selecting it on the preview
    ''' press makes context-menu commands act on the row that was clicked.
    ''' </summary>
    Private Sub ContentTreeItem_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        If TypeOf sender Is TreeViewItem Then
            SelectContentTreeItem(DirectCast(sender, TreeViewItem))
        End If

    End Sub

    ''' <summary>
    ''' Walks up from the element actually hit, such as text inside a row template, to its
    ''' TreeViewItem. A click on empty tree space finds no item and leaves the selection unchanged.
    ''' </summary>
    Private Sub ContentTree_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Dim treeItem = FindVisualParent(Of TreeViewItem)(TryCast(e.OriginalSource, DependencyObject))

        If treeItem IsNot Nothing Then
            SelectContentTreeItem(treeItem)
        End If

    End Sub

    ''' <summary>
    ''' Fallback used when the menu opens: it selects whichever row lies under the mouse pointer at
    ''' that moment. It acts only for menus placed on a TreeView and does nothing when the pointer
    ''' is not over a row.
    ''' </summary>
    Private Sub SelectContentRowFromContextMenu(sender As Object)

        Dim menu = TryCast(sender, ContextMenu)

        If menu Is Nothing OrElse Not TypeOf menu.PlacementTarget Is TreeView Then
            Return
        End If

        Dim treeItem = FindVisualParent(Of TreeViewItem)(TryCast(Mouse.DirectlyOver, DependencyObject))

        If treeItem IsNot Nothing Then
            treeItem.Focus()
            treeItem.IsSelected = True
        End If

    End Sub

    Private Shared Sub SelectContentTreeItem(item As TreeViewItem)

        If item IsNot Nothing Then
            item.Focus()
            item.IsSelected = True
        End If

    End Sub

    ''' <summary>
    ''' Records the folder that the current selection belongs to, with an empty string meaning the
    ''' content root. A folder row records its own path, and a file row records its parent, for
    ''' example "tools/setup/app.msi" gives "tools/setup".
    ''' </summary>
    Private Sub ContentTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))

        Dim selectedItem = GetSelectedContentRow()

        If selectedItem Is Nothing Then
            _selectedContentFolderRelativePath = String.Empty
            StatusText.Text = "Content root selected."
        ElseIf selectedItem.IsRoot Then
            _selectedContentFolderRelativePath = String.Empty
            StatusText.Text = "Package Root selected."
        ElseIf selectedItem.IsDirectory Then
            _selectedContentFolderRelativePath = selectedItem.RelativePath
            StatusText.Text = $"Selected folder: {selectedItem.RelativePath}"
        Else
            ' Slashes are converted to the native separator for GetDirectoryName and back to "/"
            ' afterwards. A root-level file such as "readme.txt" yields an empty directory name,
            ' which becomes String.Empty.
            _selectedContentFolderRelativePath = Path.GetDirectoryName(selectedItem.RelativePath.Replace("/"c, Path.DirectorySeparatorChar))
            If String.IsNullOrWhiteSpace(_selectedContentFolderRelativePath) Then
                _selectedContentFolderRelativePath = String.Empty
            Else
                _selectedContentFolderRelativePath = _selectedContentFolderRelativePath.Replace("\"c, "/"c)
            End If

            StatusText.Text = $"Selected file: {selectedItem.RelativePath}"
        End If

        UpdateContentActionStates()

    End Sub

    ''' <summary>
    ''' An event that is already handled is left alone. Otherwise it is marked handled and passed to
    ''' PackageEditorUtilities.ForwardMouseWheelToParent.
    ''' </summary>
    Private Sub EditorListBox_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)

        If e.Handled Then
            Return
        End If

        e.Handled = True
        PackageEditorUtilities.ForwardMouseWheelToParent(sender, e)

    End Sub

    ''' <summary>
    ''' For a dirty draft, Cancel keeps the window open and No closes without saving. Yes saves
    ''' first and keeps the window open if SaveDraft fails, so unsaved edits are not lost.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)

        If _isDirty Then
            Dim result = AlverixDialogService.ShowMessage(
                Me,
                "Package Editor",
                "Save changes to this draft package before closing?",
                AlverixDialogIcon.Warning,
                AlverixDialogButtons.YesNoCancel,
                "",
                "")

            If result = AlverixDialogResult.Cancel Then
                e.Cancel = True
                Return
            End If

            If result = AlverixDialogResult.Yes AndAlso Not SaveDraft(True) Then
                e.Cancel = True
                Return
            End If
        End If

        ' The watcher is disposed only on the paths that did not cancel closing above.
        DisposeContentWatcher()
        MyBase.OnClosing(e)

    End Sub

    ''' <summary>
    ''' Rebuilds the tree from disk and restores a selection afterwards. A pending path takes
    ''' priority over the current selection, and both are read before the rows are cleared, since
    ''' clearing discards the selected row.
    ''' </summary>
    Private Sub RefreshContentRows()

        Dim selectedRelativePath = If(Not String.IsNullOrWhiteSpace(_pendingSelectContentRelativePath),
                                      _pendingSelectContentRelativePath,
                                      GetSelectedContentRelativePath())
        _contentRows.Clear()
        ' Ensures the root exists so enumeration does not throw on a draft that has no content
        ' folder yet.
        Directory.CreateDirectory(_contentRoot)

        Dim rootRow = ContentFileRow.CreateRoot()

        ' Only the top level is enumerated here. Folders are added before files, and each group is
        ' sorted case-insensitively by path.
        For Each directoryPath In Directory.EnumerateDirectories(_contentRoot).OrderBy(Function(candidatePath) candidatePath, StringComparer.OrdinalIgnoreCase)
            rootRow.Children.Add(ContentFileRow.FromPath(_contentRoot, directoryPath, True, 1))
        Next

        For Each filePath In Directory.EnumerateFiles(_contentRoot).OrderBy(Function(candidatePath) candidatePath, StringComparer.OrdinalIgnoreCase)
            rootRow.Children.Add(ContentFileRow.FromPath(_contentRoot, filePath, False, 1))
        Next

        _contentRows.Add(rootRow)
        ' The file lists are refreshed before inference, because InferPackageTypeFromContentFiles
        ' reads their counts.
        RefreshMsiContentFiles()
        RefreshMsixContentFiles()
        InferPackageTypeFromContentFiles()
        InferArchitectureFromContentFiles()

        ContentEmptyText.Visibility = If(Not rootRow.Children.Any(), Visibility.Visible, Visibility.Collapsed)

        ' Reselection is posted at Background priority, which the dispatcher runs after layout and
        ' rendering, so the rebuilt rows exist when SelectContentRow searches for them. A blank
        ' path is passed on as an empty string.
        If String.IsNullOrWhiteSpace(selectedRelativePath) Then
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  SelectContentRow(String.Empty)
                                              End Sub), DispatcherPriority.Background)
        Else
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  SelectContentRow(selectedRelativePath)
                                              End Sub), DispatcherPriority.Background)
        End If

    End Sub

    ''' <summary>
    ''' Picks a package type only for new drafts, outside initialization, and when the user has not
    ''' chosen one. The priority is: client upgrade (the helper check is true and there is at least
    ''' one MSI), then "msix", then "msi", then "command". For example, a folder with app.msi and
    ''' app.msix gives "msix", and an empty folder gives "command".
    ''' </summary>
    Private Sub InferPackageTypeFromContentFiles()

        If _isInitializing OrElse _packageTypeUserSet OrElse Not _isNewDraft OrElse PackageTypeBox Is Nothing Then
            Return
        End If

        Dim inferredType As String = String.Empty
        If HasClientUpgradeHelperContentFile() AndAlso _msiContentFiles.Count > 0 Then
            inferredType = "alverixClientUpgrade"
        ElseIf _msixContentFiles.Count > 0 Then
            inferredType = "msix"
        ElseIf _msiContentFiles.Count > 0 Then
            inferredType = "msi"
        Else
            inferredType = "command"
        End If

        ' Returns early when the combo already carries the inferred tag, so the helper defaults
        ' below run only on an actual type change.
        If String.IsNullOrWhiteSpace(inferredType) OrElse
            String.Equals(GetSelectedComboTag(PackageTypeBox), inferredType, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' The flag marks this selection change as inferred rather than chosen by the user, and
        ' Finally clears it even if setting the tag throws.
        _isInferringPackageType = True
        Try
            PackageEditorUtilities.SetComboSelectedTag(PackageTypeBox, inferredType)
        Finally
            _isInferringPackageType = False
        End Try

        ' An MSI file is selected before the commands are generated, because BuildMsiCommand reads
        ' MsiFileBox.SelectedItem. Commands are regenerated with updateStatus False, so no status
        ' message is shown.
        If String.Equals(inferredType, "msi", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(inferredType, "alverixClientUpgrade", StringComparison.OrdinalIgnoreCase) Then
            EnsureMsiFileSelectedFromContent()
            EnsureMsiExpectedExitCodeDefaults()
            TryApplyMsiGeneratedCommands(updateStatus:=False)
            TryAutoFillMsiPackageMetadata()
        ElseIf String.Equals(inferredType, "msix", StringComparison.OrdinalIgnoreCase) Then
            EnsureMsixFileSelectedFromContent()
            EnsureMsixExpectedExitCodeDefaults()
            TryAutoFillMsixProvisionedPackageName()
            TryApplyMsixGeneratedCommands(False)
        End If

    End Sub

    ''' <summary>
    ''' Moves a blank or stale MSI selection to the first listed file, so with two MSIs and nothing
    ''' selected, the alphabetically first is used. An empty list leaves the box unchanged, and the
    ''' method does nothing outside MSI or client-upgrade mode.
    ''' </summary>
    Private Sub EnsureMsiFileSelectedFromContent()

        If Not UsesMsiHelperMode() OrElse MsiFileBox Is Nothing Then
            Return
        End If

        Dim selectedFile = TryCast(MsiFileBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedFile) OrElse Not _msiContentFiles.Contains(selectedFile) Then
            If _msiContentFiles.Count > 0 Then
                MsiFileBox.SelectedIndex = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' The MSIX counterpart: a blank or stale selection moves to the first MSIX entry, and an empty
    ''' list leaves the box unchanged.
    ''' </summary>
    Private Sub EnsureMsixFileSelectedFromContent()

        If Not IsMsixMode() OrElse MsixFileBox Is Nothing Then
            Return
        End If

        Dim selectedFile = TryCast(MsixFileBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedFile) OrElse Not _msixContentFiles.Contains(selectedFile) Then
            If _msixContentFiles.Count > 0 Then
                MsixFileBox.SelectedIndex = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Guesses architecture from whole-word tokens in installer file names at every depth. Finding
    ''' both "x64" and "x86"/"x32" gives "any", only the first gives "x64", and only the second
    ''' gives "x86". Unlike type inference, this is not limited to new drafts. When no token is
    ''' found, the combo is left unchanged.
    ''' </summary>
    Private Sub InferArchitectureFromContentFiles()

        If _isInitializing OrElse _architectureUserSet OrElse ArchitectureBox Is Nothing OrElse Not Directory.Exists(_contentRoot) Then
            Return
        End If

        Dim has64BitInstaller As Boolean = False
        Dim has32BitInstaller As Boolean = False

        ' Inspect the full content subtree for installer files and infer obvious x64/x86 naming conventions
        For Each filePath In Directory.EnumerateFiles(_contentRoot, "*.*", SearchOption.AllDirectories)
            If Not IsInstallerContentFile(filePath) Then
                Continue For
            End If

            Dim fileNameWithoutExtension = Path.GetFileNameWithoutExtension(filePath)
            has64BitInstaller = has64BitInstaller OrElse HasArchitectureToken(fileNameWithoutExtension, "x64")
            has32BitInstaller = has32BitInstaller OrElse HasArchitectureToken(fileNameWithoutExtension, "x32") OrElse HasArchitectureToken(fileNameWithoutExtension, "x86")
        Next

        Dim inferredArchitecture As String = String.Empty
        If has64BitInstaller AndAlso has32BitInstaller Then
            inferredArchitecture = "any"
        ElseIf has64BitInstaller Then
            inferredArchitecture = "x64"
        ElseIf has32BitInstaller Then
            inferredArchitecture = "x86"
        End If

        If String.IsNullOrWhiteSpace(inferredArchitecture) OrElse
            String.Equals(GetSelectedComboTag(ArchitectureBox), inferredArchitecture, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        _isApplyingArchitectureInference = True
        Try
            PackageEditorUtilities.SetComboSelectedTag(ArchitectureBox, inferredArchitecture)
        Finally
            _isApplyingArchitectureInference = False
        End Try

    End Sub

    ''' <summary>
    ''' Nothing is treated as an empty path, so it has no extension. .exe and .msi are matched by
    ''' extension, and MSIX detection is delegated to PackageEditorUtilities.
    ''' </summary>
    Private Shared Function IsInstallerContentFile(filePath As String) As Boolean

        Dim extension = Path.GetExtension(If(filePath, String.Empty))
        Return String.Equals(extension, ".exe", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(extension, ".msi", StringComparison.OrdinalIgnoreCase) _
            OrElse PackageEditorUtilities.IsMsixPackageFile(filePath)

    End Function

    ''' <summary>
    ''' Matches token only where the characters on both sides are not letters or digits, or are the
    ''' ends of the name. So "setup_x64" and "x64" match, while "mix64" and "x64bit" do not. After a
    ''' rejected hit, the search resumes past it: in "ax64_x64", the hit at index 1 is rejected
    ''' because 'a' precedes it, and the hit at index 5 is accepted.
    ''' </summary>
    Private Shared Function HasArchitectureToken(fileName As String, token As String) As Boolean

        If String.IsNullOrWhiteSpace(fileName) OrElse String.IsNullOrWhiteSpace(token) Then
            Return False
        End If

        Dim start = fileName.IndexOf(token, StringComparison.OrdinalIgnoreCase)
        While start >= 0
            Dim hasValidBoundaryBefore = start = 0 OrElse Not Char.IsLetterOrDigit(fileName(start - 1))
            Dim endIndex = start + token.Length
            Dim hasValidBoundaryAfter = endIndex >= fileName.Length OrElse Not Char.IsLetterOrDigit(fileName(endIndex))

            If hasValidBoundaryBefore AndAlso hasValidBoundaryAfter Then
                Return True
            End If

            start = fileName.IndexOf(token, start + token.Length, StringComparison.OrdinalIgnoreCase)
        End While

        Return False

    End Function

    ''' <summary>
    ''' Lists every .msi at any depth as a root-relative path with "/" separators, sorted
    ''' case-insensitively. The previous selection, captured before the list is cleared, is kept if
    ''' it is still present. Otherwise a single remaining file is auto-selected, and with zero or
    ''' several files the selection is cleared.
    ''' </summary>
    Private Sub RefreshMsiContentFiles()

        Dim selectedFile = TryCast(MsiFileBox.SelectedItem, String)
        _msiContentFiles.Clear()

        If Directory.Exists(_contentRoot) Then
            For Each filePath In Directory.EnumerateFiles(_contentRoot, "*.msi", SearchOption.AllDirectories).
                                 OrderBy(Function(candidatePath) candidatePath, StringComparer.OrdinalIgnoreCase)
                _msiContentFiles.Add(Path.GetRelativePath(_contentRoot, filePath).Replace("\"c, "/"c))
            Next
        End If

        If Not String.IsNullOrWhiteSpace(selectedFile) AndAlso _msiContentFiles.Contains(selectedFile) Then
            MsiFileBox.SelectedItem = selectedFile
        ElseIf _msiContentFiles.Count = 1 Then
            MsiFileBox.SelectedIndex = 0
        Else
            MsiFileBox.SelectedIndex = -1
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the MSI list, but the candidates come from all files filtered by
    ''' PackageEditorUtilities.IsMsixPackageFile.
    ''' </summary>
    Private Sub RefreshMsixContentFiles()

        Dim selectedFile = TryCast(MsixFileBox.SelectedItem, String)
        _msixContentFiles.Clear()

        If Directory.Exists(_contentRoot) Then
            For Each filePath In Directory.EnumerateFiles(_contentRoot, "*.*", SearchOption.AllDirectories).
                                 Where(Function(candidatePath) PackageEditorUtilities.IsMsixPackageFile(candidatePath)).
                                 OrderBy(Function(candidatePath) candidatePath, StringComparer.OrdinalIgnoreCase)
                _msixContentFiles.Add(Path.GetRelativePath(_contentRoot, filePath).Replace("\"c, "/"c))
            Next
        End If

        If Not String.IsNullOrWhiteSpace(selectedFile) AndAlso _msixContentFiles.Contains(selectedFile) Then
            MsixFileBox.SelectedItem = selectedFile
        ElseIf _msixContentFiles.Count = 1 Then
            MsixFileBox.SelectedIndex = 0
        Else
            MsixFileBox.SelectedIndex = -1
        End If

    End Sub

    ''' <summary>
    ''' The MSI helper panel shows only for the "msi" tag, not for client upgrade. The command and
    ''' script fields hide for "msi" and "msix" but stay visible for "command" and client upgrade.
    ''' </summary>
    Private Sub UpdatePackageTypeModeVisibility()

        UsesMsiHelperMode()

        Dim msixMode = IsMsixMode()
        If MsiCommandHelperPanel IsNot Nothing Then
            MsiCommandHelperPanel.Visibility = If(IsMsiMode(), Visibility.Visible, Visibility.Collapsed)
        End If

        If MsixCommandHelperPanel IsNot Nothing Then
            MsixCommandHelperPanel.Visibility = If(msixMode, Visibility.Visible, Visibility.Collapsed)
        End If

        If CommandScriptFieldsPanel IsNot Nothing Then
            CommandScriptFieldsPanel.Visibility = If(IsMsiMode() OrElse msixMode, Visibility.Collapsed, Visibility.Visible)
        End If

    End Sub

    Private Function IsMsiMode() As Boolean

        Return String.Equals(GetSelectedComboTag(PackageTypeBox), "msi", StringComparison.OrdinalIgnoreCase)

    End Function

    Private Function IsClientUpgradeMode() As Boolean

        Return String.Equals(GetSelectedComboTag(PackageTypeBox), "alverixClientUpgrade", StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Client-upgrade packages share the MSI helper path: file selection, exit-code defaults and
    ''' command generation.
    ''' </summary>
    Private Function UsesMsiHelperMode() As Boolean

        Return IsMsiMode() OrElse IsClientUpgradeMode()

    End Function

    Private Function IsMsixMode() As Boolean

        Return String.Equals(GetSelectedComboTag(PackageTypeBox), "msix", StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Fills only blank exit-code boxes, so values the user typed are kept. The one exception is
    ''' client-upgrade mode, where the uninstall codes are always cleared, because that mode
    ''' generates no uninstall command.
    ''' </summary>
    Private Sub EnsureMsiExpectedExitCodeDefaults()

        If Not UsesMsiHelperMode() OrElse MsiInstallExitCodesBox Is Nothing Then
            Return
        End If

        _isUpdatingMsiHelper = True
        Try
            If String.IsNullOrWhiteSpace(MsiInstallExitCodesBox.Text) Then
                MsiInstallExitCodesBox.Text = "0, 3010"
            End If

            If IsClientUpgradeMode() AndAlso MsiUninstallExitCodesBox IsNot Nothing Then
                MsiUninstallExitCodesBox.Text = String.Empty
            ElseIf MsiUninstallExitCodesBox IsNot Nothing AndAlso String.IsNullOrWhiteSpace(MsiUninstallExitCodesBox.Text) Then
                MsiUninstallExitCodesBox.Text = "0, 3010, 1605"
            End If
        Finally
            _isUpdatingMsiHelper = False
        End Try

    End Sub

    ''' <summary>
    ''' Client-upgrade mode takes its install command from BuildClientUpgradeInstallCommand, with an
    ''' empty uninstall command. MSI mode builds "/i" with the install-only arguments and "/x"
    ''' without them. It fails without touching any field when the install command is blank, or in
    ''' MSI mode when the uninstall command is blank. On success it copies both commands and the
    ''' trimmed helper exit codes into the manifest fields.
    ''' </summary>
    Private Function TryApplyMsiGeneratedCommands(updateStatus As Boolean) As Boolean

        If Not UsesMsiHelperMode() Then
            Return False
        End If

        Dim installCommand As String = If(IsClientUpgradeMode(), BuildClientUpgradeInstallCommand(), BuildMsiCommand("/i", includeInstallOnlyArguments:=True))
        Dim uninstallCommand As String = If(IsClientUpgradeMode(), String.Empty, BuildMsiCommand("/x", includeInstallOnlyArguments:=False))

        If String.IsNullOrWhiteSpace(installCommand) OrElse (IsMsiMode() AndAlso String.IsNullOrWhiteSpace(uninstallCommand)) Then
            If updateStatus Then
                StatusText.Text = "Select an MSI content file to generate package commands."
            End If

            Return False
        End If

        _isUpdatingMsiHelper = True
        Try
            InstallCommandBox.Text = installCommand
            UninstallCommandBox.Text = uninstallCommand
            InstallExitCodesBox.Text = MsiInstallExitCodesBox.Text.Trim()
            UninstallExitCodesBox.Text = MsiUninstallExitCodesBox.Text.Trim()
        Finally
            _isUpdatingMsiHelper = False
        End Try

        If updateStatus Then
            StatusText.Text = If(IsClientUpgradeMode(),
                                 "Alverix Client upgrade command updated in the package manifest fields.",
                                 "MSI install and uninstall commands updated in the package manifest fields.")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns an empty string when the package type needs no MSI helper or when the commands were
    ''' generated. Otherwise it returns the message explaining why saving cannot continue. Defaults
    ''' are applied first, so blank exit-code boxes are filled before being copied.
    ''' </summary>
    Private Function EnsureMsiGeneratedCommandsForSave() As String

        If Not UsesMsiHelperMode() Then
            Return String.Empty
        End If

        EnsureMsiExpectedExitCodeDefaults()
        If TryApplyMsiGeneratedCommands(updateStatus:=False) Then
            Return String.Empty
        End If

        Return If(IsClientUpgradeMode(),
                  "Select an MSI content file and include Alverix.ClientUpgradeHelper.exe before saving a Alverix Client upgrade package.",
                  "Select an MSI content file before saving an MSI package.")

    End Function

    ''' <summary>
    ''' Returns an empty string when no MSI is selected. Example: with "setup/app.msi" selected, a
    ''' UI switch of "/qn" and additional arguments "A=1", "/i" gives msiexec.exe /i
    ''' "{PackageContent}\setup\app.msi" /qn /norestart A=1, followed by any property arguments.
    ''' "/x" stops after /norestart.
    ''' </summary>
    Private Function BuildMsiCommand(operationSwitch As String, includeInstallOnlyArguments As Boolean) As String

        Dim msiFile = TryCast(MsiFileBox.SelectedItem, String)

        If String.IsNullOrWhiteSpace(msiFile) Then
            Return String.Empty
        End If

        Dim targetPath = "{PackageContent}\" & msiFile.Replace("/"c, "\"c)
        Dim commandParts As New System.Text.StringBuilder()
        commandParts.Append("msiexec.exe ")
        commandParts.Append(operationSwitch)
        commandParts.Append(" """)
        commandParts.Append(targetPath)
        commandParts.Append(""""c)

        Dim uiSwitch = GetMsiUiModeSwitch()
        If Not String.IsNullOrWhiteSpace(uiSwitch) Then
            commandParts.Append(" "c)
            commandParts.Append(uiSwitch)
        End If

        commandParts.Append(" /norestart")

        ' If() guards against a Nothing Text value. The additional arguments and the property
        ' arguments below are appended only for install commands.
        Dim additionalArgs = (If(MsiAdditionalArgsBox.Text, String.Empty)).Trim()
        If includeInstallOnlyArguments AndAlso Not String.IsNullOrWhiteSpace(additionalArgs) Then
            commandParts.Append(" "c)
            commandParts.Append(additionalArgs)
        End If

        If includeInstallOnlyArguments Then
            ' Each argument produced from the properties box is appended with a single space
            ' before it, in the order returned.
            For Each propertyArgument In PackageEditorUtilities.BuildMsiPropertyArguments(MsiPropertiesBox.Text)
                commandParts.Append(" "c)
                commandParts.Append(propertyArgument)
            Next
        End If

        Return commandParts.ToString()

    End Function

#End Region

End Class

End Namespace
