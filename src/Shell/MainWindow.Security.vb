' Code-behind handlers for the security admin screen in a WPF window, letting the user edit a
' role's description, copy a role, add or remove role permissions, and toggle user-role and
' role-permission assignment checkboxes. Each handler checks the current selection, stops early on
' a missing selection or the protected system role, and prompts or confirms as needed. Every
' request goes to _adminConnection with the shared _connectionCancellation token. The handlers
' then run it through RunSecurityMutationAsync, or RunSecurityAssignmentMutationAsync for the
' checkboxes. The _isUpdatingSecurityAssignments flag is shared so that row changes made by code
' are not taken for user clicks.
Option Strict Off
Option Explicit On
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports System.Windows

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Sub SecuritySetRoleDescriptionButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRole = GetSelectedSecurityRole(True)
        If selectedRole Is Nothing Then
            Return
        End If

        ' Protected roles are refused before any prompt, so no request is sent for them.
        If selectedRole.IsProtectedSystemRole Then
            AlverixDialogService.ShowInfo(Me, "Edit Description", "System Administrator is a protected system role.")
            Return
        End If

        Dim description = PromptSecurityText(
            "Edit Description",
            "Description",
            selectedRole.Description)

        ' The role is named by its current name, and only its description changes.
        Await RunSecurityMutationAsync(
            "Edit Description",
            Function() _adminConnection.SetSecurityRoleDescriptionAsync(selectedRole.Name, description, _connectionCancellation.Token))
    End Sub

    Private Async Sub SecurityCopyRoleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRole = GetSelectedSecurityRole(True)
        If selectedRole Is Nothing Then
            Return
        End If

        Dim newName = PromptSecurityText(
            "Copy Role",
            "New role name",
            $"{selectedRole.Name} Copy")
        ' A blank or whitespace-only name ends the copy without contacting the server.
        If String.IsNullOrWhiteSpace(newName) Then
            Return
        End If

        Await RunSecurityMutationAsync(
            "Copy Role",
            Function() _adminConnection.CopySecurityRoleAsync(selectedRole.Name, newName, _connectionCancellation.Token))
    End Sub

    Private Async Sub SecurityAddRolePermissionButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetSelectedRolePermissionAsync(True)
    End Sub

    Private Async Sub SecurityRemoveRolePermissionButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetSelectedRolePermissionAsync(False)
    End Sub

    Private Async Sub SecurityUserRoleCheckBox_Click(sender As Object, e As RoutedEventArgs)
        ' The flag is raised while code itself changes IsAssigned, so such changes are not sent as
        ' requests.
        If _isUpdatingSecurityAssignments Then
            Return
        End If

        ' The row comes from the clicked element's DataContext, and its current IsAssigned value
        ' is sent as the wanted state.
        Dim row = TryCast(TryCast(sender, FrameworkElement)?.DataContext, SecurityAssignmentRow)
        Dim selectedUser = GetSelectedSecurityUser(True)
        If row Is Nothing OrElse selectedUser Is Nothing Then
            Return
        End If

        Await RunSecurityAssignmentMutationAsync(
            "Update User Role",
            Function() _adminConnection.SetSecurityUserRoleAsync(selectedUser.Username, row.Key, row.IsAssigned, _connectionCancellation.Token))
    End Sub

    Private Async Sub SecurityRolePermissionCheckBox_Click(sender As Object, e As RoutedEventArgs)
        If _isUpdatingSecurityAssignments Then
            Return
        End If

        Dim row = TryCast(TryCast(sender, FrameworkElement)?.DataContext, SecurityAssignmentRow)
        Dim selectedRole = GetSelectedSecurityRole(True)
        If row Is Nothing OrElse selectedRole Is Nothing Then
            Return
        End If

        ' For the protected role, the click is undone by inverting IsAssigned with the flag
        ' raised, then the rows are rebuilt.
        If selectedRole.IsProtectedSystemRole Then
            _isUpdatingSecurityAssignments = True
            row.IsAssigned = Not row.IsAssigned
            _isUpdatingSecurityAssignments = False
            AlverixDialogService.ShowInfo(Me, "Update Role Permission", "System Administrator is a protected system role.")
            RebuildSecurityRolePermissionRows()
            Return
        End If

        ' Confirmation is asked only when a dangerous permission is being turned on, and removing
        ' one needs none. Declining sets the box back to unassigned.
        If row.IsAssigned AndAlso row.IsDangerous AndAlso Not AlverixDialogService.ConfirmDanger(
            Me,
            "Dangerous Permission",
            $"Add dangerous permission '{row.Key}' to role '{selectedRole.Name}'?") Then
            _isUpdatingSecurityAssignments = True
            row.IsAssigned = False
            _isUpdatingSecurityAssignments = False
            RebuildSecurityRolePermissionRows()
            Return
        End If

        Await RunSecurityAssignmentMutationAsync(
            "Update Role Permission",
            Function() _adminConnection.SetSecurityRolePermissionAsync(selectedRole.Name, row.Key, row.IsAssigned, _connectionCancellation.Token))
    End Sub

    Private Async Function SetSelectedRolePermissionAsync(addPermission As Boolean) As Task
        Dim role = GetSelectedSecurityRole(True)
        If role Is Nothing Then
            Return
        End If

        If role.IsProtectedSystemRole Then
            AlverixDialogService.ShowInfo(Me, If(addPermission, "Add Permission", "Remove Permission"), "System Administrator is a protected system role.")
            Return
        End If

        ' The key is prefilled from the permissions grid's selected item, or left empty when
        ' nothing suitable is selected.
        Dim selectedPermission = TryCast(_securityPermissionsGrid?.SelectedItem, SecurityPermissionDto)
        Dim permissionKey = If(selectedPermission?.PermissionKey, String.Empty)
        Dim key = PromptSecurityText(
            If(addPermission, "Add Permission", "Remove Permission"),
            $"Permission key for {role.Name}",
            permissionKey)
        ' A blank key ends the operation, and the same path serves adding and removing.
        If String.IsNullOrWhiteSpace(key) Then
            Return
        End If

        Await RunSecurityMutationAsync(
            If(addPermission, "Add Permission", "Remove Permission"),
            Function() _adminConnection.SetSecurityRolePermissionAsync(role.Name, key, addPermission, _connectionCancellation.Token))
    End Function

    ''' <summary>
    ''' T only lets actions with any result type be passed, and the result is discarded.
    ''' </summary>
    Private Async Function RunSecurityMutationAsync(Of T)(title As String, action As Func(Of Task(Of T))) As Task
        ' An OperationCanceledException is swallowed, so a cancelled request shows no dialog and
        ' leaves the status text as it was.
        Try
            Await action()
            ' The security data is reloaded only after the action succeeds, and the completion
            ' status is set after that reload.
            Await LoadSecurityManagementAsync()
            _securityStatusText.Text = $"{title} completed."
        Catch ex As StudioAdminRequestException When ex.IsAuthorizationDenied
            AlverixDialogService.ShowInfo(Me, title, "Permission denied.")
            _securityStatusText.Text = "Permission denied."
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' An exception with an empty message is reported as "Operation failed." in both the
            ' dialog and the status text.
            AlverixDialogService.ShowWarning(Me, title, If(String.IsNullOrWhiteSpace(ex.Message), "Operation failed.", ex.Message))
            _securityStatusText.Text = If(String.IsNullOrWhiteSpace(ex.Message), "Operation failed.", ex.Message)
        End Try
    End Function

End Class
End Namespace
