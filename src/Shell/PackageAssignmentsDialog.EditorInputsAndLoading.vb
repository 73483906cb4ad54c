' Gives the nested assignment editor helpers that turn choice-list labels into stored policy codes
' and lay out label and input pairs in a two-column grid. The outer dialog's load sequence fills a
' sorted product list and a map of approved versions per product, then refreshes assignments.
' Group targets then load a package summary grid, and device targets get a reconciliation preview
' instead. A pending edit assignment opens last, once choices and assignments are in place.
Option Strict On
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public NotInheritable Class PackageAssignmentsDialog
    Inherits Window

    Partial Friend NotInheritable Class PackageAssignmentEditorDialog
        Inherits Window

        Private Shared Function ParsePolicyIntent(displayValue As String) As String
            If String.Equals(displayValue, "Keep installed", StringComparison.OrdinalIgnoreCase) Then
                Return "Install"
            ElseIf String.Equals(displayValue, "Keep uninstalled", StringComparison.OrdinalIgnoreCase) Then
                Return "Uninstall"
            ElseIf String.Equals(displayValue, "Exclude inherited policy", StringComparison.OrdinalIgnoreCase) Then
                Return "Exclude"
            Else
                ' Unknown labels pass through unchanged, so an already stored code such as
                ' "Uninstall" maps to itself; a blank value falls back to "Install".
                Return If(String.IsNullOrWhiteSpace(displayValue), "Install", displayValue)
            End If
        End Function

        Private Shared Function ParseVersionMode(displayValue As String) As String
            If String.Equals(displayValue, "Latest approved version", StringComparison.OrdinalIgnoreCase) Then
                Return "LatestApproved"
            ElseIf String.Equals(displayValue, "Specific version", StringComparison.OrdinalIgnoreCase) Then
                Return "FixedVersion"
            Else
                ' As with intents, an unrecognized value is kept as given, and a blank one
                ' defaults to "LatestApproved".
                Return If(String.IsNullOrWhiteSpace(displayValue), "LatestApproved", displayValue)
            End If
        End Function

        Private Shared Sub AddLabel(layoutGrid As Grid, text As String, row As Integer)
            AddLabel(layoutGrid, New TextBlock With {.Text = text}, row)
        End Sub

        ''' <summary>
        ''' Labels always go in column 0. The brush is bound by resource reference, so it follows
        ''' later changes to the resource.
        ''' </summary>
        Private Shared Sub AddLabel(layoutGrid As Grid, block As TextBlock, row As Integer)
            block.Margin = New Thickness(0, 0, 10, 10)
            block.VerticalAlignment = VerticalAlignment.Center
            block.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            Grid.SetRow(block, row)
            Grid.SetColumn(block, 0)
            layoutGrid.Children.Add(block)
        End Sub

        ''' <summary>
        ''' Inputs go in column 1 of the same row as their label, with the same bottom spacing.
        ''' </summary>
        Private Shared Sub AddInput(layoutGrid As Grid, control As Control, row As Integer)
            control.Margin = New Thickness(0, 0, 0, 10)
            Grid.SetRow(control, row)
            Grid.SetColumn(control, 1)
            layoutGrid.Children.Add(control)
        End Sub
    End Class

    Friend Async Function LoadEmbeddedAsync() As Task
        Await LoadAsync()
    End Function

    ''' <summary>
    ''' Package choices load first, so the editor opened at the end already has the product list and
    ''' approved versions to offer.
    ''' </summary>
    Private Async Function LoadAsync() As Task
        Await LoadPackageChoicesAsync()
        Await RefreshAssignmentsAsync()
        If Not _isDeviceTarget Then
            Await LoadGroupPackageRowsAsync()
        End If

        If _isDeviceTarget Then
            Await PreviewReconciliationAsync()
        End If

        If _openEditAssignment IsNot Nothing Then
            Await EditAssignmentAsync(_openEditAssignment)
        End If
    End Function

    Private Async Function LoadPackageChoicesAsync() As Task
        Dim response = Await _adminConnection.GetPackagesAsync(_cancellationToken)
        ' Both collections are cleared before refilling, so a repeated load does not duplicate
        ' products.
        _approvedVersionsByProduct.Clear()
        _allProducts.Clear()

        For Each package In If(response?.Packages, New List(Of PackageSummaryDto)())
            ' The product name falls back to the package id; packages with neither are skipped
            ' entirely.
            Dim product = FirstNonEmpty(package.Product, package.PackageId)
            If String.IsNullOrWhiteSpace(product) Then
                Continue For
            End If

            _allProducts.Add(product)
            Dim versions = If(package.Versions, New List(Of PackageVersionSummaryDto)())
            ' Only approved, non-blank versions are kept, deduplicated without regard to case. The
            ' order is ordinal text order, not numeric, so "10.0" sorts before "9.0".
            Dim approvedVersions = versions.
                Where(Function(version) version IsNot Nothing AndAlso String.Equals(version.ApprovalState, "Approved", StringComparison.OrdinalIgnoreCase)).
                Select(Function(version) version.Version).
                Where(Function(version) Not String.IsNullOrWhiteSpace(version)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                OrderBy(Function(version) version, StringComparer.OrdinalIgnoreCase).
                ToList()
            ' Products with no approved version stay in the product list but get no map entry.
            If approvedVersions.Count > 0 Then
                _approvedVersionsByProduct(product) = approvedVersions
            End If

        Next
        _allProducts.Sort(StringComparer.OrdinalIgnoreCase)
    End Function

    Private Async Function LoadGroupPackageRowsAsync() As Task
        Dim targetGroupId As Guid
        ' A target id that is not a GUID gets an empty grid and an explanatory status instead of a
        ' server call.
        If Not Guid.TryParse(_targetId, targetGroupId) Then
            _groupPackageRows = New List(Of GroupPackageRow)()
            _groupPackagesGrid.ItemsSource = _groupPackageRows
            _statusText.Text = "Package actions are only available for custom groups."
            UpdateGroupPackageActionButtons()
            Return
        End If

        Try
            Dim result = Await _adminConnection.GetGroupPackagesAsync(targetGroupId, _cancellationToken)
            _groupPackageRows = If(result?.Packages, New List(Of GroupPackageRowDto)()).
                Select(Function(item) New GroupPackageRow(item)).
                OrderBy(Function(row) row.Product, StringComparer.OrdinalIgnoreCase).
                ToList()
            _groupPackagesGrid.ItemsSource = _groupPackageRows
            ApplyDefaultSort(_groupPackagesGrid, "Product")
            ' An empty result shows the server's message when one is given, otherwise a default
            ' note.
            _statusText.Text = If(_groupPackageRows.Count = 0,
                If(String.IsNullOrWhiteSpace(result?.Message), "No approved package versions are available.", result.Message),
                "Group package summary refreshed.")
        Catch ex As Exception
            ' Any failure, including cancellation, leaves an empty grid and reports the exception
            ' message.
            _groupPackageRows = New List(Of GroupPackageRow)()
            _groupPackagesGrid.ItemsSource = _groupPackageRows
            _statusText.Text = If(String.IsNullOrWhiteSpace(ex.Message), "Group package summary could not be loaded.", ex.Message)
        End Try

        ' Button state is refreshed after both success and failure, so it matches whatever rows
        ' the grid now holds.
        UpdateGroupPackageActionButtons()
    End Function
End Class
End Namespace
