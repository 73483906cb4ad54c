' Adds or edits a package policy for this device. Both flows first build product and
' approved-version choices from the admin connection's package list. They then show the editor
' dialog owned by this window, send its assignment as a create or update request, and reload the
' packages view. Progress and outcome go to the status text, and a failure at any step in either
' flow is caught and shown both there and in an error dialog. The click handlers pass straight
' through to the preview and install routines.
Option Explicit On
Imports System.Collections.Generic
Imports Alverix.Protocol.Admin
Namespace Shell
Partial Public Class DeviceWindow
    Inherits System.Windows.Window

    Private async Function AddDevicePackagePolicyAsync() As Task
        Try
            PackagesStatusText.Text = "Loading package policy choices..."
            Dim choices = Await LoadPackagePolicyChoicesAsync()
            ' Passing Nothing as the existing assignment opens the editor for a new policy.
            Dim dialog As New PackageAssignmentsDialog.PackageAssignmentEditorDialog(choices.Products, choices.ApprovedVersionsByProduct, Nothing) With {.Owner = Me}
            If dialog.ShowDialog() <> True Then
                PackagesStatusText.Text = "Add package policy cancelled."
                Return
            End If
            Dim assignment = dialog.Assignment
            ' The target is always set to this device after the dialog closes, overriding whatever
            ' target the dialog's assignment carried.
            assignment.TargetType = "Device"
            assignment.TargetId = _deviceId.ToString("D")
            Dim response = Await _adminConnection.CreatePackageAssignmentAsync(New PackageAssignmentMutationRequestDto With {.Assignment = assignment}, _cancellation.Token)
            ' A server message with visible text replaces the default, and a null response falls
            ' back to the default.
            PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Package policy added.", response.Message)
            Await LoadPackagesAsync()
        Catch ex As Exception
            PackagesStatusText.Text = $"Package policy could not be added. {ex.Message}"
            Services.AlverixDialogService.ShowError(Me, "Add Package Policy", ex.Message)
        End Try
    End Function

    Private async Function EditDevicePackagePolicyAsync(assignment as PackageAssignmentDto) As Task
        Try
            PackagesStatusText.Text = "Loading package policy choices..."
            Dim choices = Await LoadPackagePolicyChoicesAsync()
            Dim dialog As New PackageAssignmentsDialog.PackageAssignmentEditorDialog(choices.Products, choices.ApprovedVersionsByProduct, assignment) With {.Owner = Me}
            If dialog.ShowDialog() <> True Then
                PackagesStatusText.Text = "Edit package policy cancelled."
                Return
            End If
            ' Unlike the add flow, the target fields are not reset here, so the assignment goes
            ' out with whatever target the dialog returns.
            Dim response = Await _adminConnection.UpdatePackageAssignmentAsync(New PackageAssignmentMutationRequestDto With {.Assignment = dialog.Assignment}, _cancellation.Token)
            PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Package policy updated.", response.Message)
            Await LoadPackagesAsync()
        Catch ex As Exception
            PackagesStatusText.Text = $"Package policy could not be updated. {ex.Message}"
            Services.AlverixDialogService.ShowError(Me, "Edit Package Policy", ex.Message)
        End Try
    End Function

    Private async Function LoadPackagePolicyChoicesAsync() As Task(Of PackagePolicyChoices)
        ' Nothing is caught here, so a failed fetch reaches the caller's Catch before any dialog
        ' opens.
        Dim packageList = Await _adminConnection.GetPackagesAsync(_cancellation.Token)
        Dim choices As New PackagePolicyChoices()
        For Each item In If(packageList?.Packages, New List(Of PackageSummaryDto)())
            ' Product falls back to PackageId, and a package with both blank is skipped entirely.
            Dim product = If(String.IsNullOrWhiteSpace(item.Product), item.PackageId, item.Product)
            If String.IsNullOrWhiteSpace(product) Then Continue For
            choices.Products.Add(product)
            ' Approval matching ignores case, so "approved" counts. Versions "2.0", "10.0" and
            ' "2.0" reduce to "10.0", "2.0" because the sort compares text, not numbers.
            Dim versions = (If(item.Versions, New List(Of PackageVersionSummaryDto)()).
                Where(Function(version) version IsNot Nothing AndAlso String.Equals(version.ApprovalState, "Approved", StringComparison.OrdinalIgnoreCase)).
                Select(Function(version) version.Version).
                Where(Function(version) Not String.IsNullOrWhiteSpace(version)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                OrderBy(Function(version) version, StringComparer.OrdinalIgnoreCase).
                ToList())
            ' A product with no approved versions stays in Products without an entry. A later
            ' package with the same product name replaces the earlier list.
            If versions.Count > 0 Then choices.ApprovedVersionsByProduct(product) = versions
        Next
        ' Deduplication happens after the loop because several packages can map to one product.
        choices.Products = choices.Products.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(product) product, StringComparer.OrdinalIgnoreCase).ToList()
        Return choices
    End Function

    Private Async Sub PackagesPreviewButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Await PreviewPackagesAsync()
    End Sub

    Private Async Sub PackageInstallButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Await RunDevicePackageInstallAsync()
    End Sub

End Class
End Namespace
