' Handles the dialog's preview and enforce buttons for package-policy reconciliation. Both check a
' permission first and report failures in the status text. Enforcing works for one device and
' replaces the stored rows and the grid's display rows with the server's response.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public NotInheritable Class PackageAssignmentsDialog
    Inherits Window


    ''' <summary>
    ''' As an Async Sub handler, nothing awaits this method, so failures are caught here and shown
    ''' as status text.
    ''' </summary>
    Private Async Sub Preview_Click(sender As Object, e As RoutedEventArgs)
        If Not HasAnyPermission("package.policy.check") Then
            _statusText.Text = "You do not have permission to check package policy compliance."
            Return
        End If
        Try
            Await PreviewReconciliationAsync()
        Catch ex As Exception
            _statusText.Text = $"Package data could not be loaded. {ex.Message}"
        End Try
    End Sub

    Private Async Sub Apply_Click(sender As Object, e As RoutedEventArgs)
        ' Clicks do nothing unless the dialog targets a device.
        If Not _isDeviceTarget Then Return
        If Not HasAnyPermission("package.policy.enforce") Then
            _statusText.Text = "You do not have permission to enforce package policy."
            Return
        End If
        Dim targetDeviceId As Guid
        ' If the user declines or _targetId is not a GUID, the handler returns without a status
        ' message.
        If Not Services.AlverixDialogService.ConfirmDanger(GetDialogOwner(), "Enforce Package Policy", "Enforce package policy for this device? Tasks will be created only when required. Detailed progress remains in Tasks.") OrElse Not Guid.TryParse(_targetId, targetDeviceId) Then Return
        Dim response As PackageReconciliationResponseDto
        Try
            response = Await _adminConnection.ApplyPackageReconciliationAsync(New PackageReconciliationRequestDto With {.DeviceId = targetDeviceId}, _cancellationToken)
        Catch ex As Exception
            _statusText.Text = $"Package policy could not be enforced. {ex.Message}"
            Return
        End Try
        ' A null response or null Rows gives an empty list, which clears the grid.
        _reconciliationRows = If(response?.Rows, New List(Of PackageReconciliationRowDto))
        _reconciliationDisplayRows = _reconciliationRows.Select(Function(item) New PackagePolicyReconciliationRow(item)).ToList()
        _reconciliationGrid.ItemsSource = _reconciliationDisplayRows
        ' A blank server message is replaced by a default text; otherwise the Tasks hint is
        ' appended.
        _statusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Package policy enforced. Use Tasks for package task progress.", response.Message & " Use Tasks for package task progress.")

    End Sub

End Class
End Namespace
