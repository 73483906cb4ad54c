' Loads package data for one device window and handles two buttons that change package policy.
' LoadPackagesAsync first reloads the device package grid through LoadDevicePackagesAsync, then
' fetches every assignment, including disabled ones, and passes them on to PreviewPackagesAsync.
' RefreshDevicePackagesAfterPackageTaskAsync reruns only the device package load, using two flags
' so that refresh requests made during a pass collapse into one more pass. The remove and exclude
' handlers check the package.policy.manage permission and ask for confirmation before calling the
' admin connection, then reload everything through LoadPackagesAsync. All requests share the
' window's _cancellation token.
Imports System.Windows
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public Class DeviceWindow
        Inherits Window

        Private Async Function LoadPackagesAsync() As Task
            ' With no PackagesStateGrid the method sends no request, so the error path below,
            ' which writes to that grid, never runs against a missing grid.
            If PackagesStateGrid Is Nothing Then Return
            Try
                PackagesStatusText.Text = "Loading package information..."
                ApplyPackageButtonPermissions()
                Await LoadDevicePackagesAsync()
                ' IncludeDisabled is True, so disabled assignments are also in the list that
                ' PreviewPackagesAsync works from.
                Dim response = Await _adminConnection.GetPackageAssignmentsAsync(New PackageAssignmentListRequestDto() With {.IncludeDisabled = True}, _cancellation.Token)
                ' A null response or null list becomes an empty list, so later code can enumerate
                ' it without null checks.
                _packageAssignments = If(response?.Assignments, New List(Of PackageAssignmentDto))
                Await PreviewPackagesAsync()
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown instead of being shown as a load failure, so callers
                ' see the window's cancellation.
                Throw
            Catch ex As Exception
                ' On any other failure both row collections and the grid source are cleared, so
                ' stale policy rows never sit next to the error message.
                _packageReconciliationRows.Clear()
                _packagePolicyRows.Clear()
                PackagesStateGrid.ItemsSource = Nothing
                PackagesStatusText.Text = $"Packages could not be loaded. {ex.Message}"
                UpdatePackagePolicyActionButtons()
            End Try
        End Function

        Private Async Function LoadDevicePackagesAsync() As Task
            ' The selected product is captured before the grid source is replaced, because the new
            ' rows are new objects; it is the empty string when nothing is selected.
            Dim selectedProduct As String = If(TryCast(DevicePackageGrid?.SelectedItem, DevicePackageRowDto)?.Product, String.Empty)
            Dim response = Await _adminConnection.GetDevicePackagesAsync(_deviceId, _cancellation.Token)
            _devicePackageRows = If(response?.Packages, New List(Of DevicePackageRowDto))
            DevicePackageGrid.ItemsSource = _devicePackageRows
            If Not String.IsNullOrWhiteSpace(selectedProduct) Then
                ' The match ignores case, so a selection of "App" is restored on a new row named
                ' "app"; if the product is gone, no row is reselected.
                Dim selected = _devicePackageRows.FirstOrDefault(Function(p) String.Equals(p.Product, selectedProduct, StringComparison.OrdinalIgnoreCase))
                If selected IsNot Nothing Then DevicePackageGrid.SelectedItem = selected
            End If
            PackagesStatusText.Text = If(_devicePackageRows.Count = 0, "No approved package versions are available.", "Package information loaded.")
            ApplyDefaultGridSort(DevicePackageGrid, "Product")
            UpdateDevicePackageActionButtons()
        End Function

        Private Async Function RefreshDevicePackagesAfterPackageTaskAsync() As Task
            ' The in-flight flag is set and the pending flag is cleared at the start of each pass,
            ' so a request that sets pending during the await causes exactly one more pass,
            ' however many requests arrived.
            Do
                _devicePackageRefreshInFlight = True
                _devicePackageRefreshPending = False
                Try
                    Await LoadDevicePackagesAsync()
                Catch ex As OperationCanceledException
                    ' Cancellation ends the loop silently, even if a refresh is pending.
                    Exit Do
                Catch ex As Exception
                    ' Other errors only update the status text, and the loop condition still runs
                    ' a queued refresh.
                    PackagesStatusText.Text = $"Package refresh failed. {ex.Message}"
                Finally
                    ' The in-flight flag is cleared on success, failure and cancellation alike.
                    _devicePackageRefreshInFlight = False
                End Try
            Loop While _devicePackageRefreshPending AndAlso Not _cancellation.IsCancellationRequested
        End Function


        Private Async Sub PackagesRemoveButton_Click(sender As Object, e As RoutedEventArgs)
            If Not HasAnyPermission("package.policy.manage") Then
                PackagesStatusText.Text = "You do not have permission to manage package policy."
                Return
            End If
            Dim selectedRow = GetSelectedSourceAssignment()
            If selectedRow Is Nothing Then
                AlverixDialogService.ShowInfo(Me, "Packages", "Select a package policy row.")
                Return
            End If
            Dim removalMessage = "Removing this policy only removes the package rule. It will not uninstall the package. To uninstall software, use the Packages tab or create a policy to keep the package uninstalled."
            If String.Equals(selectedRow.TargetType, "Group", StringComparison.OrdinalIgnoreCase) Then
                ' A blank TargetName falls back to TargetId in the warning text.
                Dim groupName = If(String.IsNullOrWhiteSpace(selectedRow.TargetName), selectedRow.TargetId, selectedRow.TargetName)
                removalMessage &= Environment.NewLine & Environment.NewLine & $"This is an inherited group policy from '{groupName}'. Removing it can affect every device that inherits policy from that group."
            End If
            If Not AlverixDialogService.ConfirmDanger(Me, "Remove Package Policy", removalMessage) Then Return
            Try
                PackagesStatusText.Text = "Removing package policy..."
                Dim result = Await _adminConnection.DeletePackageAssignmentAsync(New PackageAssignmentDeleteRequestDto() With {.AssignmentId = selectedRow.AssignmentId}, _cancellation.Token)
                ' A server message is preferred; otherwise a fixed success text is shown.
                PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(result?.Message), "Package policy removed.", result.Message)
                ' A full reload follows so both the grids and the assignment list reflect the
                ' deletion.
                Await LoadPackagesAsync()
            Catch ex As Exception
                PackagesStatusText.Text = $"Package policy removal failed. {ex.Message}"
            End Try
        End Sub

        Private Async Sub PackagesExcludeButton_Click(sender As Object, e As RoutedEventArgs)
            If Not HasAnyPermission("package.policy.manage") Then
                PackagesStatusText.Text = "You do not have permission to manage package policy."
                Return
            End If
            Dim selectedRow = TryCast(PackagesStateGrid?.SelectedItem, DevicePackagePolicyRow)
            ' Only inherited rows that carry a product name can be excluded.
            If selectedRow Is Nothing OrElse Not selectedRow.IsInherited OrElse String.IsNullOrWhiteSpace(selectedRow.Product) Then
                AlverixDialogService.ShowInfo(Me, "Packages", "Select an inherited package policy to exclude for this device.")
                Return
            End If
            Dim message = $"Exclude inherited package policy for {selectedRow.Product} on this device? This adds a direct device policy that blocks the inherited rule. It will not uninstall software by itself."
            If Not AlverixDialogService.ConfirmDanger(Me, "Exclude Inherited Package Policy", message) Then Return
            Try
                PackagesStatusText.Text = "Adding package policy exclusion..."
                ' The exclusion is a new enabled Device-targeted assignment with Intent "Exclude"
                ' for the row's product, with the device id in hyphenated "D" format and no fixed
                ' version.
                Dim assignment = New PackageAssignmentDto() With {
                    .TargetType = "Device",
                    .TargetId = _deviceId.ToString("D"),
                    .PackageId = selectedRow.Product,
                    .Intent = "Exclude",
                    .VersionMode = "LatestApproved",
                    .PackageVersion = String.Empty,
                    .Enabled = True
                }
                Dim result = Await _adminConnection.CreatePackageAssignmentAsync(New PackageAssignmentMutationRequestDto() With {.Assignment = assignment}, _cancellation.Token)
                PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(result?.Message), "Inherited package policy excluded for this device.", result.Message)
                ' A full reload follows so the new direct policy appears alongside the inherited
                ' one it blocks.
                Await LoadPackagesAsync()
            Catch ex As Exception
                PackagesStatusText.Text = $"Package policy exclusion failed. {ex.Message}"
            End Try
        End Sub

    End Class
End Namespace
