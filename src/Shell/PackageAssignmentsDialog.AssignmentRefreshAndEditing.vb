' Loads, shows, creates and edits package policy assignments for one device or group target of the
' dialog. Refreshing fetches every assignment for the target, disabled ones included, wraps each
' in a display row, binds and sorts the grid, then updates the detail pane. The reconciliation
' preview runs only for device targets whose id parses as a Guid. Add and edit both check the
' manage permission, run the editor, send the change, then reload the assignments and, for
' devices, the preview. A failed save stops before reloading, and a failed reload is reported on
' its own.
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Partial Public NotInheritable Class PackageAssignmentsDialog
      Inherits Window

      ''' <summary>
      ''' Loads policy rows for the current managed device or group.
      ''' </summary>
      Private Async Function RefreshAssignmentsAsync() As Task
            Dim response = Await _adminConnection.GetPackageAssignmentsAsync(New PackageAssignmentListRequestDto With {
                  .TargetType = If(_isDeviceTarget, "Device", "Group"),
                  .TargetId = _targetId,
                  .IncludeDisabled = True
            }, _cancellationToken)
            ' A null response or a null Assignments list becomes an empty list, so the count and
            ' projection below never touch Nothing.
            _assignments = If(response?.Assignments, New List(Of PackageAssignmentDto)())
            _assignmentRows = _assignments.Select(Function(item) New PackagePolicyAssignmentRow(item)).ToList()
            _assignmentsGrid.ItemsSource = _assignmentRows
            ApplyDefaultSort(_assignmentsGrid, "PackageId")
            ' This status replaces any message set earlier, including a server message from a save
            ' just made.
            _statusText.Text = If(_assignments.Count = 0, "No package policies found.", "Package policies refreshed.")
            UpdateAssignmentDetails()
      End Function

      ''' <summary>
      ''' Requests reconciliation rows for the selected managed device.
      ''' </summary>
      Private Async Function PreviewReconciliationAsync() As Task
            Dim deviceId As Guid
            ' Group targets and ids that are not Guids return quietly, which leaves whatever
            ' reconciliation rows the grid already shows.
            If Not _isDeviceTarget OrElse Not Guid.TryParse(_targetId, deviceId) Then Return
            Dim response = Await _adminConnection.PreviewPackageReconciliationAsync(New PackageReconciliationRequestDto With {.DeviceId = deviceId}, _cancellationToken)
            _reconciliationRows = If(response?.Rows, New List(Of PackageReconciliationRowDto)())
            _reconciliationDisplayRows = _reconciliationRows.Select(Function(item) New PackagePolicyReconciliationRow(item)).ToList()
            _reconciliationGrid.ItemsSource = _reconciliationDisplayRows
            ' Status changes only when no rows come back; otherwise the refresh message stays.
            If _reconciliationRows.Count = 0 Then _statusText.Text = "No package policy applies to this device."
      End Function

      ''' <summary>
      ''' Opens the assignment editor and creates a direct target policy.
      ''' </summary>
      Private Async Sub AddAssignment_Click(sender As Object, e As RoutedEventArgs)
            Await AddAssignmentAsync()
      End Sub

      ''' <summary>
      ''' Creates a direct policy and refreshes the preview.
      ''' </summary>
      Private Async Function AddAssignmentAsync() As Task
            If Not HasAnyPermission("package.policy.manage") Then
                  _statusText.Text = "You do not have permission to manage package policy."
                  Return
            End If
            Dim dialog As New PackageAssignmentEditorDialog(_allProducts, _approvedVersionsByProduct, Nothing) With {.Owner = GetDialogOwner()}
            ' A False dialog result ends here without calling the server.
            If Not dialog.ShowDialog() Then Return
            Dim assignment = dialog.Assignment
            ' The editor result is stamped with this dialog's target, so the new policy is always
            ' direct to the current device or group.
            assignment.TargetType = If(_isDeviceTarget, "Device", "Group")
            assignment.TargetId = _targetId
            Try
                  Dim response = Await _adminConnection.CreatePackageAssignmentAsync(New PackageAssignmentMutationRequestDto With {.Assignment = assignment}, _cancellationToken)
                  _statusText.Text = If(response?.Message, String.Empty)
            Catch ex As Exception
                  _statusText.Text = $"Package policy could not be saved. {ex.Message}"
                  Return
            End Try
            Try
                  ' On success this replaces the server's save message with the refresh status.
                  Await RefreshAssignmentsAsync()
                  If _isDeviceTarget Then Await PreviewReconciliationAsync()
            Catch ex As Exception
                  _statusText.Text = $"Package data could not be loaded. {ex.Message}"
            End Try
      End Function

      ''' <summary>
      ''' Opens the selected direct policy for editing.
      ''' </summary>
      Private Async Sub EditAssignment_Click(sender As Object, e As RoutedEventArgs)
            ' With no selection, or a selection that is not an assignment row, Nothing is passed
            ' and the check in EditAssignmentAsync rejects it.
            Await EditAssignmentAsync(TryCast(_assignmentsGrid.SelectedItem, PackagePolicyAssignmentRow)?.Assignment)
      End Sub

      ''' <summary>
      ''' Updates the selected direct policy.
      ''' </summary>
      Private Async Function EditAssignmentAsync(assignment As PackageAssignmentDto) As Task
            If Not HasAnyPermission("package.policy.manage") Then
                  _statusText.Text = "You do not have permission to manage package policy."
                  Return
            End If
            ' Only assignments that IsDirectTargetAssignment accepts can be edited here; anything
            ' else shows an info prompt instead.
            If assignment Is Nothing OrElse Not IsDirectTargetAssignment(assignment) Then
                  AlverixDialogService.ShowInfo(GetDialogOwner(), "Package Policy", "Select a direct policy for this target.")
                  Return
            End If
            Dim dialog As New PackageAssignmentEditorDialog(_allProducts, _approvedVersionsByProduct, assignment) With {.Owner = GetDialogOwner()}
            If Not dialog.ShowDialog() Then Return
            Try
                  ' Unlike the add path, the target is not re-stamped, so the assignment is sent
                  ' exactly as the editor returns it.
                  Dim response = Await _adminConnection.UpdatePackageAssignmentAsync(New PackageAssignmentMutationRequestDto With {.Assignment = dialog.Assignment}, _cancellationToken)
                  _statusText.Text = If(response?.Message, String.Empty)
            Catch ex As Exception
                  _statusText.Text = $"Package policy could not be saved. {ex.Message}"
                  Return
            End Try
            Try
                  Await RefreshAssignmentsAsync()
                  If _isDeviceTarget Then Await PreviewReconciliationAsync()
            Catch ex As Exception
                  _statusText.Text = $"Package data could not be loaded. {ex.Message}"
            End Try
      End Function
End Class
End Namespace
