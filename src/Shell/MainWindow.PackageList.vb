' Builds and maintains the package browser shown in the main window, plus a few security-tab
' helpers. RebuildPackageRows flattens the server package summaries and the local draft summaries
' into the single _packages list: two section headers, per-product headers, and version rows.
' Expand/collapse state lives in the section flags and in _packageExpansionByProduct, keyed by
' GetPackageExpansionKey. Every toggle, draft refresh or publish changes that state and then
' rebuilds the whole list. Draft editors are opened as non-modal windows tracked in
' _localPackageEditorWindows. Their DraftSaved and PackagePublished events feed back into the
' draft refresh and the server reload, and their Closed event detaches the handlers again.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Common
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns the role behind the current row of the security roles grid. The result is Nothing
    ''' when the grid is missing, nothing is selected, or the selected item is not a
    ''' SecurityRoleRow, so callers must check for Nothing. The hint dialog appears only when
    ''' showMessage is True, which lets background checks query the selection silently.
    ''' </summary>
    Private Function GetSelectedSecurityRole(Optional showMessage As Boolean = True) As SecurityRoleDto
        Dim row = TryCast(_securityRolesGrid?.SelectedItem, SecurityRoleRow)
        Dim role = row?.Role

        If role Is Nothing AndAlso showMessage Then
            AlverixDialogService.ShowInfo(Me, "Security", "Select a role first.")
        End If

        Return role
    End Function

    ''' <summary>
    ''' A missing value yields an empty string rather than a placeholder. A present value is shifted
    ''' to the local offset and rendered with the culture's short date plus short time pattern
    ''' ("g").
    ''' </summary>
    Private Shared Function FormatSecurityDate(value As DateTimeOffset?) As String
        If Not value.HasValue Then
            Return String.Empty
        End If

        Return value.Value.ToLocalTime().DateTime.ToString("g", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Shows a modal text prompt owned by this window. ShowDialog returns a nullable Boolean, and
    ''' only True counts as confirmation. Cancelling therefore returns the same empty string as
    ''' confirming blank input, and callers cannot tell the two apart.
    ''' </summary>
    Private Function PromptSecurityText(title As String, message As String, defaultValue As String) As String
        Dim dialog As New AlverixInputDialog(title, message, defaultValue) With {.Owner = Me}
        If dialog.ShowDialog() Then
            Return If(dialog.InputText, String.Empty).Trim()
        End If

        Return String.Empty
    End Function

    Private Shared Function LooksLikeTwoFactorRecoveryCode(value As String) As Boolean
        Dim normalized = Text.RegularExpressions.Regex.Replace(If(value, String.Empty).Trim(), "[\s-]", String.Empty).ToUpperInvariant()
        Return Text.RegularExpressions.Regex.IsMatch(normalized, "^[A-HJ-NP-Z2-9]{20}$")
    End Function

    ''' <summary>
    ''' Section keys are compared case-insensitively, and any other key changes nothing but still
    ''' causes a rebuild. The rebuild passes no product or version, so no selection is re-applied
    ''' afterwards.
    ''' </summary>
    Private Sub TogglePackageSection(sectionKey As String)
        If String.Equals(sectionKey, "server", StringComparison.OrdinalIgnoreCase) Then
            _serverPackageSectionExpanded = Not _serverPackageSectionExpanded
        ElseIf String.Equals(sectionKey, "draft", StringComparison.OrdinalIgnoreCase) Then
            _draftPackageSectionExpanded = Not _draftPackageSectionExpanded
        End If

        RebuildPackageRows(String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Regenerates every row from the cached server summaries and draft summaries, so the list is
    ''' never patched in place. Callers change the expansion flags or the caches first and then call
    ''' this. selectedProduct and selectedVersion only drive re-selection at the end.
    ''' </summary>
    Private Sub RebuildPackageRows(selectedProduct As String, selectedVersion As String)
        _packages.Clear()

        _packages.Add(New PackageBrowserRow With {
            .Product = "Server Packages",
            .SectionKey = "server",
            .IsSectionHeader = True,
            .IsExpanded = _serverPackageSectionExpanded
        })

        ' A collapsed section contributes only its header row.
        If _serverPackageSectionExpanded Then
            If _packageSummaries.Count = 0 Then
                ' The placeholder wording depends on whether the shell's connection state and the
                ' admin connection both report authentication. An empty cache while signed in
                ' means "none on the server"; otherwise the list simply could not be fetched.
                _packages.Add(New PackageBrowserRow With {
                    .Product = If(_connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated,
                                  "No server packages.",
                                  "Server packages unavailable."),
                    .SectionKey = "server",
                    .IsEmptyRow = True
                })
            End If

            ' A package without a product name falls back to its PackageId. If both are blank, the
            ' package is skipped entirely.
            For Each package In _packageSummaries
                Dim product = FirstNonEmpty(package.Product, package.PackageId)
                If String.IsNullOrWhiteSpace(product) Then
                    Continue For
                End If

                Dim expansionKey = GetPackageExpansionKey("server", product)
                ' The expansion key is registered, collapsed by default, even when the product is
                ' skipped below for lacking versions. Entries that already exist keep whatever the
                ' user chose.
                If Not _packageExpansionByProduct.ContainsKey(expansionKey) Then
                    _packageExpansionByProduct(expansionKey) = False
                End If

                ' Null versions and blank version strings are dropped. The rest are sorted
                ' newest-first by PackageVersionStringComparer, so a product's first version row
                ' is the top of that ordering.
                Dim versions = If(package.Versions, New List(Of PackageVersionSummaryDto)()).
                    Where(Function(version) version IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(version.Version)).
                    OrderByDescending(Function(version) version.Version, PackageVersionStringComparer.Instance).
                    ToList()

                If versions.Count = 0 Then
                    Continue For
                End If

                ' A product with a single version gets no header row, only a version row, so its
                ' expansion flag has no visible effect.
                If versions.Count = 1 Then
                    _packages.Add(New PackageBrowserRow With {
                        .Product = product,
                        .Version = versions(0).Version,
                        .ApprovalState = versions(0).ApprovalState,
                        .LatestApprovedVersion = package.LatestApprovedVersion,
                        .PackageType = versions(0).PackageType,
                        .Architecture = versions(0).Architecture,
                        .SectionKey = "server",
                        .IsVersionRow = True,
                        .HasMultipleVersions = False
                    })

                    Continue For
                End If

                ' The lookup cannot miss, because the key was added above if absent.
                Dim isExpanded = _packageExpansionByProduct(expansionKey)

                _packages.Add(New PackageBrowserRow With {
                    .Product = product,
                    .LatestApprovedVersion = package.LatestApprovedVersion,
                    .SectionKey = "server",
                    .IsPackageHeader = True,
                    .HasMultipleVersions = versions.Count > 1,
                    .IsExpanded = isExpanded
                })

                If isExpanded Then
                    For Each version In versions
                        _packages.Add(New PackageBrowserRow With {
                            .Product = product,
                            .Version = version.Version,
                            .ApprovalState = version.ApprovalState,
                            .LatestApprovedVersion = package.LatestApprovedVersion,
                            .PackageType = version.PackageType,
                            .Architecture = version.Architecture,
                            .SectionKey = "server",
                            .IsVersionRow = True,
                            .HasMultipleVersions = versions.Count > 1
                        })
                    Next
                End If
            Next
        End If

        _packages.Add(New PackageBrowserRow With {
            .Product = "Draft Packages",
            .SectionKey = "draft",
            .IsSectionHeader = True,
            .IsExpanded = _draftPackageSectionExpanded
        })

        ' Drafts mirror the server layout, but products start expanded and every draft row carries
        ' its DraftPath, so selecting it can open the local file.
        If _draftPackageSectionExpanded Then
            If _draftPackageSummaries.Count = 0 Then
                _packages.Add(New PackageBrowserRow With {
                    .Product = "No draft packages.",
                    .SectionKey = "draft",
                    .IsEmptyRow = True
                })
            End If

            ' Drafts are grouped case-insensitively by product, then description, then "Untitled
            ' package", and groups are listed alphabetically. The key of a merged group keeps the
            ' casing of the first draft in it.
            Dim draftProductGroups = _draftPackageSummaries.
                GroupBy(Function(draft) GetDraftGroupLabel(draft), StringComparer.OrdinalIgnoreCase).
                OrderBy(Function(group) group.Key, StringComparer.OrdinalIgnoreCase).
                ToList()

            For Each draftProductGroup In draftProductGroups
                Dim product = draftProductGroup.Key
                Dim expansionKey = GetPackageExpansionKey("draft", product)
                If Not _packageExpansionByProduct.ContainsKey(expansionKey) Then
                    _packageExpansionByProduct(expansionKey) = True
                End If

                ' Within a group, drafts are ordered by version label newest-first, and drafts
                ' with the same label are ordered by ModifiedUtc, most recent first.
                Dim versions = draftProductGroup.
                    OrderByDescending(Function(draft) GetDraftVersionLabel(draft), PackageVersionStringComparer.Instance).
                    ThenByDescending(Function(draft) draft.ModifiedUtc).
                    ToList()

                Dim isExpanded = _packageExpansionByProduct(expansionKey)

                _packages.Add(New PackageBrowserRow With {
                    .Product = product,
                    .SectionKey = "draft",
                    .IsPackageHeader = True,
                    .HasMultipleVersions = versions.Count > 1,
                    .IsExpanded = isExpanded
                })

                If isExpanded Then
                    ' Counts drafts per version label so that only labels shared by several drafts
                    ' get a numbered suffix.
                    Dim sameVersionCounts = versions.
                        GroupBy(Function(draft) GetDraftVersionLabel(draft), StringComparer.OrdinalIgnoreCase).
                        ToDictionary(Function(group) group.Key, Function(group) group.Count(), StringComparer.OrdinalIgnoreCase)
                    Dim seenCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

                    ' Example: three drafts labelled "1.0" and one labelled "2.0". "2.0" is shown
                    ' as-is, and the three become "1.0 - Draft 1", "1.0 - Draft 2" and "1.0 -
                    ' Draft 3", with Draft 1 being the most recently modified.
                    For Each draft In versions
                        Dim baseLabel = GetDraftVersionLabel(draft)
                        Dim displayLabel As String

                        If seenCounts.ContainsKey(baseLabel) Then
                            seenCounts(baseLabel) += 1
                        Else
                            seenCounts(baseLabel) = 1
                        End If

                        displayLabel = baseLabel
                        If sameVersionCounts(baseLabel) > 1 Then
                            displayLabel = $"{baseLabel} - Draft {seenCounts(baseLabel)}"
                        End If

                        ' The row stores the draft's own Product and Version, not the group label.
                        ' Re-selection by product therefore matches the raw draft fields, which
                        ' may be blank for drafts grouped by description.
                        _packages.Add(New PackageBrowserRow With {
                            .Product = draft.Product,
                            .Version = draft.Version,
                            .Description = draft.Description,
                            .DraftPath = draft.DraftPath,
                            .DisplayLabel = displayLabel,
                            .SectionKey = "draft",
                            .IsVersionRow = True,
                            .IsDraftRow = True,
                            .HasMultipleVersions = versions.Count > 1
                        })
                    Next
                End If
            Next
        End If

        ' Re-selection takes the first matching row in list order, so a server row wins over a
        ' draft with the same product and version. With no version given, a multi-version product
        ' selects its header row. When nothing matches, FirstOrDefault yields Nothing and the
        ' selection is cleared.
        If Not String.IsNullOrWhiteSpace(selectedProduct) Then
            If Not String.IsNullOrWhiteSpace(selectedVersion) Then
                PackageList.SelectedItem = _packages.FirstOrDefault(Function(p)
                                                                        Return StringComparer.OrdinalIgnoreCase.Equals(p.Product, selectedProduct) AndAlso
                                                                               StringComparer.OrdinalIgnoreCase.Equals(p.Version, selectedVersion)
                                                                    End Function)
            Else
                PackageList.SelectedItem = _packages.FirstOrDefault(Function(p)
                                                                        Return StringComparer.OrdinalIgnoreCase.Equals(p.Product, selectedProduct)
                                                                    End Function)
            End If
        End If

        UpdatePackageListEmptyState()
    End Sub

    ''' <summary>
    ''' The three-argument form always targets the server section.
    ''' </summary>
    Private Sub TogglePackageProduct(product As String, selectedProduct As String, selectedVersion As String)
        TogglePackageProduct("server", product, selectedProduct, selectedVersion)
    End Sub

    ''' <summary>
    ''' A key that is not registered yet counts as expanded, so the first toggle of an unknown
    ''' product collapses it. Rebuilds normally pre-register keys with their section defaults.
    ''' </summary>
    Private Sub TogglePackageProduct(sectionKey As String, product As String, selectedProduct As String, selectedVersion As String)
        If String.IsNullOrWhiteSpace(product) Then
            Return
        End If

        Dim expansionKey = GetPackageExpansionKey(sectionKey, product)
        Dim isExpanded As Boolean
        If Not _packageExpansionByProduct.TryGetValue(expansionKey, isExpanded) Then
            isExpanded = True
        End If

        _packageExpansionByProduct(expansionKey) = Not isExpanded
        RebuildPackageRows(selectedProduct, selectedVersion)
    End Sub

    ''' <summary>
    ''' Only the section part is lower-cased; the product keeps its casing after trimming. Example:
    ''' (" Server ", " App ") gives "server:App". Null inputs become empty segments, such as
    ''' "server:".
    ''' </summary>
    Private Shared Function GetPackageExpansionKey(sectionKey As String, product As String) As String
        Dim section = If(sectionKey, String.Empty).Trim().ToLowerInvariant()
        Dim productName = If(product, String.Empty).Trim()
        Return $"{section}:{productName}"
    End Function

    ''' <summary>
    ''' Fallback order is product, then description, then "Untitled package". The result is the
    ''' grouping key for draft rows and also the product segment of the draft expansion key.
    ''' </summary>
    Private Shared Function GetDraftGroupLabel(draft As PackageDraftSummary) As String
        If draft Is Nothing Then
            Return "Untitled package"
        End If

        If Not String.IsNullOrWhiteSpace(draft.Product) Then
            Return draft.Product
        End If

        If Not String.IsNullOrWhiteSpace(draft.Description) Then
            Return draft.Description
        End If

        Return "Untitled package"
    End Function

    ''' <summary>
    ''' Blank and missing versions all share the label "No version", so several unversioned drafts
    ''' are numbered as duplicates of one another.
    ''' </summary>
    Private Shared Function GetDraftVersionLabel(draft As PackageDraftSummary) As String
        If draft Is Nothing OrElse String.IsNullOrWhiteSpace(draft.Version) Then
            Return "No version"
        End If

        Return draft.Version
    End Function

    ''' <summary>
    ''' Fills the details pane from server metadata. Product falls back to PackageId, and the name
    ''' field has Notes passed ahead of Name. The latest approved version is looked up from the
    ''' product name rather than read from this metadata. The subheading joins product and version
    ''' directly, without the empty marker.
    ''' </summary>
    Private Sub ApplyPackageDetails(package As PackageMetadataDto)
        Dim product = FirstNonEmpty(package.Product, package.PackageId)
        Dim name = FirstNonEmpty(package.Notes, package.Name)

        PackageDetailsHeading.Text = product
        PackageDetailsSubheading.Text = $"{product} {package.Version}"
        PackageIdText.Text = EmptyMarker(product)
        PackageVersionText.Text = EmptyMarker(package.Version)
        PackageNameText.Text = EmptyMarker(name)
        PackageDescriptionText.Text = EmptyMarker(package.Description)
        PackagePublisherText.Text = EmptyMarker(package.Publisher)
        PackageTypeText.Text = EmptyMarker(package.PackageType)
        PackageArchitectureText.Text = EmptyMarker(package.Architecture)
        PackageApprovalStateText.Text = EmptyMarker(package.ApprovalState)
        PackageDeployableText.Text = FormatPackageDeployableText(package.ApprovalState)
        PackageLatestApprovedText.Text = EmptyMarker(GetLatestApprovedVersionForProduct(product))
        PackageCreatedText.Text = FormatPackageDateTime(package.CreatedUtc)
        PackageUpdatedText.Text = FormatPackageDateTime(package.UpdatedUtc)
        PackageInstallCommandText.Text = EmptyMarker(package.InstallCommand)
        PackageInstallExitCodesText.Text = FormatExitCodes(package.InstallExpectedExitCodes)
        PackageUninstallCommandText.Text = EmptyMarker(package.UninstallCommand)
        PackageUninstallExitCodesText.Text = FormatExitCodes(package.UninstallExpectedExitCodes)
        PackageDetectionText.Text = EmptyMarker(package.DetectionJson)
        PackageRebootText.Text = EmptyMarker(package.RebootJson)
        PackageDeliveryText.Text = EmptyMarker(package.DeliveryJson)
        PackageDependenciesText.Text = EmptyMarker(package.DependenciesJson)
    End Sub

    ''' <summary>
    ''' Resets the same set of fields that ApplyPackageDetails fills, using "-" for each, and only
    ''' the two headings take custom text.
    ''' </summary>
    Private Sub ClearPackageDetails(heading As String, subheading As String)
        PackageDetailsHeading.Text = heading
        PackageDetailsSubheading.Text = subheading
        PackageIdText.Text = "-"
        PackageVersionText.Text = "-"
        PackageNameText.Text = "-"
        PackageDescriptionText.Text = "-"
        PackagePublisherText.Text = "-"
        PackageTypeText.Text = "-"
        PackageArchitectureText.Text = "-"
        PackageApprovalStateText.Text = "-"
        PackageDeployableText.Text = "-"
        PackageLatestApprovedText.Text = "-"
        PackageCreatedText.Text = "-"
        PackageUpdatedText.Text = "-"
        PackageInstallCommandText.Text = "-"
        PackageInstallExitCodesText.Text = "-"
        PackageUninstallCommandText.Text = "-"
        PackageUninstallExitCodesText.Text = "-"
        PackageDetectionText.Text = "-"
        PackageRebootText.Text = "-"
        PackageDeliveryText.Text = "-"
        PackageDependenciesText.Text = "-"
    End Sub

    ''' <summary>
    ''' Reads the draft from local storage on each selection, so the pane reflects the file as it is
    ''' now. Fields the draft does not provide (commands, exit codes, detection, reboot, delivery,
    ''' dependencies, created time) are shown as "-". Approval and deployability are fixed texts
    ''' because a draft has no server state.
    ''' </summary>
    Private Sub ShowDraftPackageDetails(draftPath As String)
        Dim draft = PackageDraftStore.ReadDraft(draftPath)
        PackageDetailsHeading.Text = draft.DisplayName
        PackageDetailsSubheading.Text = "This draft is stored locally on this Studio device and is not available elsewhere until published."
        PackageIdText.Text = EmptyMarker(draft.Product)
        PackageVersionText.Text = EmptyMarker(draft.Version)
        PackageNameText.Text = EmptyMarker(draft.Notes)
        PackageDescriptionText.Text = EmptyMarker(draft.Description)
        PackagePublisherText.Text = EmptyMarker(draft.Publisher)
        PackageTypeText.Text = EmptyMarker(draft.PackageType)
        PackageArchitectureText.Text = EmptyMarker(draft.Architecture)
        PackageApprovalStateText.Text = "(local draft)"
        PackageDeployableText.Text = "Deployable: No, local draft is not published"
        PackageLatestApprovedText.Text = EmptyMarker(GetLatestApprovedVersionForProduct(draft.Product))
        PackageCreatedText.Text = "-"
        PackageUpdatedText.Text = FormatPackageDateTime(draft.ModifiedUtc)
        PackageInstallCommandText.Text = "-"
        PackageInstallExitCodesText.Text = "-"
        PackageUninstallCommandText.Text = "-"
        PackageUninstallExitCodesText.Text = "-"
        PackageDetectionText.Text = "-"
        PackageRebootText.Text = "-"
        PackageDeliveryText.Text = "-"
        PackageDependenciesText.Text = "-"
        PackageStatusText.Text = "Draft package selected."
    End Sub

    ''' <summary>
    ''' Replaces the draft cache with a fresh listing from the store and rebuilds the list without
    ''' re-selecting anything.
    ''' </summary>
    Private Sub RefreshPackageDrafts()
        _draftPackageSummaries.Clear()
        _draftPackageSummaries.AddRange(PackageDraftStore.ListDrafts())
        RebuildPackageRows(String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' After RebuildPackageRows, the list always holds at least the two section header rows, so a
    ''' call from there always collapses this text.
    ''' </summary>
    Private Sub UpdatePackageListEmptyState()
        PackageListEmptyStateText.Visibility = If(_packages.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' The local draft list is refreshed and rebuilt first, then a server reload is requested with
    ''' no selection to restore. The menu item below does the same.
    ''' </summary>
    Private Sub PackageRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        RefreshPackageDrafts()
        LoadPackagesAsync(String.Empty, String.Empty)
    End Sub

    Private Sub PackageRefreshMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RefreshPackageDrafts()
        LoadPackagesAsync(String.Empty, String.Empty)
    End Sub

    Private Sub PackageNewMenuItem_Click(sender As Object, e As RoutedEventArgs)
        OpenNewPackageDraftEditor()
    End Sub

    Private Sub PackageNewButton_Click(sender As Object, e As RoutedEventArgs)
        OpenNewPackageDraftEditor()
    End Sub

    ''' <summary>
    ''' Requires authoring permission before anything else. The editor receives the admin
    ''' connection, the upload service, the token of the current connection cancellation source, and
    ''' a new draft root from the store. Show is non-modal, so several editors can be open at once,
    ''' each tracked until it closes.
    ''' </summary>
    Private Sub OpenNewPackageDraftEditor()
        If Not CanAuthorPackages() Then
            AlverixDialogService.ShowInfo(Me, "New Package", "Permission denied.")
            Return
        End If

        Dim editor As New PackageEditorWindow(_adminConnection, _uploadService, _connectionCancellation.Token, PackageDraftStore.CreateDraftRoot())
        AddHandler editor.PackagePublished, AddressOf LocalPackageEditor_PackagePublished
        AddHandler editor.DraftSaved, AddressOf LocalPackageEditor_DraftSaved
        AddHandler editor.Closed, AddressOf LocalPackageEditor_Closed
        _localPackageEditorWindows.Add(editor)
        CenterPackageEditorOnStudio(editor)
        editor.Show()
        PackageStatusText.Text = "Local package editor opened."
    End Sub

    Private Sub OpenPackageDraftEditor(draftPath As String)
        ' The permission check comes before the path check, so a caller without permission sees
        ' the denial even when no path was given.
        If Not CanAuthorPackages() Then
            AlverixDialogService.ShowInfo(Me, "Edit Draft Package", "Permission denied.")
            Return
        End If

        If String.IsNullOrWhiteSpace(draftPath) Then
            Return
        End If

        Dim editor As New PackageEditorWindow(_adminConnection, _uploadService, _connectionCancellation.Token, draftPath)
        AddHandler editor.PackagePublished, AddressOf LocalPackageEditor_PackagePublished
        AddHandler editor.DraftSaved, AddressOf LocalPackageEditor_DraftSaved
        AddHandler editor.Closed, AddressOf LocalPackageEditor_Closed
        _localPackageEditorWindows.Add(editor)
        CenterPackageEditorOnStudio(editor)
        editor.Show()
        PackageStatusText.Text = "Local package draft opened."
    End Sub

    ''' <summary>
    ''' Any saved draft triggers a full reload of the draft cache and a list rebuild.
    ''' </summary>
    Private Sub LocalPackageEditor_DraftSaved(sender As Object, e As PackageDraftSavedEventArgs)
        RefreshPackageDrafts()
        PackageStatusText.Text = "Draft package saved."
    End Sub

    ''' <summary>
    ''' Sets the startup position to the centre of the screen; no owner is assigned here.
    ''' </summary>
    Private Sub CenterPackageEditorOnStudio(editor As PackageEditorWindow)
        If editor Is Nothing Then
            Return
        End If

        editor.WindowStartupLocation = WindowStartupLocation.CenterScreen
    End Sub

    ''' <summary>
    ''' Without event data, this only reloads the server list. Otherwise the server-loaded flag is
    ''' cleared, the draft list is refreshed, and the published product is forced open in the server
    ''' section before the reload asks to select the published product and version. Setting
    ''' expansion first is what makes the new version row visible and selectable once the rebuild
    ''' runs.
    ''' </summary>
    Private Sub LocalPackageEditor_PackagePublished(sender As Object, e As PackagePublishedEventArgs)
        If e Is Nothing Then
            LoadPackagesAsync(String.Empty, String.Empty)
            Return
        End If

        _packagesLoadedFromServer = False
        RefreshPackageDrafts()
        _packageExpansionByProduct(GetPackageExpansionKey("server", e.Product)) = True
        LoadPackagesAsync(e.Product, e.Version)
        PackageStatusText.Text = $"Published {e.Product} {e.Version}. Refreshing package list..."
    End Sub

    ''' <summary>
    ''' Removes the same three handlers attached when the editor was opened and drops it from the
    ''' tracking list, so the closed window no longer feeds events into this one or stays referenced
    ''' here.
    ''' </summary>
    Private Sub LocalPackageEditor_Closed(sender As Object, e As EventArgs)
        Dim editor = TryCast(sender, PackageEditorWindow)
        If editor Is Nothing Then
            Return
        End If

        RemoveHandler editor.PackagePublished, AddressOf LocalPackageEditor_PackagePublished
        RemoveHandler editor.DraftSaved, AddressOf LocalPackageEditor_DraftSaved
        RemoveHandler editor.Closed, AddressOf LocalPackageEditor_Closed
        _localPackageEditorWindows.Remove(editor)
    End Sub

End Class
End Namespace
