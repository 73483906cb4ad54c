' Edits a package draft kept in a workspace folder whose "content" subfolder holds the package
' files. The constructor picks or creates the workspace, binds the observable collections to the
' lists, sets default combo selections, loads any saved manifest and only then clears
' `_isInitializing`. Selection and helper handlers check that flag and several guard flags, so
' only real user edits mark choices as user-set or re-run MSI and MSIX auto-fill and command
' generation. Content buttons create or delete folders and files on disk under the selected
' content folder and then rebuild the tree from disk.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Studio.Services
Imports NLog

Namespace Shell

Partial Public Class PackageEditorWindow
    Inherits Window

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
    Private ReadOnly _adminConnection As StudioAdminConnection
    Private ReadOnly _uploadService As StudioUploadService
    Private ReadOnly _cancellationToken As CancellationToken
    ''' <summary>
    ''' Either the caller's draft folder made absolute, or a new root from `PackageDraftStore`. It
    ''' is fixed for the window's lifetime.
    ''' </summary>
    Private ReadOnly _workspaceRoot As String
    Private ReadOnly _contentRoot As String
    Private ReadOnly _contentRows As New ObservableCollection(Of ContentFileRow)()
    Private ReadOnly _msiContentFiles As New ObservableCollection(Of String)()
    Private ReadOnly _msixContentFiles As New ObservableCollection(Of String)()
    Private ReadOnly _detectionRules As New ObservableCollection(Of LocalDetectionRuleRow)()
    Private ReadOnly _installBeforeDependencies As New ObservableCollection(Of LocalDependencyRow)()
    Private ReadOnly _installAfterDependencies As New ObservableCollection(Of LocalDependencyRow)()
    ''' <summary>
    ''' Keys are compared case-insensitively, so product names that differ only by case share one
    ''' version list.
    ''' </summary>
    Private ReadOnly _packageVersionsByProduct As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Its Tick is wired to `ContentRefreshTimer_Tick` in the constructor. Each tick comes 300 ms
    ''' after the timer starts.
    ''' </summary>
    Private ReadOnly _contentRefreshTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(300)}
    Private _contentWatcher As FileSystemWatcher
    ''' <summary>
    ''' An empty string stands for no selection here and in the pending-select field below.
    ''' </summary>
    Private _selectedContentFolderRelativePath As String = String.Empty
    Private _pendingSelectContentRelativePath As String = String.Empty
    Private _isDirty As Boolean
    ''' <summary>
    ''' Stays True until the constructor has set defaults and loaded the manifest. While it is True,
    ''' handlers do not record user choices or run MSI/MSIX auto-fill.
    ''' </summary>
    Private _isInitializing As Boolean = True
    Private _isUpdatingMsiHelper As Boolean
    Private _isUpdatingMsixHelper As Boolean
    Private _isInferringPackageType As Boolean
    ''' <summary>
    ''' Set only when the user changes the package type after initialization, never by inference.
    ''' </summary>
    Private _packageTypeUserSet As Boolean
    Private _isApplyingArchitectureInference As Boolean
    Private _architectureUserSet As Boolean
    ''' <summary>
    ''' Cleared whenever the user types in the provisioned package name box.
    ''' </summary>
    Private _msixProvisionedPackageNameAutoFilled As Boolean
    Private _lastMsixProvisionedPackageAutoFillKey As String = String.Empty
    ''' <summary>
    ''' True when the workspace had no package.json at construction. It picks the window title.
    ''' </summary>
    Private _isNewDraft As Boolean

    Public Event PackagePublished As EventHandler(Of PackagePublishedEventArgs)
    Public Event DraftSaved As EventHandler(Of PackageDraftSavedEventArgs)

    Public Sub New(adminConnection As StudioAdminConnection, uploadService As StudioUploadService, cancellationToken As CancellationToken, Optional draftRoot As String = Nothing)
        InitializeComponent()
        NativeWindowChromeThemeService.Attach(Me)
        _adminConnection = adminConnection
        _uploadService = uploadService
        _cancellationToken = cancellationToken
        ' Null or whitespace `draftRoot` starts a fresh draft. `GetFullPath` resolves a relative
        ' path against the current directory.
        _workspaceRoot = If(String.IsNullOrWhiteSpace(draftRoot), CreateWorkspaceRoot(), System.IO.Path.GetFullPath(draftRoot))
        _contentRoot = IO.Path.Combine(_workspaceRoot, "content")
        ' Checked before any directory is created, so only an existing manifest makes this an edit
        ' of a saved package.
        _isNewDraft = Not File.Exists(IO.Path.Combine(_workspaceRoot, "package.json"))
        ' Also creates the workspace folder if needed. It does nothing when the folders already
        ' exist.
        Directory.CreateDirectory(_contentRoot)
        UpdateWindowTitle()
        ApplyDebugOnlySectionVisibility()
        ContentTree.ItemsSource = _contentRows
        MsiFileBox.ItemsSource = _msiContentFiles
        MsixFileBox.ItemsSource = _msixContentFiles
        DetectionRulesList.ItemsSource = _detectionRules
        InstallBeforeList.ItemsSource = _installBeforeDependencies
        InstallAfterList.ItemsSource = _installAfterDependencies
        AddHandler _contentRefreshTimer.Tick, AddressOf ContentRefreshTimer_Tick
        ' Defaults are set before `LoadDraftManifestIfPresent`, so values from a saved manifest
        ' replace them. The flag is still True here, so these selections are not taken as user
        ' choices.
        PackageEditorUtilities.SetComboSelectedTag(PackageTypeBox, "command")
        PackageEditorUtilities.SetComboSelectedTag(ArchitectureBox, "any")
        PackageEditorUtilities.SetComboSelectedTag(RebootBehaviourBox, "none")
        PackageEditorUtilities.SetComboSelectedTag(RebootWhenBox, "waitForNextBoot")
        PackageEditorUtilities.SetComboSelectedTag(DetectionOperatorBox, "and")
        PackageEditorUtilities.SetComboSelectedTag(DetectionRuleTypeBox, "fileExists")
        PackageEditorUtilities.SetComboSelectedTag(MsiUiModeBox, "qn")
        MsixSkipLicenseBox.IsChecked = True
        StatusText.Text = "Draft package ready."
        LoadDraftManifestIfPresent()
        RefreshContentRows()
        InitializeContentWatcher()
        LoadDependencyChoicesAsync()
        ' Cleared only after loading, so the action-state and visibility updates below see the
        ' final loaded values.
        _isInitializing = False
        UpdateEditorActionStates()
        UpdatePackageTypeModeVisibility()
    End Sub

    Private Sub ApplyDebugOnlySectionVisibility()
        PackageDetectionDependenciesPanel.Visibility = Visibility.Collapsed
    End Sub

    Private Sub UpdateWindowTitle()
        Title = If(_isNewDraft, "Package Editor - New Package", "Package Editor - Edit Package")
    End Sub

    Private Shared Function CreateWorkspaceRoot() As String
        Return PackageDraftStore.CreateDraftRoot()
    End Function

    Private Sub Metadata_Changed(sender As Object, e As RoutedEventArgs)
        MarkDirty()
    End Sub

    ''' <summary>
    ''' Any architecture change first goes through `Metadata_Changed`. Only changes made outside
    ''' initialization and inference count as user-set.
    ''' </summary>
    Private Sub ArchitectureBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Metadata_Changed(sender, e)
        If Not _isInitializing AndAlso Not _isApplyingArchitectureInference Then
            _architectureUserSet = True
        End If
        ' In MSIX mode, refreshes the provisioned name and commands unless code is already
        ' updating the MSIX helper fields. It marks dirty only when command generation reports a
        ' change.
        If Not _isInitializing AndAlso Not _isUpdatingMsixHelper AndAlso IsMsixMode() Then
            TryAutoFillMsixProvisionedPackageName()
            If TryApplyMsixGeneratedCommands(False) Then
                MarkDirty()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Visibility and exit-code defaults are refreshed even during initialization. Content file
    ''' selection, architecture inference and command generation wait until the window is built.
    ''' </summary>
    Private Sub PackageTypeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Metadata_Changed(sender, e)
        If Not _isInitializing AndAlso Not _isInferringPackageType Then
            _packageTypeUserSet = True
        End If
        UpdatePackageTypeModeVisibility()
        EnsureMsiExpectedExitCodeDefaults()
        EnsureMsixExpectedExitCodeDefaults()
        If Not _isInitializing Then
            EnsureMsiFileSelectedFromContent()
            EnsureMsixFileSelectedFromContent()
            InferArchitectureFromContentFiles()
            If UsesMsiHelperMode() Then
                TryAutoFillMsiPackageMetadata()
                If TryApplyMsiGeneratedCommands(False) Then
                    MarkDirty()
                End If
            End If
            If IsMsixMode() Then
                TryAutoFillMsixProvisionedPackageName()
                If TryApplyMsixGeneratedCommands(False) Then
                    MarkDirty()
                End If
            End If
        End If
    End Sub

    Private Sub MsiHelper_Changed(sender As Object, e As RoutedEventArgs)
        ' Passing True here, unlike the selection handlers' False, is how helper-field edits
        ' request command regeneration. Code-driven helper updates are ignored through
        ' `_isUpdatingMsiHelper`.
        If Not _isInitializing AndAlso Not _isUpdatingMsiHelper AndAlso UsesMsiHelperMode() Then
            EnsureMsiExpectedExitCodeDefaults()
            TryAutoFillMsiPackageMetadata()
            If TryApplyMsiGeneratedCommands(True) Then
                MarkDirty()
            End If
        End If
    End Sub

    Private Sub MsixHelper_Changed(sender As Object, e As RoutedEventArgs)
        If Not _isInitializing AndAlso Not _isUpdatingMsixHelper AndAlso IsMsixMode() Then
            EnsureMsixExpectedExitCodeDefaults()
            TryAutoFillMsixProvisionedPackageName()
            If TryApplyMsixGeneratedCommands(True) Then
                MarkDirty()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A user edit stops the name counting as auto-filled, then runs the same refresh as other MSIX
    ''' helper edits.
    ''' </summary>
    Private Sub MsixProvisionedPackageNameBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not _isInitializing AndAlso Not _isUpdatingMsixHelper Then
            _msixProvisionedPackageNameAutoFilled = False
            MsixHelper_Changed(sender, e)
        End If
    End Sub

    Private Sub DetectionRuleTypeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The tag is lowercased before matching, so "registryValueEquals" selects the "path|value
        ' name|expected value" hint. Unknown or empty tags get the generic message.
        Select Case GetSelectedComboTag(DetectionRuleTypeBox).ToLowerInvariant()
            Case "filechecksum"
                StatusText.Text = "Enter checksum rule as relative path|SHA256 hash."
            Case "registryvalueexists"
                StatusText.Text = "Enter registry value rule as path|value name."
            Case "registryvalueequals"
                StatusText.Text = "Enter registry value rule as path|value name|expected value."
            Case Else
                StatusText.Text = "Enter the detection value for the selected rule type."
        End Select
    End Sub

    Private Sub AddDetectionRuleButton_Click(sender As Object, e As RoutedEventArgs)
        ' The value is trimmed before validation. `Validate` returns a non-blank message when the
        ' rule is rejected.
        Dim rule As New LocalDetectionRuleRow() With {.RuleType = GetSelectedComboTag(DetectionRuleTypeBox), .Value = DetectionValueBox.Text.Trim()}
        Dim validationError As String = rule.Validate()
        If Not String.IsNullOrWhiteSpace(validationError) Then
            StatusText.Text = validationError
            ' On failure the rule is not added and the value box keeps its text for correction.
            Return
        End If
        _detectionRules.Add(rule)
        DetectionValueBox.Clear()
        MarkDirty()
        StatusText.Text = "Detection rule added."
    End Sub

    Private Sub RemoveDetectionRuleButton_Click(sender As Object, e As RoutedEventArgs)
        ' Does nothing when no row, or a non-rule item, is selected.
        Dim selectedRule As LocalDetectionRuleRow = TryCast(DetectionRulesList.SelectedItem, LocalDetectionRuleRow)
        If selectedRule IsNot Nothing Then
            _detectionRules.Remove(selectedRule)
            MarkDirty()
            StatusText.Text = "Detection rule removed."
        End If
    End Sub

    Private Sub DependencyProductBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The sender's identity decides which version box is filled from which product box.
        If sender Is InstallBeforeProductBox Then
            PopulateDependencyVersions(InstallBeforeProductBox, InstallBeforeVersionBox)
            Return
        End If
        If sender Is InstallAfterProductBox Then
            PopulateDependencyVersions(InstallAfterProductBox, InstallAfterVersionBox)
        End If
    End Sub

    Private Sub AddInstallBeforeButton_Click(sender As Object, e As RoutedEventArgs)
        ' The two add handlers pass the lists in swapped order, so one helper serves both
        ' directions with its own list first.
        AddDependency(_installBeforeDependencies, _installAfterDependencies, InstallBeforeProductBox, InstallBeforeVersionBox, "Install before")
    End Sub

    Private Sub AddInstallAfterButton_Click(sender As Object, e As RoutedEventArgs)
        AddDependency(_installAfterDependencies, _installBeforeDependencies, InstallAfterProductBox, InstallAfterVersionBox, "Install after")
    End Sub

    Private Sub RemoveInstallBeforeButton_Click(sender As Object, e As RoutedEventArgs)
        RemoveSelectedDependency(InstallBeforeList, _installBeforeDependencies)
    End Sub

    Private Sub RemoveInstallAfterButton_Click(sender As Object, e As RoutedEventArgs)
        RemoveSelectedDependency(InstallAfterList, _installAfterDependencies)
    End Sub

    Private Sub AddFolderButton_Click(sender As Object, e As RoutedEventArgs)
        ' A cancelled prompt gives Nothing, which becomes an empty string, so the whole handler
        ' does nothing.
        Dim folderName As String = If(AlverixDialogService.PromptText(Me, "Add Folder", "Folder name:", "New Folder"), String.Empty).Trim()
        If Not String.IsNullOrWhiteSpace(folderName) Then
            ' Path separators count as invalid file-name characters, so nested paths like "a\b"
            ' are rejected.
            If folderName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
                StatusText.Text = "Enter a valid folder name."
                Return
            End If
            ' The new folder goes inside the folder currently selected in the content tree.
            Dim folderPath As String = IO.Path.Combine(GetSelectedContentFolderPath(), folderName)
            ' Blocks the name if a file or a folder already uses it.
            If Directory.Exists(folderPath) OrElse File.Exists(folderPath) Then
                StatusText.Text = "A content item with that name already exists."
                Return
            End If
            Directory.CreateDirectory(folderPath)
            RefreshContentRows()
            ' The tree is rebuilt first so that the new folder's row exists when selection is
            ' attempted.
            _pendingSelectContentRelativePath = GetRelativeContentPath(folderPath)
            SelectContentRow(_pendingSelectContentRelativePath)
            MarkDirty()
            StatusText.Text = "Content folder created."
        End If
    End Sub

    Private Sub RemoveContentButton_Click(sender As Object, e As RoutedEventArgs)
        Dim row As ContentFileRow = GetSelectedContentRow()
        If row IsNot Nothing Then
            ' The root row maps to the content folder itself, so deleting it would remove every
            ' package file.
            If row.IsRoot Then
                StatusText.Text = "Package Root cannot be deleted."
                Return
            End If
            Dim contentPath As String = GetContentPath(row.RelativePath)
            ' Folders are deleted recursively with all their contents. If the path no longer
            ' exists on disk, nothing is deleted but the tree is still refreshed and the draft
            ' marked dirty.
            If Directory.Exists(contentPath) Then
                Directory.Delete(contentPath, True)
            ElseIf File.Exists(contentPath) Then
                File.Delete(contentPath)
            End If
            RefreshContentRows()
            MarkDirty()
            StatusText.Text = "Content item removed."
        End If
    End Sub
End Class

End Namespace
