' Provides a WPF dialog that edits one package version's metadata, fed by a package DTO and saved
' through the admin connection. LoadPackage copies the DTO into the form and parses the stored
' detection, dependency and reboot JSON into editable rows. For MSI and MSIX package types, helper
' fields generate the install and uninstall commands. Several re-entrancy flags stop programmatic
' updates from counting as user edits. On save the form is validated, a reason is requested,
' BuildMetadata turns the form back into a DTO with JSON strings, and the server's reply is
' reloaded before MetadataSaved is raised.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class PackageMetadataEditorWindow
    Inherits Window


    ''' <summary>
    ''' Used for the package list, the content listing and the final metadata update.
    ''' </summary>
    Private ReadOnly _adminConnection As StudioAdminConnection

    ''' <summary>
    ''' Passed to every server call and the reason prompt, so cancelling it ends pending loads and
    ''' saves with OperationCanceledException.
    ''' </summary>
    Private ReadOnly _cancellationToken As CancellationToken

    ''' <summary>
    ''' Backing collection for the detection rule list, rebuilt by LoadDetection and serialized by
    ''' BuildDetectionJson.
    ''' </summary>
    Private ReadOnly _detectionRules As ObservableCollection(Of DetectionRuleEditorRow) = New ObservableCollection(Of DetectionRuleEditorRow)()

    ''' <summary>
    ''' Ordered dependencies for the "install before" list. Each row's Order is kept equal to its
    ''' position plus one.
    ''' </summary>
    Private ReadOnly _installBeforeDependencies As ObservableCollection(Of DependencyEditorRow) = New ObservableCollection(Of DependencyEditorRow)()

    ''' <summary>
    ''' Ordered dependencies for the "install after" list. It follows the same numbering rule, and
    ''' no product/version pair may appear in both lists.
    ''' </summary>
    Private ReadOnly _installAfterDependencies As ObservableCollection(Of DependencyEditorRow) = New ObservableCollection(Of DependencyEditorRow)()

    ''' <summary>
    ''' Relative .msi paths from the package content listing, bound as the choices of the MSI path
    ''' combo.
    ''' </summary>
    Private ReadOnly _msiContentFiles As ObservableCollection(Of String) = New ObservableCollection(Of String)()

    ''' <summary>
    ''' Relative MSIX-type paths from the package content listing, bound as the choices of the MSIX
    ''' path combo.
    ''' </summary>
    Private ReadOnly _msixContentFiles As ObservableCollection(Of String) = New ObservableCollection(Of String)()

    ''' <summary>
    ''' Product to sorted version list, keyed case-insensitively, filled by
    ''' LoadDependencyChoicesAsync and read when a dependency product is picked.
    ''' </summary>
    Private ReadOnly _packageVersionsByProduct As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Product identity as last loaded. It addresses the record on the server, fills Product and
    ''' PackageId on save, and drives the self-dependency check.
    ''' </summary>
    Private _originalPackageId As String

    ''' <summary>
    ''' Version as last loaded, used as the server key on save and compared with VersionBox to
    ''' detect a version change.
    ''' </summary>
    Private _originalVersion As String

    ''' <summary>
    ''' Set while a save is in flight so repeated clicks return immediately.
    ''' </summary>
    Private _isSaving As Boolean

    ''' <summary>
    ''' True during LoadPackage so selection-change handlers ignore the form being filled.
    ''' </summary>
    Private _isLoadingPackage As Boolean

    ''' <summary>
    ''' True while code writes MSI helper or command fields, so the MSI change handler and
    ''' ApplyMsiGeneratedCommands skip those writes.
    ''' </summary>
    Private _isUpdatingMsiHelper As Boolean

    ''' <summary>
    ''' True while code writes MSIX helper or command fields, so the MSIX handlers and
    ''' ApplyMsixGeneratedCommands skip those writes.
    ''' </summary>
    Private _isUpdatingMsixHelper As Boolean

    ''' <summary>
    ''' Records a user edit to an MSI helper field, so BuildMetadata regenerates the commands before
    ''' saving. Cleared at the end of LoadPackage.
    ''' </summary>
    Private _msiCommandFieldsDirty As Boolean

    ''' <summary>
    ''' Records a user edit to an MSIX helper field, so BuildMetadata regenerates the commands
    ''' before saving. Cleared at the end of LoadPackage.
    ''' </summary>
    Private _msixCommandFieldsDirty As Boolean

    ''' <summary>
    ''' True when the provisioned package name box holds a value written by auto-detection rather
    ''' than typed by the user. A detected name may be replaced later; a typed one is kept.
    ''' </summary>
    Private _msixProvisionedPackageNameAutoFilled As Boolean

    ''' <summary>
    ''' "path|architecture" of the last auto-detect attempt or load. A change in this key allows a
    ''' new detection even over a typed name.
    ''' </summary>
    Private _lastMsixProvisionedPackageAutoFillKey As String = String.Empty

    ''' <summary>
    ''' Raised after the server accepts a save, carrying its response, once the window has reloaded
    ''' the returned package.
    ''' </summary>
    Public Event MetadataSaved As EventHandler(Of PackageMetadataUpdateResponseDto)

    ''' <summary>
    ''' Binds the collections before LoadPackage so loaded rows appear at once. LoadPackage runs
    ''' before the two async loaders, which read the original id, version and helper paths it sets.
    ''' The loaders are Async Sub and are not awaited; they finish later on the UI thread.
    ''' </summary>
    Public Sub New(adminConnection As StudioAdminConnection, package As PackageMetadataDto, cancellationToken As CancellationToken)
        MyBase.New
        Me.InitializeComponent
        NativeWindowChromeThemeService.Attach(Me)
        Me._adminConnection = adminConnection
        Me._cancellationToken = cancellationToken
        ' Always collapses the detection and dependency panel, so those editors stay hidden while
        ' their loaded contents are still saved.
        Me.ApplyDebugOnlySectionVisibility
        Me.MsiFilePathBox.ItemsSource = Me._msiContentFiles
        Me.MsixFilePathBox.ItemsSource = Me._msixContentFiles
        Me.DetectionRulesList.ItemsSource = Me._detectionRules
        Me.InstallBeforeList.ItemsSource = Me._installBeforeDependencies
        Me.InstallAfterList.ItemsSource = Me._installAfterDependencies
        ' Sets default detection inputs, MSI UI mode and MSIX skip-license before loading, so the
        ' helper fields start from these values.
        PackageEditorUtilities.SetComboSelectedTag(Me.DetectionRuleTypeBox, "fileExists")
        PackageEditorUtilities.SetComboSelectedTag(Me.DetectionHiveBox, "HKLM")
        PackageEditorUtilities.SetComboSelectedTag(Me.DetectionViewBox, "")
        PackageEditorUtilities.SetComboSelectedTag(Me.DetectionAlgorithmBox, "SHA256")
        PackageEditorUtilities.SetComboSelectedTag(Me.MsiUiModeBox, "qn")
        Me.MsixSkipLicenseBox.IsChecked = True
        Me.UpdateDetectionRuleFieldVisibility
        Me.LoadPackage(package)
        Me.LoadPackageContentListAsync
        Me.LoadDependencyChoicesAsync
    End Sub

    Private Sub ApplyDebugOnlySectionVisibility()
        Me.PackageDetectionDependenciesPanel.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' A null package is replaced by an empty DTO, so every field falls back to an empty string or
    ''' a default. Product wins over PackageId and Notes over Name when both are set.
    ''' </summary>
    Private Sub LoadPackage(package As PackageMetadataDto)
        ' Suppresses selection-change handlers until the Finally block, so filling combos does not
        ' rebuild commands or mark them dirty.
        Me._isLoadingPackage = True
        If (package Is Nothing) Then
            package = New PackageMetadataDto
        End If
        Try
            Dim packageId As String = FirstNonEmpty(package.Product, package.PackageId)
            Dim notes As String = FirstNonEmpty(package.Notes, package.Name)
            Me._originalPackageId = packageId
            Me._originalVersion = If(package.Version, String.Empty)
            ' Trim drops the trailing space when Version is null, e.g. "Edit Metadata - app"
            ' rather than "Edit Metadata - app ".
            Me.Title = $"Edit Metadata - {packageId} {package.Version}".Trim
            Me.EditorHeadingText.Text = Me.Title
            Me.PackageIdBox.Text = Me._originalPackageId
            Me.VersionBox.Text = If(package.Version, String.Empty)
            Me.NotesBox.Text = notes
            Me.DescriptionBox.Text = If(package.Description, String.Empty)
            Me.PublisherBox.Text = If(package.Publisher, String.Empty)
            PackageEditorUtilities.SetComboSelectedTag(Me.PackageTypeBox, PackageEditorUtilities.NormalizePackageTypeForEditor(package.PackageType, ""))
            PackageEditorUtilities.SetComboSelectedTag(Me.ArchitectureBox, If(package.Architecture, String.Empty))
            Me.InstallCommandBox.Text = If(package.InstallCommand, String.Empty)
            Me.InstallExitCodesBox.Text = String.Join(", ", If(package.InstallExpectedExitCodes, New List(Of Integer)))
            Me.UninstallCommandBox.Text = If(package.UninstallCommand, String.Empty)
            Me.UninstallExitCodesBox.Text = String.Join(", ", If(package.UninstallExpectedExitCodes, New List(Of Integer)))
            ' The MSI and MSIX exit-code boxes start as copies of the main boxes, because the
            ' generators later copy them back into the main boxes.
            Me.MsiInstallExitCodesBox.Text = Me.InstallExitCodesBox.Text
            Me.MsiUninstallExitCodesBox.Text = Me.UninstallExitCodesBox.Text
            Me.MsixInstallExitCodesBox.Text = Me.InstallExitCodesBox.Text
            Me.MsixUninstallExitCodesBox.Text = Me.UninstallExitCodesBox.Text
            ' Helper inference runs after the command boxes are filled because it parses them.
            ' Both run whatever the package type, so switching type later already shows inferred
            ' values.
            Me.InferMsiHelperFieldsFromCommands
            Me.InferMsixHelperFieldsFromCommands
            ' Reboot settings come from top-level string properties of RebootJson. Missing or
            ' legacy values are mapped onto combo tags by the Normalize helpers.
            PackageEditorUtilities.SetComboSelectedTag(Me.RebootBehaviourBox, PackageMetadataEditorWindow.NormalizeRebootBehaviourForEditor(PackageMetadataEditorWindow.ReadJsonProperty(package.RebootJson, "behaviour")))
            PackageEditorUtilities.SetComboSelectedTag(Me.RebootWhenBox, PackageMetadataEditorWindow.NormalizeRebootWhenForEditor(PackageMetadataEditorWindow.ReadJsonProperty(package.RebootJson, "when")))
            Me.StatusText.Text = String.Empty
            Me.LoadDetection(package.DetectionJson)
            Me.LoadDependencies(package.DependenciesJson)
            Me.UpdatePackageTypeModeVisibility
            ' Clearing dirty flags last means nothing written during loading forces regeneration
            ' on the next save.
            Me._msiCommandFieldsDirty = False
            Me._msixCommandFieldsDirty = False
        Finally
            Me._isLoadingPackage = False
        End Try
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close
    End Sub

    ''' <summary>
    ''' Switching type shows the matching helper panel and, for MSIX, fills empty exit-code boxes
    ''' with defaults. It does not regenerate commands by itself.
    ''' </summary>
    Private Sub PackageTypeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me._isLoadingPackage Then
            Return
        End If
        Me.UpdatePackageTypeModeVisibility
        Me.EnsureMsixExpectedExitCodeDefaults
    End Sub

    ''' <summary>
    ''' Architecture is part of the MSIX auto-fill key, so a change may re-detect the provisioned
    ''' package name before commands are rebuilt.
    ''' </summary>
    Private Sub ArchitectureBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me._isLoadingPackage OrElse Me._isUpdatingMsixHelper OrElse Not Me.IsMsixMode Then
            Return
        End If
        Me._msixCommandFieldsDirty = True
        Me.TryAutoFillMsixProvisionedPackageName
        Me.ApplyMsixGeneratedCommands
    End Sub

    ''' <summary>
    ''' Any MSI helper edit in MSI mode marks the commands dirty and regenerates them at once.
    ''' </summary>
    Private Sub MsiHelper_Changed(sender As Object, e As RoutedEventArgs)
        If Me._isLoadingPackage OrElse Me._isUpdatingMsiHelper OrElse Not Me.IsMsiMode Then
            Return
        End If
        Me._msiCommandFieldsDirty = True
        Me.ApplyMsiGeneratedCommands
    End Sub

    ''' <summary>
    ''' Order matters: defaults first so the exit codes copied into the main boxes are not empty,
    ''' then name detection so the uninstall command can use the result.
    ''' </summary>
    Private Sub MsixHelper_Changed(sender As Object, e As RoutedEventArgs)
        If Me._isLoadingPackage OrElse Me._isUpdatingMsixHelper OrElse Not Me.IsMsixMode Then
            Return
        End If
        Me._msixCommandFieldsDirty = True
        Me.EnsureMsixExpectedExitCodeDefaults
        Me.TryAutoFillMsixProvisionedPackageName
        Me.ApplyMsixGeneratedCommands
    End Sub

    ''' <summary>
    ''' User typing marks the name as manual, so auto-detection keeps it unless path or architecture
    ''' change. Writes made by code happen under _isUpdatingMsixHelper and return early here,
    ''' leaving the flag alone.
    ''' </summary>
    Private Sub MsixProvisionedPackageNameBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Me._isLoadingPackage OrElse Me._isUpdatingMsixHelper Then
            Return
        End If
        Me._msixProvisionedPackageNameAutoFilled = False
        Me.MsixHelper_Changed(sender, e)
    End Sub

    ''' <summary>
    ''' Returns the first problem found, in this order, or an empty string when the form is valid.
    ''' The checks read the main command and exit-code boxes, which the MSI and MSIX generators
    ''' fill.
    ''' </summary>
    Private Function ValidateClientFields() As String
        If String.IsNullOrWhiteSpace(Me.PackageIdBox.Text) Then
            Return "Product is required."
        End If
        If String.IsNullOrWhiteSpace(Me.VersionBox.Text) Then
            Return "Version is required."
        End If
        If String.IsNullOrWhiteSpace(Me.GetSelectedComboTag(Me.PackageTypeBox)) Then
            Return "Package type is required."
        End If
        If String.IsNullOrWhiteSpace(Me.GetSelectedComboTag(Me.ArchitectureBox)) Then
            Return "Architecture is required."
        End If
        If String.IsNullOrWhiteSpace(Me.InstallCommandBox.Text) Then
            Return "Install command is required."
        End If
        If String.IsNullOrWhiteSpace(Me.GetSelectedComboTag(Me.RebootBehaviourBox)) Then
            Return "Reboot behaviour is required."
        End If
        If String.IsNullOrWhiteSpace(Me.GetSelectedComboTag(Me.RebootWhenBox)) Then
            Return "Reboot when is required."
        End If
        ' Only success matters here; the parsed codes are discarded and BuildMetadata parses
        ' again.
        Dim codes As List(Of Integer) = Nothing
        Dim message As String = Nothing
        If Not PackageMetadataEditorWindow.TryParseExitCodes(Me.InstallExitCodesBox.Text, codes, message) Then
            Return message
        End If
        Dim errorMessage As String = Nothing
        If Not PackageMetadataEditorWindow.TryParseExitCodes(Me.UninstallExitCodesBox.Text, codes, errorMessage) Then
            Return errorMessage
        End If
        For Each rule In Me._detectionRules
            errorMessage = PackageMetadataEditorWindow.ValidateDetectionRule(rule)
            If Not String.IsNullOrWhiteSpace(errorMessage) Then
                Return errorMessage
            End If
        Next
        errorMessage = PackageMetadataEditorWindow.ValidateDependencies(Me._installBeforeDependencies, "Install before this package")
        If Not String.IsNullOrWhiteSpace(errorMessage) Then
            Return errorMessage
        End If
        errorMessage = PackageMetadataEditorWindow.ValidateDependencies(Me._installAfterDependencies, "Install after this package")
        If Not String.IsNullOrWhiteSpace(errorMessage) Then
            Return errorMessage
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Regenerates dirty helper commands first so the saved commands match the helper fields. The
    ''' parse results are not checked here; SaveButton_Click validates before calling this.
    ''' </summary>
    Private Function BuildMetadata() As PackageMetadataDto
        Dim installExitCodes As List(Of Integer) = Nothing
        Dim uninstallExitCodes As List(Of Integer) = Nothing
        Dim message As String = Nothing
        If Me.IsMsiMode AndAlso Me._msiCommandFieldsDirty Then
            Me.ApplyMsiGeneratedCommands
        End If
        If Me.IsMsixMode AndAlso Me._msixCommandFieldsDirty Then
            Me.ApplyMsixGeneratedCommands
        End If
        PackageMetadataEditorWindow.TryParseExitCodes(Me.InstallExitCodesBox.Text, installExitCodes, message)
        PackageMetadataEditorWindow.TryParseExitCodes(Me.UninstallExitCodesBox.Text, uninstallExitCodes, message)
        Dim metadata As PackageMetadataDto = New PackageMetadataDto With {
            .SchemaVersion = 2,
            .Product = Me._originalPackageId,
            .PackageId = Me._originalPackageId,
            .Notes = Me.NotesBox.Text.Trim,
            .Name = Me.NotesBox.Text.Trim,
            .Version = Me.VersionBox.Text.Trim,
            .Description = Me.DescriptionBox.Text.Trim,
            .Publisher = Me.PublisherBox.Text.Trim,
            .PackageType = Me.GetSelectedComboTag(Me.PackageTypeBox),
            .Architecture = Me.GetSelectedComboTag(Me.ArchitectureBox),
            .ContentRoot = "content",
            .InstallCommand = Me.InstallCommandBox.Text.Trim,
            .InstallExpectedExitCodes = installExitCodes,
            .UninstallCommand = Me.UninstallCommandBox.Text.Trim,
            .UninstallExpectedExitCodes = uninstallExitCodes,
            .DetectionJson = Me.BuildDetectionJson
        }
        ' BuildObjectJson leaves out empty values, so an unselected combo gives no property rather
        ' than an empty string.
        metadata.RebootJson = Me.BuildObjectJson(New (String, String)() {
                New ValueTuple(Of String, String)("behaviour", Me.GetSelectedComboTag(Me.RebootBehaviourBox)),
                New ValueTuple(Of String, String)("when", Me.GetSelectedComboTag(Me.RebootWhenBox))
            })
        ' Delivery settings are fixed values, not editable in this window.
        metadata.DeliveryJson = Me.BuildObjectJson(New (String, String)() {
                New ValueTuple(Of String, String)("acquisition", "serverTransfer"),
                New ValueTuple(Of String, String)("installSource", "clientCache")
            })
        metadata.DependenciesJson = Me.BuildDependenciesJson
        Return metadata
    End Function

    ''' <summary>
    ''' The rule is validated before the duplicate check. RuleKey is compared case-insensitively, so
    ''' rules differing only in letter case count as the same.
    ''' </summary>
    Private Sub AddDetectionRuleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim rule As DetectionRuleEditorRow = Me.BuildDetectionRuleFromInputs
        Dim errorMessage As String = PackageMetadataEditorWindow.ValidateDetectionRule(rule)
        If Not String.IsNullOrWhiteSpace(errorMessage) Then
            Me.StatusText.Text = errorMessage
            AlverixDialogService.ShowInfo(Me, "Detection Rule", errorMessage)
        ElseIf Me._detectionRules.Any(Function(existing) String.Equals(existing.RuleKey, rule.RuleKey, StringComparison.OrdinalIgnoreCase)) Then
            Me.StatusText.Text = "That exact detection rule already exists."
        Else
            Me._detectionRules.Add(rule)
            Me.StatusText.Text = "Detection rule added."
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no row is selected.
    ''' </summary>
    Private Sub RemoveDetectionRuleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selected As DetectionRuleEditorRow = TryCast(Me.DetectionRulesList.SelectedItem, DetectionRuleEditorRow)
        If (selected Is Nothing) Then
            Return
        End If
        Me._detectionRules.Remove(selected)
        Me.StatusText.Text = "Detection rule removed."
    End Sub

    ''' <summary>
    ''' Each list is passed with its opposite so AddDependency can reject a pair already used on the
    ''' other side.
    ''' </summary>
    Private Sub AddInstallBeforeButton_Click(sender As Object, e As RoutedEventArgs)
        Me.AddDependency(Me._installBeforeDependencies, Me._installAfterDependencies, Me.InstallBeforeProductBox, Me.InstallBeforeVersionBox, "Install before this package")
    End Sub

    Private Sub AddInstallAfterButton_Click(sender As Object, e As RoutedEventArgs)
        Me.AddDependency(Me._installAfterDependencies, Me._installBeforeDependencies, Me.InstallAfterProductBox, Me.InstallAfterVersionBox, "Install after this package")
    End Sub

    Private Sub RemoveInstallBeforeButton_Click(sender As Object, e As RoutedEventArgs)
        PackageMetadataEditorWindow.RemoveSelectedDependency(Me.InstallBeforeList, Me._installBeforeDependencies)
    End Sub

    Private Sub RemoveInstallAfterButton_Click(sender As Object, e As RoutedEventArgs)
        PackageMetadataEditorWindow.RemoveSelectedDependency(Me.InstallAfterList, Me._installAfterDependencies)
    End Sub

    Private Sub MoveInstallBeforeUpButton_Click(sender As Object, e As RoutedEventArgs)
        PackageMetadataEditorWindow.MoveSelectedDependency(Me.InstallBeforeList, Me._installBeforeDependencies, -1)
    End Sub

    Private Sub MoveInstallBeforeDownButton_Click(sender As Object, e As RoutedEventArgs)
        PackageMetadataEditorWindow.MoveSelectedDependency(Me.InstallBeforeList, Me._installBeforeDependencies, 1)
    End Sub

    Private Sub MoveInstallAfterUpButton_Click(sender As Object, e As RoutedEventArgs)
        PackageMetadataEditorWindow.MoveSelectedDependency(Me.InstallAfterList, Me._installAfterDependencies, -1)
    End Sub

    Private Sub MoveInstallAfterDownButton_Click(sender As Object, e As RoutedEventArgs)
        PackageMetadataEditorWindow.MoveSelectedDependency(Me.InstallAfterList, Me._installAfterDependencies, 1)
    End Sub

    ''' <summary>
    ''' One handler serves both product combos and refills only the version combo beside the sender.
    ''' </summary>
    Private Sub DependencyProductBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If sender Is Me.InstallBeforeProductBox Then
            Me.PopulateDependencyVersions(Me.InstallBeforeProductBox, Me.InstallBeforeVersionBox)
        ElseIf sender Is Me.InstallAfterProductBox Then
            Me.PopulateDependencyVersions(Me.InstallAfterProductBox, Me.InstallAfterVersionBox)
        End If
    End Sub

    Private Sub DetectionRuleTypeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Me.UpdateDetectionRuleFieldVisibility
    End Sub

    ''' <summary>
    ''' Marking the wheel event handled stops the list from scrolling itself;
    ''' ForwardMouseWheelToParent then passes it on. Already-handled events are left alone.
    ''' </summary>
    Private Sub EditorListBox_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If e.Handled Then
            Return
        End If
        e.Handled = True
        PackageEditorUtilities.ForwardMouseWheelToParent(sender, e)
    End Sub

    ''' <summary>
    ''' Closes any open drop-down and marks the event handled so the combo's own wheel handling is
    ''' skipped, then forwards the wheel to the parent.
    ''' </summary>
    Private Sub EditorComboBox_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If e.Handled Then
            Return
        End If
        Dim senderCombo As ComboBox = TryCast(sender, ComboBox)
        If (senderCombo IsNot Nothing) Then
            senderCombo.IsDropDownOpen = False
        End If
        e.Handled = True
        PackageEditorUtilities.ForwardMouseWheelToParent(sender, e)
    End Sub

    ''' <summary>
    ''' Rule-type tags are lowercased before comparison. An unknown or empty type hides every input
    ''' panel. Each time a registry or checksum type is chosen, hive resets to HKLM or algorithm to
    ''' SHA256, replacing earlier choices.
    ''' </summary>
    Private Sub UpdateDetectionRuleFieldVisibility()
        Dim ruleType As String = Me.GetSelectedComboTag(Me.DetectionRuleTypeBox).ToLowerInvariant
        Dim usesPath As Boolean = ruleType = "fileexists" OrElse ruleType = "filenotexists" OrElse ruleType = "filechecksum"
        Dim usesChecksum As Boolean = ruleType = "filechecksum"
        Dim usesRegistry As Boolean = ruleType = "registrykeyexists" OrElse ruleType = "registryvalueexists" OrElse ruleType = "registryvalueequals"
        Dim usesRegistryValue As Boolean = ruleType = "registryvalueexists" OrElse ruleType = "registryvalueequals"
        Dim usesExpectedValue As Boolean = ruleType = "registryvalueequals"
        Dim usesProductCode As Boolean = ruleType = "msiproductinstalled"
        PackageMetadataEditorWindow.SetVisible(Me.DetectionPathPanel, usesPath)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionAlgorithmPanel, usesChecksum)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionHashPanel, usesChecksum)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionHivePanel, usesRegistry)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionKeyPanel, usesRegistry)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionViewPanel, usesRegistry)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionValueNamePanel, usesRegistryValue)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionExpectedValuePanel, usesExpectedValue)
        PackageMetadataEditorWindow.SetVisible(Me.DetectionProductCodePanel, usesProductCode)
        If usesRegistry Then
            PackageEditorUtilities.SetComboSelectedTag(Me.DetectionHiveBox, "HKLM")
        End If
        If usesChecksum Then
            PackageEditorUtilities.SetComboSelectedTag(Me.DetectionAlgorithmBox, "SHA256")
        End If
    End Sub

    ''' <summary>
    ''' Null elements are ignored, so a panel missing from the layout does not throw.
    ''' </summary>
    Private Shared Sub SetVisible(element As UIElement, visible As Boolean)
        If element Is Nothing Then
            Return
        End If
        element.Visibility = If(visible, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Accepts {"operator":..,"rules":[..]} or a bare array of rules; blank input or "-" means no
    ''' rules. The operator is reset to "and" first so a bare array or a missing operator keeps that
    ''' default.
    ''' </summary>
    Private Sub LoadDetection(detectionJson As String)
        Me._detectionRules.Clear()
        PackageEditorUtilities.SetComboSelectedTag(Me.DetectionOperatorBox, "and")
        If (String.IsNullOrWhiteSpace(detectionJson) OrElse String.Equals(detectionJson.Trim, "-", StringComparison.Ordinal)) Then
            Return
        End If
        Try
            ' JsonDocument.Parse checks all the text before any rule is added, so malformed JSON
            ' leaves the list empty and the catch only reports it.
            Using document As JsonDocument = JsonDocument.Parse(detectionJson)
                Dim rulesElement As JsonElement
                If (document.RootElement.ValueKind = JsonValueKind.Object) Then
                    PackageEditorUtilities.SetComboSelectedTag(Me.DetectionOperatorBox, FirstNonEmpty(PackageMetadataEditorWindow.ReadString(document.RootElement, "operator"), "and"))
                    If Not document.RootElement.TryGetProperty("rules", rulesElement) OrElse rulesElement.ValueKind <> JsonValueKind.Array Then
                        Return
                    End If
                ElseIf (document.RootElement.ValueKind = JsonValueKind.Array) Then
                    rulesElement = document.RootElement
                Else
                    Return
                End If
                ' Elements that are not objects are skipped silently.
                For Each rule As JsonElement In rulesElement.EnumerateArray()
                    If (rule.ValueKind = JsonValueKind.Object) Then
                        Me._detectionRules.Add(DetectionRuleEditorRow.FromJson(rule))
                    End If
                Next
            End Using
        Catch ex As JsonException
            Me.StatusText.Text = "Existing detection JSON could not be loaded into the rule builder."
        End Try
    End Sub

    ''' <summary>
    ''' An object supplies both lists from installBefore and installAfter; a bare array is loaded
    ''' entirely as installBefore. Blank or "-" clears both lists. Malformed JSON is reported in
    ''' StatusText instead of thrown.
    ''' </summary>
    Private Sub LoadDependencies(dependenciesJson As String)
        Me._installBeforeDependencies.Clear
        Me._installAfterDependencies.Clear
        If (String.IsNullOrWhiteSpace(dependenciesJson) OrElse String.Equals(dependenciesJson.Trim, "-", StringComparison.Ordinal)) Then
            Return
        End If
        Try
            Using document As JsonDocument = JsonDocument.Parse(dependenciesJson)
                If (document.RootElement.ValueKind = JsonValueKind.Object) Then
                    PackageMetadataEditorWindow.LoadDependencyList(document.RootElement, "installBefore", Me._installBeforeDependencies)
                    PackageMetadataEditorWindow.LoadDependencyList(document.RootElement, "installAfter", Me._installAfterDependencies)
                ElseIf (document.RootElement.ValueKind = JsonValueKind.Array) Then
                    For Each dependency As JsonElement In document.RootElement.EnumerateArray()
                        If (dependency.ValueKind = JsonValueKind.Object) Then
                            Me._installBeforeDependencies.Add(DependencyEditorRow.FromJson(Me._installBeforeDependencies.Count + 1, dependency))
                        End If
                    Next
                    ' Renumbering after loading makes Order match position, whatever order numbers
                    ' the stored JSON held, so ValidateDependencies' sequence check passes.
                    PackageMetadataEditorWindow.RenumberDependencies(Me._installBeforeDependencies)
                End If
            End Using
        Catch ex As JsonException
            Me.StatusText.Text = "Existing dependency JSON could not be loaded into the dependency editor."
        End Try
    End Sub

    ''' <summary>
    ''' Missing properties or non-array values leave the target empty; non-object entries are
    ''' skipped and the rest renumbered 1..n.
    ''' </summary>
    Private Shared Sub LoadDependencyList(root As JsonElement, propertyName As String, target As ObservableCollection(Of DependencyEditorRow))
        Dim listElement As JsonElement
        If (root.TryGetProperty(propertyName, listElement) AndAlso listElement.ValueKind = JsonValueKind.Array) Then
            For Each dependency As JsonElement In listElement.EnumerateArray()
                If (dependency.ValueKind = JsonValueKind.Object) Then
                    target.Add(DependencyEditorRow.FromJson(target.Count + 1, dependency))
                End If
            Next
            PackageMetadataEditorWindow.RenumberDependencies(target)
        End If
    End Sub

    ''' <summary>
    ''' Reads every input, including hidden ones; ValidateDetectionRule checks only the fields the
    ''' rule type needs. A blank algorithm becomes SHA256.
    ''' </summary>
    Private Function BuildDetectionRuleFromInputs() As DetectionRuleEditorRow
        Return New DetectionRuleEditorRow With {
            .RuleType = Me.GetSelectedComboTag(Me.DetectionRuleTypeBox),
            .Path = Me.DetectionPathBox.Text.Trim,
            .Algorithm = FirstNonEmpty(Me.GetSelectedComboTag(Me.DetectionAlgorithmBox), "SHA256"),
            .Hash = Me.DetectionHashBox.Text.Trim,
            .Hive = Me.GetSelectedComboTag(Me.DetectionHiveBox),
            .Key = Me.DetectionKeyBox.Text.Trim,
            .View = Me.GetSelectedComboTag(Me.DetectionViewBox),
            .ValueName = Me.DetectionValueNameBox.Text.Trim,
            .ExpectedValue = Me.DetectionExpectedValueBox.Text.Trim,
            .ProductCode = Me.DetectionProductCodeBox.Text.Trim
        }
    End Function

    ''' <summary>
    ''' Rule types are matched case-insensitively. Each type requires its own fields, e.g.
    ''' registryValueEquals needs hive, key, value name and expected value. Unknown types are
    ''' rejected with their name, and an empty string means the rule is valid.
    ''' </summary>
    Private Shared Function ValidateDetectionRule(rule As DetectionRuleEditorRow) As String
        If (rule Is Nothing OrElse String.IsNullOrWhiteSpace(rule.RuleType)) Then
            Return "Detection rule type is required."
        End If
        Dim str As String = rule.RuleType.ToLowerInvariant
        Select Case str
            Case "fileexists", "filenotexists"
                If String.IsNullOrWhiteSpace(rule.Path) Then
                    Return "Detection file path is required."
                End If
            Case "filechecksum"
                If String.IsNullOrWhiteSpace(rule.Path) Then
                    Return "Detection file path is required."
                End If
                If String.IsNullOrWhiteSpace(rule.Algorithm) Then
                    Return "Checksum algorithm is required."
                End If
                If String.IsNullOrWhiteSpace(rule.Hash) Then
                    Return "Checksum hash is required."
                End If
            Case "registrykeyexists"
                If String.IsNullOrWhiteSpace(rule.Hive) Then
                    Return "Registry hive is required."
                End If
                If String.IsNullOrWhiteSpace(rule.Key) Then
                    Return "Registry key is required."
                End If
            Case "registryvalueexists"
                If String.IsNullOrWhiteSpace(rule.Hive) Then
                    Return "Registry hive is required."
                End If
                If String.IsNullOrWhiteSpace(rule.Key) Then
                    Return "Registry key is required."
                End If
                If String.IsNullOrWhiteSpace(rule.ValueName) Then
                    Return "Registry value name is required."
                End If
            Case "registryvalueequals"
                If String.IsNullOrWhiteSpace(rule.Hive) Then
                    Return "Registry hive is required."
                End If
                If String.IsNullOrWhiteSpace(rule.Key) Then
                    Return "Registry key is required."
                End If
                If String.IsNullOrWhiteSpace(rule.ValueName) Then
                    Return "Registry value name is required."
                End If
                If String.IsNullOrWhiteSpace(rule.ExpectedValue) Then
                    Return "Expected value is required."
                End If
            Case "msiproductinstalled"
                If String.IsNullOrWhiteSpace(rule.ProductCode) Then
                    Return "MSI product code is required."
                End If
            Case Else
                Return $"Unsupported detection rule type: {rule.RuleType}"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Always writes an object with an operator and a rules array, even when the list is empty, so
    ''' an old bare-array format is saved in the object form.
    ''' </summary>
    Private Function BuildDetectionJson() As String
        Dim rulesArray As JsonArray = New JsonArray()
        For Each rule In Me._detectionRules
            rulesArray.Add(rule.ToJsonObject)
        Next
        Dim node As JsonObject = New JsonObject From {
            {"operator", FirstNonEmpty(Me.GetSelectedComboTag(Me.DetectionOperatorBox), "and")},
            {"rules", rulesArray}
        }
        Return node.ToJsonString(New JsonSerializerOptions With {
            .WriteIndented = True
        })
    End Function

    ''' <summary>
    ''' Always writes both lists, possibly empty, in the object form that LoadDependencies reads
    ''' back.
    ''' </summary>
    Private Function BuildDependenciesJson() As String
        Dim nodes As JsonObject = New JsonObject From {
            {"installBefore", PackageMetadataEditorWindow.BuildDependencyArray(Me._installBeforeDependencies)},
            {"installAfter", PackageMetadataEditorWindow.BuildDependencyArray(Me._installAfterDependencies)}
        }
        Return nodes.ToJsonString(New JsonSerializerOptions With {
            .WriteIndented = True
        })
    End Function

    ''' <summary>
    ''' Order values come from position, not from each row's Order property, so the output is always
    ''' numbered 1, 2, 3... in list order.
    ''' </summary>
    Private Shared Function BuildDependencyArray(items As IEnumerable(Of DependencyEditorRow)) As JsonArray
        Dim itemsArray As JsonArray = New JsonArray()
        Dim order As Integer = 1
        For Each dependency In items
            Dim obj As JsonObject = New JsonObject From {
                {"order", order},
                {"product", dependency.Product},
                {"version", dependency.Version}
            }
            itemsArray.Add(obj)
            order += 1
        Next
        Return itemsArray
    End Function

    ''' <summary>
    ''' Needs a product and a version picked from the combos. It rejects the package's own product
    ''' with the version now typed in VersionBox, pairs already in this list, and pairs in the other
    ''' list. New rows get Order = count + 1, which keeps the numbering.
    ''' </summary>
    Private Sub AddDependency(target As ObservableCollection(Of DependencyEditorRow), opposite As ObservableCollection(Of DependencyEditorRow), productBox As ComboBox, dependencyVersionBox As ComboBox, listName As String)
        Dim product As String = TryCast(productBox.SelectedItem, String)
        If (product Is Nothing) Then
            product = String.Empty
        End If
        Dim version As String = TryCast(dependencyVersionBox.SelectedItem, String)
        If (version Is Nothing) Then
            version = String.Empty
        End If
        If (String.IsNullOrWhiteSpace(product) OrElse String.IsNullOrWhiteSpace(version)) Then
            Me.StatusText.Text = "Choose a dependency product and version."
        ElseIf (String.Equals(product, Me._originalPackageId, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(version, Me.VersionBox.Text.Trim, StringComparison.OrdinalIgnoreCase)) Then
            Me.StatusText.Text = "A package cannot depend on itself."
        ElseIf target.Any(Function(item) item.Matches(product, version)) Then
            Me.StatusText.Text = "That dependency already exists in this list."
        ElseIf opposite.Any(Function(item) item.Matches(product, version)) Then
            Me.StatusText.Text = "That dependency is already used in the opposite dependency list."
        Else
            target.Add(New DependencyEditorRow With {
                .Order = target.Count + 1,
                .Product = product,
                .Version = version
            })
            Me.StatusText.Text = $"{listName} dependency added."
        End If
    End Sub

    ''' <summary>
    ''' Renumbers after removal, so removing the second of three rows leaves orders 1 and 2.
    ''' </summary>
    Private Shared Sub RemoveSelectedDependency(listBox As ListBox, target As ObservableCollection(Of DependencyEditorRow))
        Dim selected As DependencyEditorRow = TryCast(listBox.SelectedItem, DependencyEditorRow)
        If (selected Is Nothing) Then
            Return
        End If
        target.Remove(selected)
        PackageMetadataEditorWindow.RenumberDependencies(target)
    End Sub

    ''' <summary>
    ''' Out-of-range moves do nothing: with three rows, moving the first up gives newIndex -1 and
    ''' moving the last down gives 3. The selection is restored afterwards so repeated clicks keep
    ''' moving the same row.
    ''' </summary>
    Private Shared Sub MoveSelectedDependency(listBox As ListBox, target As ObservableCollection(Of DependencyEditorRow), delta As Integer)
        Dim selected As DependencyEditorRow = TryCast(listBox.SelectedItem, DependencyEditorRow)
        If (selected Is Nothing) Then
            Return
        End If
        Dim currentIndex As Integer = target.IndexOf(selected)
        Dim newIndex As Integer = currentIndex + delta
        If (newIndex < 0 OrElse newIndex >= target.Count) Then
            Return
        End If
        target.Move(currentIndex, newIndex)
        PackageMetadataEditorWindow.RenumberDependencies(target)
        listBox.SelectedItem = selected
    End Sub

    ''' <summary>
    ''' Rewrites Order to position plus one for every row; ValidateDependencies and
    ''' BuildDependencyArray depend on this.
    ''' </summary>
    Private Shared Sub RenumberDependencies(items As ObservableCollection(Of DependencyEditorRow))
        Dim i As Integer = 0
        Do While (i <= (items.Count - 1))
            items(i).Order = i + 1
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns the first problem or an empty string. Orders must run 1..n in list order, every row
    ''' needs product and version, and pairs must be unique ignoring case.
    ''' </summary>
    Private Shared Function ValidateDependencies(items As ObservableCollection(Of DependencyEditorRow), listName As String) As String
        Dim unique As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim i As Integer = 0
        Do While (i <= (items.Count - 1))
            Dim item As DependencyEditorRow = items(i)
            If (item.Order <> (i + 1)) Then
                Return $"{listName} dependency order is invalid."
            End If
            If (String.IsNullOrWhiteSpace(item.Product) OrElse String.IsNullOrWhiteSpace(item.Version)) Then
                Return $"{listName} has a dependency without product/version."
            End If
            ' The null-character separator keeps pairs like ("ab","c") and ("a","bc") from making
            ' the same key.
            If Not unique.Add($"{item.Product}{ControlChars.NullChar}{item.Version}") Then
                Return $"{listName} has a duplicate dependency."
            End If
            i += 1
        Loop
        Return String.Empty
    End Function

    ''' <summary>
    ''' Unknown or empty products clear the version choices. Otherwise the first version is
    ''' selected; the sort is text-based, so "10.0" comes before "9.0".
    ''' </summary>
    Private Sub PopulateDependencyVersions(productBox As ComboBox, dependencyVersionBox As ComboBox)
        Dim product As String = TryCast(productBox.SelectedItem, String)
        Dim versions As List(Of String) = Nothing
        If (String.IsNullOrWhiteSpace(product) OrElse Not Me._packageVersionsByProduct.TryGetValue(product, versions)) Then
            dependencyVersionBox.ItemsSource = Nothing
        Else
            dependencyVersionBox.ItemsSource = versions
            If (versions.Count > 0) Then
                dependencyVersionBox.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blank text gives an empty list and success. Commas, spaces and tabs all separate values, and
    ''' empty pieces are dropped: "0, 5\t7" gives [0, 5, 7]. The first piece that is not an integer,
    ''' e.g. "x" in "0,x", fails with a message naming it.
    ''' </summary>
    Private Shared Function TryParseExitCodes(value As String, ByRef codes As List(Of Integer), ByRef errorMessage As String) As Boolean
        codes = New List(Of Integer)()
        errorMessage = String.Empty
        If String.IsNullOrWhiteSpace(value) Then
            Return True
        End If
        Dim str = value.Split(New Char() {","c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        For Each part In str
            Dim num As Integer
            If Not Integer.TryParse(part.Trim, num) Then
                errorMessage = $"Exit code '{part}' is not a valid integer."
                Return False
            End If
            codes.Add(num)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns a top-level string property or an empty string. Blank, "-", non-object, non-string
    ''' or malformed JSON all yield empty, which the reboot normalizers turn into their defaults.
    ''' </summary>
    Private Shared Function ReadJsonProperty(json As String, propertyName As String) As String
        If (String.IsNullOrWhiteSpace(json) OrElse String.Equals(json.Trim, "-", StringComparison.Ordinal)) Then
            Return String.Empty
        End If
        Try
            Using document As JsonDocument = JsonDocument.Parse(json)
                Dim valueElement As JsonElement
                If (document.RootElement.ValueKind = JsonValueKind.Object) AndAlso document.RootElement.TryGetProperty(propertyName, valueElement) AndAlso valueElement.ValueKind = JsonValueKind.String Then
                    Return If(valueElement.GetString, String.Empty)
                End If
            End Using
        Catch ex As JsonException
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Non-string or missing properties give an empty string, never null.
    ''' </summary>
    Private Shared Function ReadString(root As JsonElement, propertyName As String) As String
        Dim valueElement As JsonElement
        If (root.TryGetProperty(propertyName, valueElement) AndAlso valueElement.ValueKind = JsonValueKind.String) Then
            Return If(valueElement.GetString, String.Empty)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Each tuple is (name, value). Blank values are omitted and others trimmed, so ("when", "")
    ''' adds nothing to the output object.
    ''' </summary>
    Private Shared Function BuildObjectJson(ParamArray values As ValueTuple(Of String, String)()) As String
        Dim obj As JsonObject = New JsonObject()
        For Each item In values
            If Not String.IsNullOrWhiteSpace(item.Item2) Then
                obj(item.Item1) = item.Item2.Trim
            End If
        Next
        Return obj.ToJsonString(New JsonSerializerOptions With {
            .WriteIndented = True
        })
    End Function

    ''' <summary>
    ''' Works only when items are ComboBoxItems with string tags; a null combo, no selection or a
    ''' non-string tag returns an empty string.
    ''' </summary>
    Private Shared Function GetSelectedComboTag(comboBox As ComboBox) As String
        Dim selectedItem As ComboBoxItem = TryCast(comboBox?.SelectedItem, ComboBoxItem)
        If (selectedItem Is Nothing) Then
            Return String.Empty
        End If
        Return If(TryCast(selectedItem.Tag, String), String.Empty)
    End Function

    ''' <summary>
    ''' The plain command fields are shown only when the type is neither MSI nor MSIX; in those
    ''' modes the helper panels generate the commands.
    ''' </summary>
    Private Sub UpdatePackageTypeModeVisibility()
        Dim isMsi As Boolean = Me.IsMsiMode
        Dim isMsix As Boolean = Me.IsMsixMode
        Me.MsiCommandHelperPanel.Visibility = If(isMsi, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        Me.MsixCommandHelperPanel.Visibility = If(isMsix, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        Me.CommandScriptFieldsPanel.Visibility = If(isMsi OrElse isMsix, System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
    End Sub

    Private Function IsMsiMode() As Boolean
        Return String.Equals(Me.GetSelectedComboTag(Me.PackageTypeBox), "msi", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsMsixMode() As Boolean
        Return String.Equals(Me.GetSelectedComboTag(Me.PackageTypeBox), "msix", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The MSI path comes from the install command's /i argument, else the uninstall command's /x.
    ''' Install-only tokens are split into property-like tokens (one per line) and other arguments
    ''' (space-joined). The flag keeps the change handler from regenerating commands during these
    ''' writes.
    ''' </summary>
    Private Sub InferMsiHelperFieldsFromCommands()
        Me._isUpdatingMsiHelper = True
        Try
            Dim installCommand As String = If(Me.InstallCommandBox.Text, String.Empty)
            Dim uninstallCommand As String = If(Me.UninstallCommandBox.Text, String.Empty)
            Dim msiPath As String = FirstNonEmpty(PackageEditorUtilities.ExtractMsiPathFromCommand(installCommand, "/i"), PackageEditorUtilities.ExtractMsiPathFromCommand(uninstallCommand, "/x"))
            Me.MsiFilePathBox.Text = msiPath
            PackageEditorUtilities.SetComboSelectedTag(Me.MsiUiModeBox, PackageEditorUtilities.InferMsiUiModeFromCommand(installCommand))
            Dim installOnlyTokens As List(Of String) = PackageEditorUtilities.ExtractMsiInstallOnlyTokens(installCommand)
            Me.MsiAdditionalArgsBox.Text = String.Join(" ", installOnlyTokens.Where(Function(token) Not PackageEditorUtilities.LooksLikeMsiProperty(token)))
            Me.MsiPropertiesBox.Text = String.Join(Environment.NewLine, installOnlyTokens.Where(Function(token) PackageEditorUtilities.LooksLikeMsiProperty(token)))
        Finally
            Me._isUpdatingMsiHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without an MSI path, so clearing the path leaves the current commands as they
    ''' are. Besides both commands, it copies the MSI exit-code boxes into the main ones that are
    ''' validated and saved.
    ''' </summary>
    Private Sub ApplyMsiGeneratedCommands()
        If Me._isUpdatingMsiHelper Then
            Return
        End If
        Dim msiPath As String = (If(Me.MsiFilePathBox.Text, String.Empty)).Trim
        If String.IsNullOrWhiteSpace(msiPath) Then
            Return
        End If
        Me._isUpdatingMsiHelper = True
        Try
            Me.InstallCommandBox.Text = Me.BuildMsiCommand(msiPath, "/i", True)
            Me.UninstallCommandBox.Text = Me.BuildMsiCommand(msiPath, "/x", False)
            Me.InstallExitCodesBox.Text = Me.MsiInstallExitCodesBox.Text.Trim
            Me.UninstallExitCodesBox.Text = Me.MsiUninstallExitCodesBox.Text.Trim
        Finally
            Me._isUpdatingMsiHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds msiexec.exe, the switch, the quoted normalized path, the UI switch when present, and
    ''' /norestart. Only the install command ("/i", True) adds extra arguments and properties; the
    ''' uninstall command ("/x", False) never gets them.
    ''' </summary>
    Private Function BuildMsiCommand(msiPath As String, operationSwitch As String, includeInstallOnlyArguments As Boolean) As String
        Dim path As String = PackageEditorUtilities.NormalizeMsiPathForCommand(msiPath)
        Dim builder As StringBuilder = New StringBuilder()
        builder.Append("msiexec.exe ")
        builder.Append(operationSwitch)
        builder.Append(" """)
        builder.Append(path)
        builder.Append("""")
        Dim uiMode As String = Me.GetMsiUiModeSwitch
        If Not String.IsNullOrWhiteSpace(uiMode) Then
            builder.Append(" ")
            builder.Append(uiMode)
        End If
        builder.Append(" /norestart")
        If includeInstallOnlyArguments Then
            Dim additionalArgs As String = (If(Me.MsiAdditionalArgsBox.Text, String.Empty)).Trim
            If Not String.IsNullOrWhiteSpace(additionalArgs) Then
                builder.Append(" ")
                builder.Append(additionalArgs)
            End If
            For Each value In PackageEditorUtilities.BuildMsiPropertyArguments(Me.MsiPropertiesBox.Text)
                builder.Append(" ")
                builder.Append(value)
            Next
        End If
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Maps tags case-insensitively: qb gives /qb, quiet gives /quiet, default gives no switch, and
    ''' any other tag, including none, gives /qn.
    ''' </summary>
    Private Function GetMsiUiModeSwitch() As String
        Dim uiMode As String = Me.GetSelectedComboTag(Me.MsiUiModeBox).ToLowerInvariant
        If uiMode = "qb" Then
            Return "/qb"
        End If
        If uiMode = "quiet" Then
            Return "/quiet"
        End If
        If uiMode = "default" Then
            Return String.Empty
        End If
        Return "/qn"
    End Function

    ''' <summary>
    ''' Fills only empty boxes with "0, 3010", so user values stay. The flag keeps these writes from
    ''' triggering the MSIX change handler.
    ''' </summary>
    Private Sub EnsureMsixExpectedExitCodeDefaults()
        If Not Me.IsMsixMode Then
            Return
        End If
        Me._isUpdatingMsixHelper = True
        Try
            If String.IsNullOrWhiteSpace(Me.MsixInstallExitCodesBox.Text) Then
                Me.MsixInstallExitCodesBox.Text = "0, 3010"
            End If
            If String.IsNullOrWhiteSpace(Me.MsixUninstallExitCodesBox.Text) Then
                Me.MsixUninstallExitCodesBox.Text = "0, 3010"
            End If
        Finally
            Me._isUpdatingMsixHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' Parses the existing install and uninstall commands back into MSIX helper fields.
    ''' Skip-license is checked if "-SkipLicense" appears anywhere in the install command. Recording
    ''' the current path|architecture key keeps auto-detection from replacing a loaded name until
    ''' path or architecture changes.
    ''' </summary>
    Private Sub InferMsixHelperFieldsFromCommands()
        Me._isUpdatingMsixHelper = True
        Try
            Dim packagePath As String = PackageEditorUtilities.ExtractPowerShellArgumentValue(Me.InstallCommandBox.Text, "-PackagePath")
            Me.MsixFilePathBox.Text = PackageEditorUtilities.NormalizePackageContentPathForEditor(packagePath)
            Me.MsixSkipLicenseBox.IsChecked = New Boolean?(Me.InstallCommandBox.Text.IndexOf("-SkipLicense", StringComparison.OrdinalIgnoreCase) >= 0)
            Me.MsixLicensePathBox.Text = PackageEditorUtilities.NormalizePackageContentPathForEditor(PackageEditorUtilities.ExtractPowerShellArgumentValue(Me.InstallCommandBox.Text, "-LicensePath"))
            Me.MsixProvisionedPackageNameBox.Text = PackageEditorUtilities.ExtractPowerShellArgumentValue(Me.UninstallCommandBox.Text, "-PackageName")
            Me._msixProvisionedPackageNameAutoFilled = False
            Me._lastMsixProvisionedPackageAutoFillKey = $"{(If(Me.MsixFilePathBox.Text, String.Empty)).Trim}|{Me.GetSelectedComboTag(Me.ArchitectureBox)}"
        Finally
            Me._isUpdatingMsixHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without an MSIX path. The uninstall command is replaced only when a provisioned
    ''' package name exists, otherwise the current one stays; the MSIX exit codes are then copied
    ''' into the main boxes.
    ''' </summary>
    Private Sub ApplyMsixGeneratedCommands()
        If Me._isUpdatingMsixHelper Then
            Return
        End If
        Dim msixPath As String = (If(Me.MsixFilePathBox.Text, String.Empty)).Trim
        If String.IsNullOrWhiteSpace(msixPath) Then
            Return
        End If
        Me._isUpdatingMsixHelper = True
        Try
            Me.InstallCommandBox.Text = Me.BuildMsixInstallCommand(msixPath)
            Dim uninstallCommand As String = Me.BuildMsixUninstallCommand
            If Not String.IsNullOrWhiteSpace(uninstallCommand) Then
                Me.UninstallCommandBox.Text = uninstallCommand
            End If
            Me.InstallExitCodesBox.Text = Me.MsixInstallExitCodesBox.Text.Trim
            Me.UninstallExitCodesBox.Text = Me.MsixUninstallExitCodesBox.Text.Trim
        Finally
            Me._isUpdatingMsixHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' A null check state counts as skip-license. A license path is added only when skip-license is
    ''' off and a path is given. Dependency paths are one per line and are each quoted and joined
    ''' with commas, e.g. two lines give "-DependencyPackagePath 'a','b'" once quoted.
    ''' </summary>
    Private Function BuildMsixInstallCommand(msixPath As String) As String
        Dim builder As StringBuilder = New StringBuilder()
        builder.Append("Add-AppxProvisionedPackage -Online -PackagePath ")
        builder.Append(PackageEditorUtilities.PowerShellQuotedPackageContentPath(msixPath))
        If Me.MsixSkipLicenseBox.IsChecked.GetValueOrDefault(True) Then
            builder.Append(" -SkipLicense")
        Else
            Dim licensePath As String = (If(Me.MsixLicensePathBox.Text, String.Empty)).Trim
            If Not String.IsNullOrWhiteSpace(licensePath) Then
                builder.Append(" -LicensePath ")
                builder.Append(PackageEditorUtilities.PowerShellQuotedPackageContentPath(licensePath))
            End If
        End If
        Dim dependencyPaths As List(Of String) = PackageEditorUtilities.GetNonEmptyLines(Me.MsixDependencyPathsBox.Text)
        If dependencyPaths.Count > 0 Then
            builder.Append(" -DependencyPackagePath ")
            builder.Append(String.Join(",", dependencyPaths.Select(Function(path) PackageEditorUtilities.PowerShellQuotedPackageContentPath(path))))
        End If
        Dim additionalArgs As String = (If(Me.MsixAdditionalArgsBox.Text, String.Empty)).Trim
        If Not String.IsNullOrWhiteSpace(additionalArgs) Then
            builder.Append(" ")
            builder.Append(additionalArgs)
        End If
        Return PackageEditorUtilities.BuildPowerShellCommand(builder.ToString)
    End Function

    ''' <summary>
    ''' Returns an empty string without a package name so ApplyMsixGeneratedCommands keeps the
    ''' existing uninstall command.
    ''' </summary>
    Private Function BuildMsixUninstallCommand() As String
        Dim packageName As String = (If(Me.MsixProvisionedPackageNameBox.Text, String.Empty)).Trim
        If String.IsNullOrWhiteSpace(packageName) Then
            Return String.Empty
        End If
        Return PackageEditorUtilities.BuildPowerShellCommand($"Remove-AppxProvisionedPackage -Online -PackageName {PackageEditorUtilities.ToPowerShellSingleQuotedLiteral(packageName)}")
    End Function

    ''' <summary>
    ''' Skips a typed name unless path or architecture changed since the last attempt, and tries
    ''' again whenever the box is empty or holds a detected name. Detection reads the file itself,
    ''' so only a rooted path to an existing local file works. For example "C:\pkgs\app.msix" with
    ''' x64 gives the key "C:\pkgs\app.msix|x64". Every attempt records its key, so a failure is not
    ''' retried for the same key while a typed name is present.
    ''' </summary>
    Private Function TryAutoFillMsixProvisionedPackageName() As Boolean
        Dim msixPath As String = (If(Me.MsixFilePathBox.Text, String.Empty)).Trim
        If String.IsNullOrWhiteSpace(msixPath) Then
            Return False
        End If
        Dim autoFillKey As String = $"{msixPath}|{Me.GetSelectedComboTag(Me.ArchitectureBox)}"
        Dim currentPackageName As String = (If(Me.MsixProvisionedPackageNameBox.Text, String.Empty)).Trim
        Dim differentInstallPath As Boolean = Not String.Equals(Me._lastMsixProvisionedPackageAutoFillKey, autoFillKey, StringComparison.OrdinalIgnoreCase)
        If (Not String.IsNullOrWhiteSpace(currentPackageName) AndAlso Not Me._msixProvisionedPackageNameAutoFilled AndAlso Not differentInstallPath) Then
            Return False
        End If
        ' Surrounding double quotes are stripped before checking the path, so a quoted path can
        ' still pass the file test.
        Dim trimmedPath As String = msixPath.Trim(ControlChars.Quote)
        If (Not System.IO.Path.IsPathRooted(trimmedPath) OrElse Not System.IO.File.Exists(trimmedPath)) Then
            If Me.MsixUninstallHintText IsNot Nothing Then
                Me.MsixUninstallHintText.Text = "Could not auto-detect provisioned package name from live server metadata. You can supply it manually."
            End If
            Me._lastMsixProvisionedPackageAutoFillKey = autoFillKey
            Return False
        End If
        Dim packageName As String = String.Empty
        Dim errorMessage As String = String.Empty
        If MsixPackageIdentityHelper.TryGetProvisionedPackageName(trimmedPath, Me.GetSelectedComboTag(Me.ArchitectureBox), packageName, errorMessage) Then
            ' Written under the MSIX flag so the text-changed handler does not mark the detected
            ' name as typed.
            Me._isUpdatingMsixHelper = True
            Try
                Me.MsixProvisionedPackageNameBox.Text = packageName
            Finally
                Me._isUpdatingMsixHelper = False
            End Try
            Me._msixProvisionedPackageNameAutoFilled = True
            Me._lastMsixProvisionedPackageAutoFillKey = autoFillKey
            Me.MsixUninstallHintText.Text = "Provisioned package name auto-detected. Required for generated provisioned-package removal."
            Return True
        End If
        If Me.MsixUninstallHintText IsNot Nothing Then
            Me.MsixUninstallHintText.Text = $"Could not auto-detect provisioned package name. You can supply it manually. {errorMessage}".Trim
        End If
        Me._lastMsixProvisionedPackageAutoFillKey = autoFillKey
        Return False
    End Function

    ''' <summary>
    ''' Blank gives "none", legacy "ifRequired" and "always" map to combo tags, and any other value
    ''' passes unchanged, selecting nothing if no combo item has that tag.
    ''' </summary>
    Private Shared Function NormalizeRebootBehaviourForEditor(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "none"
        End If
        If String.Equals(value, "ifRequired", StringComparison.OrdinalIgnoreCase) Then
            Return "rebootIfRequired"
        End If
        If String.Equals(value, "always", StringComparison.OrdinalIgnoreCase) Then
            Return "alwaysReboot"
        End If
        Return value
    End Function

    ''' <summary>
    ''' Blank gives "waitForNextBoot", "immediateIfNoUser" maps to "immediate", and any other value
    ''' is left unchanged.
    ''' </summary>
    Private Shared Function NormalizeRebootWhenForEditor(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "waitForNextBoot"
        End If
        If String.Equals(value, "immediateIfNoUser", StringComparison.OrdinalIgnoreCase) Then
            Return "immediate"
        End If
        Return value
    End Function

    ''' <summary>
    ''' Whitespace-only primaries count as empty; a null fallback becomes an empty string.
    ''' </summary>
    Private Shared Function FirstNonEmpty(primary As String, fallback As String) As String
        If Not String.IsNullOrWhiteSpace(primary) Then
            Return primary
        End If
        Return If(fallback, String.Empty)
    End Function

    ''' <summary>
    ''' Async Sub started by the constructor. Each product maps to its distinct non-blank versions
    ''' sorted ignoring case; Product wins over PackageId. Both product combos share one sorted
    ''' list. Failures and cancellation appear only in StatusText.
    ''' </summary>
    Private Async Sub LoadDependencyChoicesAsync()
        Try
            Dim packages As PackageListResponseDto = Await Me._adminConnection.GetPackagesAsync(Me._cancellationToken)
            Me._packageVersionsByProduct.Clear
            If packages IsNot Nothing Then
                For Each pkg In packages.Packages
                    Dim product As String = PackageMetadataEditorWindow.FirstNonEmpty(pkg.Product, pkg.PackageId)
                    If Not String.IsNullOrWhiteSpace(product) Then
                        Dim versions As List(Of String) = If(pkg.Versions, New List(Of PackageVersionSummaryDto)).Select(Function(version) version.Version).Where(Function(version) Not String.IsNullOrWhiteSpace(version)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(version) version, StringComparer.OrdinalIgnoreCase).ToList()
                        Me._packageVersionsByProduct(product) = versions
                    End If
                Next
            End If
            Dim products As List(Of String) = Me._packageVersionsByProduct.Keys.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
            Me.InstallBeforeProductBox.ItemsSource = products
            Me.InstallAfterProductBox.ItemsSource = products
        Catch ex As OperationCanceledException
            Me.StatusText.Text = "Package list loading was cancelled."
        Catch ex As Exception
            Me.StatusText.Text = $"Dependency package list unavailable. {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Needs both the original id and version, so a package without them has no content choices.
    ''' The current helper paths are read before the await so they can be kept in the lists.
    ''' </summary>
    Private Async Sub LoadPackageContentListAsync()
        If String.IsNullOrWhiteSpace(Me._originalPackageId) OrElse String.IsNullOrWhiteSpace(Me._originalVersion) Then
            Return
        End If
        Dim selectedMsiPath As String = (If(Me.MsiFilePathBox.Text, String.Empty)).Trim
        Dim selectedMsixPath As String = (If(Me.MsixFilePathBox.Text, String.Empty)).Trim
        Try
            Dim response As PackageContentListResponseDto = Await Me._adminConnection.GetPackageContentListAsync(Me._originalPackageId, Me._originalVersion, Me._cancellationToken)
            If response Is Nothing OrElse Not response.Success Then
                Return
            End If
            ' Both helper flags are raised while lists and texts are replaced, so helper change
            ' handlers return early and commands are not rebuilt or marked dirty.
            Me._isUpdatingMsiHelper = True
            Me._isUpdatingMsixHelper = True
            Try
                Me._msiContentFiles.Clear
                Me._msixContentFiles.Clear
                ' Only .msi entries are listed, slashes turned into backslashes, then deduplicated
                ' and sorted ignoring case, e.g. "bin/Setup.msi" becomes "bin\Setup.msi".
                For Each filePath As String In response.Entries.Where(Function(candidate) candidate IsNot Nothing AndAlso candidate.RelativePath.EndsWith(".msi", StringComparison.OrdinalIgnoreCase)).Select(Function(candidate) candidate.RelativePath.Replace("/"c, "\"c)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase)
                    Me._msiContentFiles.Add(filePath)
                Next
                For Each filePath As String In response.Entries.Where(Function(candidate) candidate IsNot Nothing AndAlso PackageEditorUtilities.IsMsixPackageFile(candidate.RelativePath)).Select(Function(candidate) candidate.RelativePath.Replace("/"c, "\"c)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase)
                    Me._msixContentFiles.Add(filePath)
                Next
                ' A current path missing from the server listing is put first so the combo can
                ' still show it.
                If (Not String.IsNullOrWhiteSpace(selectedMsiPath) AndAlso Not Me._msiContentFiles.Contains(selectedMsiPath)) Then
                    Me._msiContentFiles.Insert(0, selectedMsiPath)
                End If
                If (Not String.IsNullOrWhiteSpace(selectedMsixPath) AndAlso Not Me._msixContentFiles.Contains(selectedMsixPath)) Then
                    Me._msixContentFiles.Insert(0, selectedMsixPath)
                End If
                ' Text is restored before SelectedItem because replacing the items can change what
                ' the editable combo shows.
                If Not String.IsNullOrWhiteSpace(selectedMsiPath) Then
                    Me.MsiFilePathBox.Text = selectedMsiPath
                    Dim selected As String = Me._msiContentFiles.FirstOrDefault(Function(path) String.Equals(path, selectedMsiPath, StringComparison.OrdinalIgnoreCase))
                    If selected IsNot Nothing Then
                        Me.MsiFilePathBox.SelectedItem = selected
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(selectedMsixPath) Then
                    Me.MsixFilePathBox.Text = selectedMsixPath
                    Dim selected As String = Me._msixContentFiles.FirstOrDefault(Function(path) String.Equals(path, selectedMsixPath, StringComparison.OrdinalIgnoreCase))
                    If selected IsNot Nothing Then
                        Me.MsixFilePathBox.SelectedItem = selected
                    End If
                End If
            Finally
                Me._isUpdatingMsiHelper = False
                Me._isUpdatingMsixHelper = False
            End Try
        Catch ex As OperationCanceledException
            Return
        Catch ex As Exception
            ' On failure other than cancellation, the current paths are still added so the combos
            ' show them; the helper flags are not raised on this path.
            If (Not String.IsNullOrWhiteSpace(selectedMsiPath) AndAlso Not Me._msiContentFiles.Contains(selectedMsiPath)) Then
                Me._msiContentFiles.Add(selectedMsiPath)
                Me.MsiFilePathBox.Text = selectedMsiPath
            End If
            If (Not String.IsNullOrWhiteSpace(selectedMsixPath) AndAlso Not Me._msixContentFiles.Contains(selectedMsixPath)) Then
                Me._msixContentFiles.Add(selectedMsixPath)
                Me.MsixFilePathBox.Text = selectedMsixPath
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates, asks to confirm a version change, then requests a reason before saving. The save
    ''' is addressed by the original id and version while the DTO carries the new version. On
    ''' success the reply is reloaded, which resets the original values, so a later save targets the
    ''' saved record.
    ''' </summary>
    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If Me._isSaving Then
            Return
        End If
        Dim clientError As String = Me.ValidateClientFields
        If Not String.IsNullOrWhiteSpace(clientError) Then
            Me.StatusText.Text = clientError
            AlverixDialogService.ShowInfo(Me, "Package Metadata", clientError)
        Else
            Dim newVersion As String = Me.VersionBox.Text.Trim
            If (Not String.Equals(newVersion, Me._originalVersion, StringComparison.OrdinalIgnoreCase) AndAlso Not AlverixDialogService.Confirm(Me, "Save Version Metadata", $"Saving metadata for version {newVersion} will preserve {Me._originalVersion}. Continue?")) Then
                Return
            End If
            Dim promptResult As StudioReasonPromptResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, Me._adminConnection, "package.metadata.update", "Save Package Metadata", $"{Me._originalPackageId} {Me._originalVersion}", Me._cancellationToken)
            If promptResult.Cancelled Then
                Me.StatusText.Text = "Save was cancelled."
            Else
                ' Set only after the prompts, so the guard covers the server call; Finally always
                ' clears it and re-enables the button.
                Me._isSaving = True
                Me.SaveButton.IsEnabled = False
                Me.StatusText.Text = "Saving package metadata..."
                Try
                    Dim metadata As PackageMetadataDto = Me.BuildMetadata
                    Dim response As PackageMetadataUpdateResponseDto = Await Me._adminConnection.UpdatePackageMetadataAsync(Me._originalPackageId, Me._originalVersion, metadata, Me._cancellationToken, promptResult.Reason)
                    If response Is Nothing OrElse Not response.Success Then
                        Dim message As String
                        message = If(response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Message), "Package metadata could not be saved.", response.Message)
                        Me.StatusText.Text = message
                        AlverixDialogService.ShowWarning(Me, "Package Metadata", message)
                    Else
                        Me.LoadPackage(response.Package)
                        Me.StatusText.Text = If(String.IsNullOrWhiteSpace(response.Message), "Package metadata saved.", response.Message)
                        RaiseEvent MetadataSaved(Me, response)
                    End If
                Catch ex As OperationCanceledException
                    Me.StatusText.Text = "Save was cancelled."
                Catch ex As Exception
                    Me.StatusText.Text = $"Save failed. {ex.Message}"
                    AlverixDialogService.ShowWarning(Me, "Package Metadata", Me.StatusText.Text)
                Finally
                    Me._isSaving = False
                    Me.SaveButton.IsEnabled = True
                End Try
            End If
        End If
    End Sub
End Class
End Namespace
