' Handlers for the security pane's user and role buttons, all following one sequence: take the
' selected user or role, gather input through a dialog or text prompt, sometimes confirm,
' sometimes ask for a reason, then pass the admin-connection call to RunSecurityMutationAsync.
' Every server call shares _adminConnection and _connectionCancellation.Token. Any cancel, missing
' selection or blank input returns early, before anything is sent.
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls.AppCard
Imports Alverix.Studio.Services
Imports Microsoft.Win32
Imports Alverix.Studio.Views.Forms.Dialogs

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Sub SecurityResetPasswordButton_Click(sender As Object, e As RoutedEventArgs)
        Dim user = GetSelectedSecurityUser(True)
        If user Is Nothing Then
            Return
        End If

        ' The dialog owns the new password. It is read later, inside the mutation lambda.
        Dim dialog As New SecurityPasswordResetDialog(user.Username) With {.Owner = Me}
        ' GetValueOrDefault(False) treats a null DialogResult the same as Cancel.
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If
        ' The reason is asked for only after the password dialog is accepted. Cancelling it
        ' discards the password that was entered.
        Dim reason = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "security.user.resetpassword", "Reset Password", user.Username, _connectionCancellation.Token)
        If reason.Cancelled Then
            Return
        End If

        ' The call is wrapped in a lambda, so RunSecurityMutationAsync starts it itself rather
        ' than receiving a task that is already running.
        Await RunSecurityMutationAsync("Reset Password", Function() _adminConnection.ResetSecurityUserPasswordAsync(user.Username, dialog.Password, _connectionCancellation.Token, reason.Reason))
    End Sub

    Private Async Sub SecurityResetTwoFactorButton_Click(sender As Object, e As RoutedEventArgs)
        Dim user = GetSelectedSecurityUser(True)
        ' OrElse short-circuits, so no confirmation appears when nothing is selected.
        If user Is Nothing OrElse Not AlverixDialogService.ConfirmDanger(Me, "Reset 2FA", "Reset two-factor authentication for this user?" & Environment.NewLine & Environment.NewLine & "They will need to set it up again before they can sign in if two-factor authentication is required.") Then
            Return
        End If
        Dim reason = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "auth.2fa.reset_by_admin", "Reset 2FA", user.Username, _connectionCancellation.Token)
        If reason.Cancelled Then
            Return
        End If
        Await RunSecurityMutationAsync("Reset 2FA", Function() _adminConnection.ResetSecurityUserTwoFactorAsync(user.Username, _connectionCancellation.Token, reason.Reason))
    End Sub

    ''' <summary>
    ''' The add and remove buttons share one routine. The flag picks the prompt title and is sent to
    ''' the server.
    ''' </summary>
    Private Async Sub SecurityAddUserRoleButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetSelectedUserRoleAsync(True)
    End Sub

    Private Async Sub SecurityRemoveUserRoleButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetSelectedUserRoleAsync(False)
    End Sub

    Private Async Function SetSelectedUserRoleAsync(addRole As Boolean) As Task
        Dim user = GetSelectedSecurityUser(True)
        If user Is Nothing Then
            Return
        End If
        ' The prompt starts empty, so input of only spaces, such as "  ", counts as cancelled.
        Dim roleName = PromptSecurityText(If(addRole, "Add Role", "Remove Role"), $"Role name for {user.Username}", String.Empty)
        If String.IsNullOrWhiteSpace(roleName) Then
            Return
        End If
        ' The role name is trimmed before sending.
        Await RunSecurityMutationAsync(If(addRole, "Add Role", "Remove Role"), Function() _adminConnection.SetSecurityUserRoleAsync(user.Username, roleName.Trim(), addRole, _connectionCancellation.Token))
    End Function

    Private Async Sub SecurityCreateRoleButton_Click(sender As Object, e As RoutedEventArgs)
        ' No selection is needed here, unlike every other handler in this class.
        Dim dialog As New SecurityRoleEditorDialog() With {.Owner = Me}
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If
        ' Creation skips the reason prompt.
        Await RunSecurityMutationAsync("Create Role", Function() _adminConnection.CreateSecurityRoleAsync(dialog.RoleName, dialog.Description, _connectionCancellation.Token))
    End Sub

    Private Async Sub SecurityDeleteRoleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim role = GetSelectedSecurityRole(True)
        If role Is Nothing Then
            Return
        End If
        ' Protected roles are refused on the client before any confirmation or reason prompt.
        ' Rename repeats the same guard.
        If role.IsProtectedSystemRole Then
            AlverixDialogService.ShowInfo(Me, "Delete Role", "System Administrator is a protected system role.")
            Return
        End If
        If Not AlverixDialogService.ConfirmDanger(Me, "Delete Role", $"Delete role '{role.Name}'?") Then
            Return
        End If
        Dim reason = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "security.role.delete", "Delete Role", role.Name, _connectionCancellation.Token)
        If reason.Cancelled Then
            Return
        End If
        Await RunSecurityMutationAsync("Delete Role", Function() _adminConnection.DeleteSecurityRoleAsync(role.Name, _connectionCancellation.Token, reason.Reason))
    End Sub

    Private Async Sub SecurityRenameRoleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim role = GetSelectedSecurityRole(True)
        If role Is Nothing Then
            Return
        End If
        If role.IsProtectedSystemRole Then
            AlverixDialogService.ShowInfo(Me, "Rename Role", "System Administrator is a protected system role.")
            Return
        End If
        Dim newName = PromptSecurityText("Rename Role", "New role name", role.Name)
        ' The check is ordinal and case-sensitive, so renaming "Admins" to "admins" still goes
        ' ahead. Only text identical to the current name ends the handler.
        If String.IsNullOrWhiteSpace(newName) OrElse String.Equals(newName, role.Name, StringComparison.Ordinal) Then
            Return
        End If
        ' The old name identifies the role. Unlike delete, rename asks for no reason.
        Await RunSecurityMutationAsync("Rename Role", Function() _adminConnection.RenameSecurityRoleAsync(role.Name, newName.Trim(), _connectionCancellation.Token))
    End Sub

End Class
End Namespace
