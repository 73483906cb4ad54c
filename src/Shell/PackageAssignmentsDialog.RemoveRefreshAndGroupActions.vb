' Handles the package dialog's buttons for removing a direct package policy, refreshing assignment
' data, and installing or uninstalling a package across a group. Each action handler checks a
' permission string first, then reads the selected grid row, asks the user to confirm, and calls
' the admin connection with the dialog's cancellation token. Outcomes are reported through
' `_statusText`. Exceptions are caught inside each handler and shown as status text, because Async
' Sub event handlers have no caller to receive them. Group install and uninstall share
' `ExecuteGroupPackageActionAsync`, which updates the selected row in place and then reloads the
' group rows.
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public NotInheritable Class PackageAssignmentsDialog
        Inherits Window

        Private Async Sub RemoveAssignment_Click(sender As Object, e As RoutedEventArgs)
            If Not HasAnyPermission(New String() {"package.policy.manage"}) Then
                _statusText.Text = "You do not have permission to manage package policy."
                Return
            End If

            ' The `TryCast` with `?.` gives Nothing when no row is selected or the selected item
            ' is not a policy row, so both cases fall into the check below.
            Dim assignment = TryCast(_assignmentsGrid.SelectedItem, PackagePolicyAssignmentRow)?.Assignment
            ' Only assignments made directly on this target can be removed here; anything else
            ' gets an info prompt instead.
            If assignment Is Nothing OrElse Not IsDirectTargetAssignment(assignment) Then
                AlverixDialogService.ShowInfo(GetDialogOwner(), "Package Policy", "Select a direct policy for this target.")
                Return
            End If

            Dim message = "Removing this policy only removes the package rule. It will not uninstall the package. To uninstall software, use the Packages tab or create a policy to keep the package uninstalled."
            If Not AlverixDialogService.ConfirmDanger(GetDialogOwner(), "Remove Package Policy", message) Then
                Return
            End If

            Try
                Dim result = Await _adminConnection.DeletePackageAssignmentAsync(New PackageAssignmentDeleteRequestDto With {
                    .AssignmentId = assignment.AssignmentId
                }, _cancellationToken)
                ' The server's message is shown whatever it says; only a null response or message
                ' falls back to the failure text.
                _statusText.Text = If(result?.Message, "Package policy could not be removed.")
            Catch ex As Exception
                _statusText.Text = $"Package policy could not be removed. {ex.Message}"
                ' A failed delete returns here, so the assignment list is not reloaded.
                Return
            End Try
            ' The reload has its own Try, so a load failure is reported separately from the
            ' delete. It replaces the delete's status text only when the reload throws.
            Try
                Await RefreshAssignmentsAsync()
                ' A reconciliation preview is only fetched when the dialog targets a device.
                If _isDeviceTarget Then Await PreviewReconciliationAsync()
            Catch ex As Exception
                _statusText.Text = $"Package data could not be loaded. {ex.Message}"
            End Try
        End Sub

        Private Async Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
            Try
                Await RefreshAssignmentsAsync()
                If _isDeviceTarget Then
                    Await PreviewReconciliationAsync()
                End If
            Catch ex As Exception
                _statusText.Text = $"Package data could not be loaded. {ex.Message}"
            End Try
        End Sub

        ''' <summary>
        ''' Package choices and then group rows load in sequence. If the first call throws, the
        ''' second is skipped.
        ''' </summary>
        Private Async Sub GroupPackagesRefresh_Click(sender As Object, e As RoutedEventArgs)
            Try
                Await LoadPackageChoicesAsync()
                Await LoadGroupPackageRowsAsync()
            Catch ex As Exception
                _statusText.Text = $"Package data could not be loaded. {ex.Message}"
            End Try
        End Sub

        Private Async Sub GroupInstall_Click(sender As Object, e As RoutedEventArgs)
            If Not HasAnyPermission(New String() {"package.group.install"}) Then
                _statusText.Text = "You do not have permission to install packages to groups."
                ' The action buttons are updated after the denial so their state matches the
                ' permission check.
                UpdateGroupPackageActionButtons()
                Return
            End If
            Dim row = TryCast(_groupPackagesGrid.SelectedItem, GroupPackageRow)
            ' A missing selection or a row without an approved version ends the handler silently,
            ' because the version is what gets installed.
            If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.LatestApprovedVersion) Then Return
            Dim groupId As Guid
            ' The target id must parse as a Guid group id; otherwise nothing happens.
            If Not Guid.TryParse(_targetId, groupId) Then Return
            Dim message = $"Package: {row.Product} {row.LatestApprovedVersion}"
            If row.IsAlverixClientUpgradePackage Then
                message &= Environment.NewLine & Environment.NewLine &
                         "Alverix Client will temporarily disconnect while the MSI upgrade runs. Final success is confirmed when the Client reconnects and reports the target version."
            End If
            If Not ConfirmGroupPackageAction("Install Package To Group", row, message) Then Return
            ' The request is wrapped in a lambda so it only starts inside
            ' `ExecuteGroupPackageActionAsync`, after the "Creating" status is set and within its
            ' Try.
            Await ExecuteGroupPackageActionAsync(row, Function() _adminConnection.InstallGroupPackageAsync(New GroupPackageActionRequestDto With {.GroupId = groupId, .Product = row.Product, .Version = row.LatestApprovedVersion}, _cancellationToken), "Package install task created", "Install task created")
        End Sub

        Private Async Sub GroupUninstall_Click(sender As Object, e As RoutedEventArgs)
            If Not HasAnyPermission(New String() {"package.group.uninstall"}) Then
                _statusText.Text = "You do not have permission to uninstall packages from groups."
                UpdateGroupPackageActionButtons()
                Return
            End If
            Dim row = TryCast(_groupPackagesGrid.SelectedItem, GroupPackageRow)
            If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.LatestApprovedVersion) Then Return
            Dim groupId As Guid
            If Not Guid.TryParse(_targetId, groupId) Then Return
            ' A row flagged RequiredByPolicy, or a matching Uninstall-intent assignment compared by
            ' product ignoring case, gets the three-way policy prompt before the usual
            ' confirmation.
            If row.RequiredByPolicy OrElse _assignments.Any(Function(item) item.Intent = "Uninstall" AndAlso String.Equals(item.PackageId, row.Product, StringComparison.OrdinalIgnoreCase)) Then
                Dim policyMessage = $"Uninstall {row.Product} from devices in group {_targetName}?" & Environment.NewLine & Environment.NewLine &
                                    "This package is required by package policy for one or more devices in this group. If you uninstall it, Alverix may reinstall it when policy is enforced again."
                Dim result = MessageBox.Show(GetDialogOwner(), policyMessage & Environment.NewLine & Environment.NewLine &
                                             "Yes: Uninstall once   No: Open Policy   Cancel: Cancel",
                                             "Uninstall Package From Group", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                ' "No" switches to the policy tab instead of uninstalling. Cancel, or closing the
                ' box, falls through to the next check and returns.
                If result = MessageBoxResult.No Then
                    SelectPolicyTab()
                    Return
                End If
                If result <> MessageBoxResult.Yes Then Return
            End If
            ' Even after "Yes" above, the usual confirmation still runs before the uninstall is
            ' sent.
            If Not ConfirmGroupPackageAction("Uninstall Package From Group", row, $"Package: {row.Product}") Then Return
            ' Unlike install, the uninstall request carries no version, only the group and
            ' product.
            Await ExecuteGroupPackageActionAsync(row, Function() _adminConnection.UninstallGroupPackageAsync(New GroupPackageActionRequestDto With {.GroupId = groupId, .Product = row.Product}, _cancellationToken), "Package uninstall task created", "Uninstall task created")
        End Sub

        ''' <summary>
        ''' Runs one group package request and records its result. A null or unsuccessful response
        ''' leaves the row untouched and shows the server message or a fallback. On success it
        ''' updates the row's summary, result and pending count, refreshes the grid, sets the
        ''' status, and then reloads the group rows.
        ''' </summary>
        Private Async Function ExecuteGroupPackageActionAsync(row As GroupPackageRow, action As Func(Of Task(Of GroupPackageActionResponseDto)), actionResult As String, statusSummary As String) As Task
            Try
                _statusText.Text = "Creating group package task..."
                Dim response = Await action()
                If response Is Nothing OrElse Not response.Success Then
                    _statusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Package task could not be created.", response.Message)
                    Return
                End If

                row.StatusSummary = statusSummary
                row.LastActionResult = actionResult
                ' The pending count starts at 1 when the row had none, and otherwise adds one; for
                ' example, 2 becomes 3.
                row.PendingCountValue = If(row.PendingCountValue Is Nothing, 1, row.PendingCountValue.Value + 1)
                ' `Items.Refresh` re-reads the rows so the edited values show before the awaited
                ' reload below finishes.
                _groupPackagesGrid.Items.Refresh()
                _statusText.Text = $"{actionResult} for group {_targetName}. View progress in Tasks."
                Await LoadGroupPackageRowsAsync()
            Catch ex As Exception
                _statusText.Text = $"Package task could not be created. {ex.Message}"
            End Try
        End Function
    End Class
End Namespace
