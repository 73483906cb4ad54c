' Loads the server's package list and per-version package metadata into the package browser. It
' also wraps security-assignment changes so the security view is reloaded afterwards.
' LoadPackagesAsync fills _packageSummaries from the admin connection and rebuilds the browser
' rows, passing on the requested or currently selected product and version. Selecting a row
' dispatches on the row's kind, and only version rows reach LoadPackageDetailsAsync, which fetches
' that version's metadata. Both loaders require an authenticated connection and share the
' _connectionCancellation token, while _isLoadingPackages and _packageDetailsRequest stop
' overlapping requests from overwriting each other.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Function RunSecurityAssignmentMutationAsync(Of T)(title As String, action As Func(Of Task(Of T))) As Task
        ' Visual Basic does not allow Await inside a Catch block, so failures set this flag and
        ' the reload runs after the Try.
        Dim shouldReload As Boolean
        Try
            Await action()
            ' A failure in this reload is caught like a failure of the action, so the security
            ' view is then loaded again after the Try.
            Await LoadSecurityManagementAsync()
            _securityStatusText.Text = $"{title} completed."
        Catch ex As StudioAdminRequestException When ex.IsAuthorizationDenied
            AlverixDialogService.ShowInfo(Me, title, "Permission denied.")
            shouldReload = True
            _securityStatusText.Text = "Permission denied."
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' A blank exception message falls back to "Operation failed." in both the dialog and
            ' the status line.
            AlverixDialogService.ShowWarning(Me, title, If(String.IsNullOrWhiteSpace(ex.Message), "Operation failed.", ex.Message))
            shouldReload = True
            _securityStatusText.Text = If(String.IsNullOrWhiteSpace(ex.Message), "Operation failed.", ex.Message)
        End Try
        ' Cancellation leaves the flag False, so a cancelled action reports nothing and does not
        ' reload.
        If shouldReload Then
            Await LoadSecurityManagementAsync()
        End If
    End Function

    Private Async Sub LoadPackagesAsync(Optional selectProduct As String = "", Optional selectVersion As String = "")
        ' An Async Sub cannot be awaited, so a refresh requested while one is in flight is dropped
        ' rather than queued.
        If _isLoadingPackages Then Return

        ' Both the tracked state and the connection itself must report authenticated. Otherwise
        ' the list, drafts and details are reset without contacting the server.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse _adminConnection.IsAuthenticated = False Then
            PackageStatusText.Text = "Connect to Alverix Server to browse packages."
            PackageListSummaryText.Text = "Unavailable"
            _packageSummaries.Clear()
            RefreshPackageDrafts()
            RebuildPackageRows(String.Empty, String.Empty)
            ClearPackageDetails("Package metadata", "Connect to Alverix Server to view package metadata.")
            UpdatePackageListEmptyState()
            Return
        End If

        _isLoadingPackages = True
        PackageStatusText.Text = "Loading packages..."
        PackageListSummaryText.Text = "Loading..."
        Try
            Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
            ' An explicit argument wins, then the selected row, then empty. For example, with no
            ' arguments and row Product "A", Version "2" selected, A and 2 are passed to
            ' RebuildPackageRows. They are read before the await, while that selection still
            ' stands.
            Dim product = If(String.IsNullOrWhiteSpace(selectProduct), If(selectedRow?.Product, String.Empty), selectProduct)
            Dim version = If(String.IsNullOrWhiteSpace(selectVersion), If(selectedRow?.Version, String.Empty), selectVersion)
            Dim response = Await _adminConnection.GetPackagesAsync(_connectionCancellation.Token)
            _packageSummaries.Clear()
            ' A null response or null package list yields an empty list instead of an exception,
            ' and the counts below likewise fall back to 0.
            _packageSummaries.AddRange(If(response?.Packages, New List(Of Protocol.Admin.PackageSummaryDto)))
            RebuildPackageRows(product, version)
            _packagesLoadedFromServer = True
            PackageListSummaryText.Text = $"{If(response Is Nothing, 0, response.PackageCount)} package(s), {If(response Is Nothing, 0, response.VersionCount)} version(s)"
            PackageStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Packages loaded from Alverix Server.", response.StatusMessage)
            If _packages.Count = 0 Then
                ClearPackageDetails("Package metadata", "No packages are registered.")
            End If
            UpdatePackageListEmptyState()
        Catch ex As OperationCanceledException
            ' Cancellation only updates the status; previously loaded summaries and rows are kept.
            PackageStatusText.Text = "Package refresh was cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Unable to load packages. {ex.Message}"
            PackageListSummaryText.Text = "Load failed"
            _packageSummaries.Clear()
            _packages.Clear()
            ClearPackageDetails("Package metadata", "Package list could not be loaded.")
            UpdatePackageListEmptyState()
        Finally
            ' Resetting the flag here lets later refreshes run after any outcome, including
            ' failure.
            _isLoadingPackages = False
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and the first matching kind wins, so a row flagged both as a
    ''' section header and as empty is treated as a header.
    ''' </summary>
    Private Async Sub PackageList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selectedRow = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        If selectedRow Is Nothing Then Return
        If selectedRow.IsSectionHeader Then
            ClearPackageDetails(selectedRow.DisplayName, "Select a package product or version.")
            PackageStatusText.Text = selectedRow.DisplayName
            Return
        End If
        If selectedRow.IsEmptyRow Then
            ' Empty rows outside the draft section return without touching the details pane. The
            ' draft section is recognised either by its flag or by a "draft" section key in any
            ' letter case.
            If Not selectedRow.IsDraftSection AndAlso Not String.Equals(selectedRow.SectionKey, "draft", StringComparison.OrdinalIgnoreCase) Then Return
            ClearPackageDetails("Draft package", "Draft packages are saved locally on this Studio device until published.")
            Return
        End If
        If selectedRow.IsPackageHeader Then
            If selectedRow.IsServerRow Then
                ClearPackageDetails("Package metadata", "Select a version to view metadata.")
                PackageStatusText.Text = "Select a version to view package metadata."
            Else
                ClearPackageDetails("Draft package", "Select a draft version to view metadata.")
                PackageStatusText.Text = "Select a draft version to view package metadata."
            End If
            Return
        End If
        ' Draft details come from a local path, not from the server.
        If selectedRow.IsDraftRow Then
            ShowDraftPackageDetails(selectedRow.DraftPath)
            Return
        End If
        If Not selectedRow.IsVersionRow Then Return
        Await LoadPackageDetailsAsync(selectedRow.Product, selectedRow.Version)
    End Sub

    Private Async Function LoadPackageDetailsAsync(product As String, version As String) As Task
        ' A selection made while details are loading supersedes the earlier request, whose
        ' result is then discarded.
        _packageDetailsRequest += 1
        ' For example, selecting version 1 sets the counter to 1, and selecting version 2 sets it
        ' to 2 before the first call returns. The first call then sees 1 <> 2 and leaves the view
        ' alone. The counter also advances in the disconnected branch, which invalidates any
        ' pending load.
        Dim request = _packageDetailsRequest
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse _adminConnection.IsAuthenticated = False Then
            ClearPackageDetails("Package metadata", "Connect to Alverix Server to view package metadata.")
            PackageStatusText.Text = "Connect to Alverix Server to view package metadata."
            Return
        End If

        PackageStatusText.Text = "Loading package metadata..."
        Try
            Dim response = Await _adminConnection.GetPackageAsync(product, version, _connectionCancellation.Token)
            If request <> _packageDetailsRequest Then Return
            If response Is Nothing OrElse response.Success = False OrElse response.Package Is Nothing Then
                ClearPackageDetails("Package metadata", If(response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Message), "Package metadata could not be loaded.", response.Message))
                ' The status line repeats whatever message the details subheading now shows.
                PackageStatusText.Text = PackageDetailsSubheading.Text
                Return
            End If

            ApplyPackageDetails(response.Package)
            PackageStatusText.Text = If(String.IsNullOrWhiteSpace(response.Message), "Package metadata loaded from Alverix Server.", response.Message)
        Catch ex As Exception When request <> _packageDetailsRequest
        Catch ex As OperationCanceledException
            PackageStatusText.Text = "Package metadata load was cancelled."
        Catch ex As Exception
            ClearPackageDetails("Package metadata", $"Package metadata could not be loaded. {ex.Message}")
            PackageStatusText.Text = PackageDetailsSubheading.Text
        End Try
    End Function
End Class
End Namespace
