' Builds and saves the package editor's draft manifest, generating installer commands from the
' selected MSI or MSIX content beforehand. For MSI client upgrades it finds a helper executable
' under the content root, reads product metadata from the MSI over late-bound Windows Installer
' COM, and hashes the MSI so the command pins version and SHA-256. For MSIX it composes
' Add/Remove-AppxProvisionedPackage commands from helper fields, can parse existing commands back
' into those fields, and auto-detects the provisioned package name once per file and architecture
' pair. Saving validates every field, writes package.json, then rewrites a .draft.json sidecar
' that keeps the original creation time and source.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Common.Model
Imports Alverix.Studio.Services
Imports Microsoft.Win32
Imports NLog

Namespace Shell

Partial Public Class PackageEditorWindow
    Inherits Window

    ''' <summary>
    ''' Returns an empty string whenever any input is missing, so callers can treat empty as "cannot
    ''' generate": no MSI selected, no helper under the content root, MSI file absent, or no version
    ''' from either the box or the MSI.
    ''' </summary>
    Private Function BuildClientUpgradeInstallCommand() As String
        Dim selectedMsiFile = TryCast(MsiFileBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedMsiFile) Then
            Return String.Empty
        End If

        Dim helperPath = FindClientUpgradeHelperRelativePath()
        If String.IsNullOrWhiteSpace(helperPath) Then
            Return String.Empty
        End If

        Dim msiFullPath = Path.Combine(_contentRoot, selectedMsiFile.Replace("/"c, Path.DirectorySeparatorChar))
        If Not File.Exists(msiFullPath) Then
            Return String.Empty
        End If

        ' The typed version wins; the MSI's ProductVersion is read only when the box is blank, and
        ' a blank result from both aborts.
        Dim expectedVersion = If(VersionBox.Text, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(expectedVersion) Then
            expectedVersion = TryReadMsiMetadata(msiFullPath).ProductVersion
        End If

        If String.IsNullOrWhiteSpace(expectedVersion) Then
            Return String.Empty
        End If

        Dim msiHash = CalculateSha256(msiFullPath)
        ' Doubled braces emit a literal {PackageContent} token, and paths are switched to
        ' backslashes. Example: helper "tools/Alverix.ClientUpgradeHelper.exe" and MSI
        ' "client.msi" give "{PackageContent}\tools\Alverix.ClientUpgradeHelper.exe" --msi
        ' "{PackageContent}\client.msi" --expected-version 1.2.0 --expected-sha256 <64 hex chars>.
        Return String.Format("""{{PackageContent}}\{0}"" --msi ""{{PackageContent}}\{1}"" --expected-version {2} --expected-sha256 {3}",
            helperPath.Replace("/"c, "\"c), selectedMsiFile.Replace("/"c, "\"c), QuoteCommandArgument(expectedVersion), msiHash)
    End Function

    ''' <summary>
    ''' In client upgrade mode the product name is forced to the fixed client name even over user
    ''' text; otherwise product and version are filled only when blank. MarkDirty runs only if a box
    ''' was actually written.
    ''' </summary>
    Private Sub TryAutoFillMsiPackageMetadata()
        Dim selectedMsiFile = TryCast(MsiFileBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedMsiFile) Then
            Return
        End If

        Dim fullPath = Path.Combine(_contentRoot, selectedMsiFile.Replace("/"c, Path.DirectorySeparatorChar))
        If Not File.Exists(fullPath) Then
            Return
        End If

        Dim metadata = TryReadMsiMetadata(fullPath)
        Dim changed = False
        If IsClientUpgradeMode() AndAlso Not String.Equals(ProductBox.Text.Trim(), "Alverix Client", StringComparison.OrdinalIgnoreCase) Then
            ProductBox.Text = "Alverix Client"
            changed = True
        ElseIf String.IsNullOrWhiteSpace(ProductBox.Text) AndAlso Not String.IsNullOrWhiteSpace(metadata.ProductName) Then
            ProductBox.Text = metadata.ProductName
            changed = True
        End If

        If String.IsNullOrWhiteSpace(VersionBox.Text) AndAlso Not String.IsNullOrWhiteSpace(metadata.ProductVersion) Then
            VersionBox.Text = metadata.ProductVersion
            changed = True
        End If

        If changed Then
            MarkDirty()
        End If
    End Sub


    Private Function HasClientUpgradeHelperContentFile() As Boolean
        Return Not String.IsNullOrWhiteSpace(FindClientUpgradeHelperRelativePath())
    End Function

    Private Function FindClientUpgradeHelperRelativePath() As String
        If Not Directory.Exists(_contentRoot) Then
            Return String.Empty
        End If

        ' Searches all subdirectories and sorts ordinally ignoring case, so when several copies
        ' exist the same one is picked on every call.
        Dim fullPath = Directory.EnumerateFiles(_contentRoot, "Alverix.ClientUpgradeHelper.exe", SearchOption.AllDirectories) _
            .OrderBy(Function(path) path, StringComparer.OrdinalIgnoreCase) _
            .FirstOrDefault()
        If String.IsNullOrWhiteSpace(fullPath) Then
            Return String.Empty
        End If

        ' Forward slashes keep the stored path in the editor's form, e.g. "tools/x.exe"; the
        ' command builder turns them back into backslashes.
        Return Path.GetRelativePath(_contentRoot, fullPath).Replace("\"c, "/"c)
    End Function

    Private Shared Function CalculateSha256(path As String) As String
        Using stream = File.OpenRead(path)
            ' Convert.ToHexString yields uppercase hex, so the digest is always 64 uppercase
            ' characters.
            Return Convert.ToHexString(SHA256.HashData(stream))
        End Using
    End Function

    ''' <summary>
    ''' Leaves plain tokens untouched, e.g. 1.2.0 stays 1.2.0. Text with whitespace or a double
    ''' quote is wrapped in quotes with inner quotes backslash-escaped, so 1.2 beta becomes "1.2
    ''' beta". Empty or Nothing becomes a pair of quotes so the argument slot is not lost.
    ''' </summary>
    Private Shared Function QuoteCommandArgument(value As String) As String
        Dim text = If(value, String.Empty)
        If text.Length = 0 Then
            Return """"""
        End If
        If text.Any(Function(ch) Char.IsWhiteSpace(ch)) OrElse text.Contains(""""c) Then
            Return """" & text.Replace("""", "\""") & """"
        End If
        Return text
    End Function

    ''' <summary>
    ''' Any failure, including a missing Windows Installer COM registration, yields a metadata
    ''' object with blank fields rather than an exception; callers must handle blank ProductName and
    ''' ProductVersion.
    ''' </summary>
    Private Shared Function TryReadMsiMetadata(msiPath As String) As MsiMetadata
        Dim metadata As New MsiMetadata()

        Try
            Dim installerType As Type = Type.GetTypeFromProgID("WindowsInstaller.Installer")

            If installerType Is Nothing Then
                Return metadata
            End If

            Dim installer As Object = Activator.CreateInstance(installerType)
            ' Late binding through the ProgID avoids an interop assembly; open mode 0 opens the
            ' database read-only.
            Dim database As Object = installerType.InvokeMember("OpenDatabase", Reflection.BindingFlags.InvokeMethod, Nothing, installer, New Object() {msiPath, 0})

            Try
                metadata.ProductName = ReadMsiProperty(database, "ProductName")
                metadata.ProductVersion = ReadMsiProperty(database, "ProductVersion")
            Finally
                ' Both COM objects are released in Finally so the MSI file handle is let go even
                ' when a property read throws.
                If database IsNot Nothing Then

                    Marshal.FinalReleaseComObject(database)
                End If

                If installer IsNot Nothing Then
                    Marshal.FinalReleaseComObject(installer)
                End If
            End Try
        Catch ex As Exception
            Logger.Debug(ex, "Could not read MSI metadata. Path={0}", msiPath)
        End Try

        Return metadata
    End Function

    Private Shared Function ReadMsiProperty(database As Object, propertyName As String) As String
        If database Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return String.Empty
        End If

        Dim databaseType As Type = database.GetType()
        ' Single quotes in the property name are doubled so it stays a single SQL string literal
        ' in the MSI query.
        Dim sql = $"SELECT `Value` FROM `Property` WHERE `Property`='{propertyName.Replace("'", "''")}'"
        Dim view As Object = databaseType.InvokeMember("OpenView", Reflection.BindingFlags.InvokeMethod, Nothing, database, New Object() {sql})

        Try
            view.GetType().InvokeMember("Execute", Reflection.BindingFlags.InvokeMethod, Nothing, view, Nothing)
            Dim record As Object = view.GetType().InvokeMember("Fetch", Reflection.BindingFlags.InvokeMethod, Nothing, view, Nothing)

            If record Is Nothing Then
                Return String.Empty
            End If

            Try
                ' MSI record fields are 1-based, so index 1 is the Value column; a non-string or
                ' missing result becomes empty and is trimmed.
                Return If(TryCast(record.GetType().InvokeMember("StringData", Reflection.BindingFlags.GetProperty, Nothing, record, New Object() {1}), String), String.Empty).Trim()
            Finally
                ' Record and view are released in nested Finally blocks, inner first, so each COM
                ' object is freed on every exit path.
                Marshal.FinalReleaseComObject(record)
            End Try
        Finally
            Marshal.FinalReleaseComObject(view)
        End Try
    End Function
    ''' <summary>
    ''' Any tag other than qb, quiet or default, including an empty one, falls through to /qn;
    ''' default returns no switch at all.
    ''' </summary>
    Private Function GetMsiUiModeSwitch() As String
        Select Case GetSelectedComboTag(MsiUiModeBox).ToLowerInvariant()
            Case "qb"
                Return "/qb"
            Case "quiet"
                Return "/quiet"
            Case "default"
                Return String.Empty
            Case Else
                Return "/qn"
        End Select
    End Function

    ''' <summary>
    ''' Fills only blank exit-code boxes with "0, 3010" and never overwrites user values; the flag
    ''' is raised around the writes and reset in Finally so it cannot stay set after a throw.
    ''' </summary>
    Private Sub EnsureMsixExpectedExitCodeDefaults()
        If Not IsMsixMode() OrElse MsixInstallExitCodesBox Is Nothing Then
            Return
        End If

        _isUpdatingMsixHelper = True
        Try
            If String.IsNullOrWhiteSpace(MsixInstallExitCodesBox.Text) Then
                MsixInstallExitCodesBox.Text = "0, 3010"
            End If

            If MsixUninstallExitCodesBox IsNot Nothing AndAlso String.IsNullOrWhiteSpace(MsixUninstallExitCodesBox.Text) Then
                MsixUninstallExitCodesBox.Text = "0, 3010"
            End If
        Finally
            _isUpdatingMsixHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without touching any box when not in MSIX mode or no MSIX file is selected.
    ''' Without a provisioned package name the existing uninstall command is kept, but both
    ''' exit-code boxes are still copied from the MSIX helper fields.
    ''' </summary>
    Private Function TryApplyMsixGeneratedCommands(updateStatus As Boolean) As Boolean
        If Not IsMsixMode() Then
            Return False
        End If

        Dim installCommand = BuildMsixInstallCommand()
        If String.IsNullOrWhiteSpace(installCommand) Then
            If updateStatus Then
                StatusText.Text = "Select an MSIX package file to generate the provisioned package install command."
            End If

            Return False
        End If

        Dim uninstallCommand = BuildMsixUninstallCommand()

        _isUpdatingMsixHelper = True
        Try
            InstallCommandBox.Text = installCommand
            If Not String.IsNullOrWhiteSpace(uninstallCommand) Then
                UninstallCommandBox.Text = uninstallCommand
            End If

            InstallExitCodesBox.Text = MsixInstallExitCodesBox.Text.Trim()
            UninstallExitCodesBox.Text = MsixUninstallExitCodesBox.Text.Trim()
        Finally
            _isUpdatingMsixHelper = False
        End Try

        If updateStatus Then
            StatusText.Text = If(String.IsNullOrWhiteSpace(uninstallCommand), "MSIX install command updated. Enter a provisioned package name to generate uninstall.",
                "MSIX install and uninstall commands updated in the package manifest fields.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Defaults are applied before generation so the exit codes copied into the manifest fields are
    ''' never blank on save. Returns an error message, or an empty string on success or when not in
    ''' MSIX mode.
    ''' </summary>
    Private Function EnsureMsixGeneratedCommandsForSave() As String
        If Not IsMsixMode() Then
            Return String.Empty
        End If

        EnsureMsixExpectedExitCodeDefaults()

        If Not TryApplyMsixGeneratedCommands(updateStatus:=False) Then
            Return "Select an MSIX package file before saving an MSIX package."
        End If

        Return String.Empty
    End Function

    Private Function BuildMsixInstallCommand() As String
        Dim selectedContent = TryCast(MsixFileBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedContent) Then
            Return String.Empty
        End If

        Dim command As New StringBuilder()
        command.Append("Add-AppxProvisionedPackage -Online -PackagePath ")
        command.Append(PackageEditorUtilities.PowerShellQuotedPackageContentPath(selectedContent))

        ' A three-state check box with no value counts as checked; the license path is added only
        ' when SkipLicense is off and a path was entered.
        If MsixSkipLicenseBox.IsChecked.GetValueOrDefault(True) Then
            command.Append(" -SkipLicense")
        Else
            Dim licensePath = If(MsixLicensePathBox.Text, String.Empty).Trim()
            If Not String.IsNullOrWhiteSpace(licensePath) Then
                command.Append(" -LicensePath ")
                command.Append(PackageEditorUtilities.PowerShellQuotedPackageContentPath(licensePath))
            End If
        End If

        Dim dependencies = PackageEditorUtilities.GetNonEmptyLines(MsixDependencyPathsBox.Text)
        If dependencies.Count > 0 Then
            command.Append(" -DependencyPackagePath ")
            ' Each dependency line is quoted separately and joined with commas, giving one
            ' PowerShell array argument, e.g. 'a.appx','b.appx' after quoting.
            command.Append(String.Join(",", dependencies.Select(Function(path) PackageEditorUtilities.PowerShellQuotedPackageContentPath(path))))
        End If

        Dim additionalArgs = If(MsixAdditionalArgsBox.Text, String.Empty).Trim()
        ' Extra arguments are appended verbatim, with no quoting, after all generated switches.
        If Not String.IsNullOrWhiteSpace(additionalArgs) Then
            command.Append(" ")
            command.Append(additionalArgs)
        End If

        Return PackageEditorUtilities.BuildPowerShellCommand(command.ToString())
    End Function

    Private Function BuildMsixUninstallCommand() As String
        Dim packageName = If(MsixProvisionedPackageNameBox.Text, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(packageName) Then
            Return String.Empty
        End If

        ' The name goes through the single-quoted literal helper so it reaches PowerShell as a
        ' single argument; a blank name returns empty and leaves uninstall generation to the
        ' caller.
        Return PackageEditorUtilities.BuildPowerShellCommand($"Remove-AppxProvisionedPackage -Online -PackageName {PackageEditorUtilities.ToPowerShellSingleQuotedLiteral(packageName)}")
    End Function

    Private Function TryAutoFillMsixProvisionedPackageName() As Boolean
        Dim selectedContent = TryCast(MsixFileBox.SelectedItem, String)
        If String.IsNullOrWhiteSpace(selectedContent) Then
            Return False
        End If

        ' The key pairs content path with architecture, e.g. "apps/app.msix|x64"; a change to
        ' either triggers a fresh detection even over a manual name.
        Dim autoFillKey = $"{selectedContent}|{GetSelectedComboTag(ArchitectureBox)}"
        Dim existingPackageName = If(MsixProvisionedPackageNameBox.Text, String.Empty).Trim()
        Dim shouldTryAutoFill = Not String.Equals(_lastMsixProvisionedPackageAutoFillKey, autoFillKey, StringComparison.OrdinalIgnoreCase)

        ' Skips only when the box holds a name the user supplied or that was parsed from commands,
        ' and the file and architecture are unchanged. An empty box always retries.
        If Not String.IsNullOrWhiteSpace(existingPackageName) AndAlso Not _msixProvisionedPackageNameAutoFilled AndAlso Not shouldTryAutoFill Then
            Return False
        End If

        Dim contentPath = Path.Combine(_contentRoot, selectedContent.Replace("/"c, Path.DirectorySeparatorChar))
        Dim packageName = String.Empty
        Dim failureReason = String.Empty
        If MsixPackageIdentityHelper.TryGetProvisionedPackageName(contentPath, GetSelectedComboTag(ArchitectureBox), packageName, failureReason) Then
            _isUpdatingMsixHelper = True
            Try
                MsixProvisionedPackageNameBox.Text = packageName
            Finally
                _isUpdatingMsixHelper = False
            End Try

            _msixProvisionedPackageNameAutoFilled = True
            _lastMsixProvisionedPackageAutoFillKey = autoFillKey
            MsixUninstallHintText.Text = "Provisioned package name auto-detected. Required for generated provisioned-package removal."
            Return True
        End If

        If MsixUninstallHintText IsNot Nothing Then
            MsixUninstallHintText.Text = $"Could not auto-detect provisioned package name. You can supply it manually. {failureReason}".Trim()
        End If

        ' The key is recorded on failure too, so a manual name entered afterwards is not replaced
        ' until the file or architecture changes.
        _lastMsixProvisionedPackageAutoFillKey = autoFillKey
        Return False
    End Function

    ''' <summary>
    ''' Reverse of command generation: reads -PackagePath, -SkipLicense, -LicensePath and
    ''' -PackageName out of existing commands into the helper fields, all under the update flag.
    ''' </summary>
    Private Sub InferMsixHelperFieldsFromCommands()
        _isUpdatingMsixHelper = True
        Try
            Dim installPkg = PackageEditorUtilities.ExtractPowerShellArgumentValue(InstallCommandBox.Text, "-PackagePath")
            If Not String.IsNullOrWhiteSpace(installPkg) Then
                Dim normalized = PackageEditorUtilities.NormalizePackageContentPathForEditor(installPkg)
                ' Inserting a path missing from the content list at the front lets SelectedItem
                ' match it, so a command pointing at an unlisted file still shows as selected.
                If Not _msixContentFiles.Contains(normalized) Then
                    _msixContentFiles.Insert(0, normalized)
                End If

                MsixFileBox.SelectedItem = normalized
            End If

            MsixSkipLicenseBox.IsChecked = InstallCommandBox.Text.IndexOf("-SkipLicense", StringComparison.OrdinalIgnoreCase) >= 0
            MsixLicensePathBox.Text = PackageEditorUtilities.NormalizePackageContentPathForEditor(PackageEditorUtilities.ExtractPowerShellArgumentValue(InstallCommandBox.Text, "-LicensePath"))
            MsixProvisionedPackageNameBox.Text = PackageEditorUtilities.ExtractPowerShellArgumentValue(UninstallCommandBox.Text, "-PackageName")
            ' Marking the name as not auto-filled and recording the current key stops
            ' TryAutoFillMsixProvisionedPackageName from replacing a parsed non-empty name until
            ' the file or architecture changes.
            _msixProvisionedPackageNameAutoFilled = False
            _lastMsixProvisionedPackageAutoFillKey = $"{TryCast(MsixFileBox.SelectedItem, String)}|{GetSelectedComboTag(ArchitectureBox)}"
        Finally
            _isUpdatingMsixHelper = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string and sets manifestJson on success, or returns the first validation
    ''' message with manifestJson left empty. With requirePublishReady False the required-field
    ''' checks are skipped, but product safety, exit codes, detection rules and dependencies are
    ''' still checked.
    ''' </summary>
    Private Function TryBuildManifestJson(ByRef manifestJson As String, requirePublishReady As Boolean) As String
        manifestJson = String.Empty

        Dim installExitCodes As List(Of Integer) = Nothing
        Dim uninstallExitCodes As List(Of Integer) = Nothing
        Dim validationError As String = Nothing

        ' Command generation runs before validation because it can write the install command and
        ' exit-code boxes that the checks below read.
        validationError = EnsureMsiGeneratedCommandsForSave()
        If Not String.IsNullOrWhiteSpace(validationError) Then
            Return validationError
        End If

        validationError = EnsureMsixGeneratedCommandsForSave()
        If Not String.IsNullOrWhiteSpace(validationError) Then
            Return validationError
        End If

        If requirePublishReady AndAlso String.IsNullOrWhiteSpace(ProductBox.Text) Then
            Return "Product is required."
        End If

        ' Checked even for drafts, since a non-blank product must pass IsSafeProduct in both
        ' modes.
        If Not String.IsNullOrWhiteSpace(ProductBox.Text) AndAlso Not IsSafeProduct(ProductBox.Text.Trim()) Then
            Return "Product cannot be '.', '..', or contain path separators, invalid filename characters, or control characters."
        End If

        If requirePublishReady AndAlso String.IsNullOrWhiteSpace(VersionBox.Text) Then
            Return "Version is required."
        End If

        If requirePublishReady AndAlso String.IsNullOrWhiteSpace(GetSelectedComboTag(PackageTypeBox)) Then
            Return "Package type is required."
        End If

        If requirePublishReady AndAlso String.IsNullOrWhiteSpace(GetSelectedComboTag(ArchitectureBox)) Then
            Return "Architecture is required."
        End If

        If requirePublishReady AndAlso String.IsNullOrWhiteSpace(InstallCommandBox.Text) Then
            Return "Install command is required."
        End If

        If Not TryParseExitCodes(InstallExitCodesBox.Text, installExitCodes, validationError) Then
            Return validationError
        End If

        If Not TryParseExitCodes(UninstallExitCodesBox.Text, uninstallExitCodes, validationError) Then
            Return validationError
        End If

        For Each rule As LocalDetectionRuleRow In _detectionRules
            validationError = rule.Validate()
            If Not String.IsNullOrWhiteSpace(validationError) Then
                Return validationError
            End If
        Next

        validationError = ValidateDependencies(_installBeforeDependencies, "Install before")

        If Not String.IsNullOrWhiteSpace(validationError) Then
            Return validationError
        End If

        validationError = ValidateDependencies(_installAfterDependencies, "Install after")
        If Not String.IsNullOrWhiteSpace(validationError) Then
            Return validationError
        End If

        Dim root As New JsonObject From {
            {"schemaVersion", 2},
            {"product", ProductBox.Text.Trim()},
            {"version", VersionBox.Text.Trim()},
            {"packageType", GetSelectedComboTag(PackageTypeBox)},
            {"architecture", GetSelectedComboTag(ArchitectureBox)},
            {"contentRoot", "content"}
        }

        AddOptionalString(root, "notes", NotesBox.Text)
        AddOptionalString(root, "description", DescriptionBox.Text)
        AddOptionalString(root, "publisher", PublisherBox.Text)
        root("install") = New JsonObject From {
            {"command", InstallCommandBox.Text.Trim()},
            {"expectedExitCodes", IntegerArrayNode(installExitCodes)}
        }

        ' The uninstall section is emitted only when a command or at least one exit code exists;
        ' otherwise the key is absent rather than empty.
        If Not String.IsNullOrWhiteSpace(UninstallCommandBox.Text) OrElse uninstallExitCodes.Count > 0 Then
            Dim uninstall As New JsonObject()
            AddOptionalString(uninstall, "command", UninstallCommandBox.Text)
            uninstall("expectedExitCodes") = IntegerArrayNode(uninstallExitCodes)

            root("uninstall") = uninstall
        End If

        Dim rules As New JsonArray()

        For Each rule As LocalDetectionRuleRow In _detectionRules
            rules.Add(rule.ToJsonObject())
        Next

        root("detection") = New JsonObject From {
            {"operator", GetSelectedComboTag(DetectionOperatorBox)},
            {"rules", rules}
        }

        root("reboot") = New JsonObject From {
            {"behaviour", GetSelectedComboTag(RebootBehaviourBox)},
            {"when", GetSelectedComboTag(RebootWhenBox)}
        }

        ' Delivery values are fixed; nothing in the editor changes them.
        root("delivery") = New JsonObject From {
            {"acquisition", "serverTransfer"},
            {"installSource", "clientCache"}
        }
        root("dependencies") = New JsonObject From {
            {"installBefore", BuildDependencyArray(_installBeforeDependencies)},
            {"installAfter", BuildDependencyArray(_installAfterDependencies)}
        }

        manifestJson = root.ToJsonString(New JsonSerializerOptions() With {.WriteIndented = True})
        Return String.Empty
    End Function

    ''' <summary>
    ''' Both directories are created first so saving works for a brand-new draft; package.json is
    ''' overwritten on each save.
    ''' </summary>
    Private Sub SaveManifestJson(manifestJson As String)
        Directory.CreateDirectory(_workspaceRoot)
        Directory.CreateDirectory(_contentRoot)
        File.WriteAllText(Path.Combine(_workspaceRoot, "package.json"), manifestJson)
    End Sub

    ''' <summary>
    ''' Order matters: the manifest and sidecar are written before state changes, _isNewDraft is
    ''' cleared before the title refresh so the title reflects the saved draft, and _isDirty is
    ''' cleared before DraftSaved and UpdateEditorActionStates so both see a clean editor. A failed
    ''' validation writes nothing and leaves the editor dirty.
    ''' </summary>
    Private Function SaveDraft(showValidationMessage As Boolean) As Boolean
        Dim manifestJson As String = Nothing
        Dim validationError = TryBuildManifestJson(manifestJson, requirePublishReady:=False)

        If Not String.IsNullOrWhiteSpace(validationError) Then
            StatusText.Text = validationError
            If showValidationMessage Then
                AlverixDialogService.ShowInfo(Me, "Package Editor", validationError)
            End If

            Return False
        End If

        SaveManifestJson(manifestJson)
        SaveDraftMetadata()
        _isNewDraft = False
        UpdateWindowTitle()
        _isDirty = False
        RaiseEvent DraftSaved(Me, New PackageDraftSavedEventArgs(_workspaceRoot))
        UpdateEditorActionStates()
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the sidecar on every save while carrying over createdUtc, source, sourceProduct and
    ''' sourceVersion from the previous file; modifiedUtc is always the current time.
    ''' </summary>
    Private Sub SaveDraftMetadata()
        Dim metadataPath = Path.Combine(_workspaceRoot, ".draft.json")
        Dim createdUtc = DateTimeOffset.UtcNow
        Dim source = "New"
        Dim sourceProduct = String.Empty
        Dim sourceVersion = String.Empty

        If File.Exists(metadataPath) Then
            Try
                Using document = JsonDocument.Parse(File.ReadAllText(metadataPath))
                    Dim createdElement As JsonElement
                    Dim parsedCreatedUtc As DateTimeOffset
                    If document.RootElement.TryGetProperty("createdUtc", createdElement) Then
                        ' A non-string or unparseable createdUtc keeps the current time, so a
                        ' damaged value is replaced rather than failing the save.
                        If DateTimeOffset.TryParse(If(createdElement.ValueKind = JsonValueKind.String, createdElement.GetString(), String.Empty), parsedCreatedUtc) Then
                            createdUtc = parsedCreatedUtc
                        End If
                    End If

                    source = GetJsonString(document.RootElement, "source")
                    If String.IsNullOrWhiteSpace(source) Then
                        source = "New"
                    End If

                    sourceProduct = GetJsonString(document.RootElement, "sourceProduct")
                    sourceVersion = GetJsonString(document.RootElement, "sourceVersion")
                End Using
            Catch ex As JsonException
                Logger.Debug(ex, "Package draft metadata sidecar could not be parsed. Path={0}", metadataPath)
            Catch ex As IOException
                Logger.Debug(ex, "Package draft metadata sidecar could not be read. Path={0}", metadataPath)
            End Try
        End If

        Dim metadata As New JsonObject From {
            {"draftId", Path.GetFileName(_workspaceRoot)},
            {"createdUtc", createdUtc.ToString("O")},
            {"modifiedUtc", DateTimeOffset.UtcNow.ToString("O")},
            {"source", source}
        }

        ' Source product and version are written only when non-blank, so a new draft's sidecar
        ' omits them entirely.
        If Not String.IsNullOrWhiteSpace(sourceProduct) Then
            metadata("sourceProduct") = sourceProduct
        End If

        If Not String.IsNullOrWhiteSpace(sourceVersion) Then
            metadata("sourceVersion") = sourceVersion
        End If

        File.WriteAllText(metadataPath, metadata.ToJsonString(New JsonSerializerOptions() With {.WriteIndented = True}))
    End Sub


End Class

End Namespace
