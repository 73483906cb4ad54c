' Lets the main window create, edit, enable, disable and delete security users through the admin
' connection. Edits start in a modal editor dialog. After it is confirmed, the user record is
' created or updated first, then role grants and revocations are sent one at a time. Finally the
' security lists are reloaded and the user is selected again. The button handlers share the
' selected user, `_adminConnection` and `_connectionCancellation`, and pass each change to
' `RunSecurityMutationAsync` as a deferred call.
#Region "Imports"

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Threading
Imports AlverixStudio.Indicators
Imports AlverixStudio.Infrastructure
Imports AlverixStudio.Services
Imports AlverixStudio.Views
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Common
Imports Alverix.Protocol.Enums
Imports Alverix.Protocol.Infrastructure
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Services

#End Region

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

#Region "Security UI"

    ''' <summary>
    ''' A Nothing user means create mode, and any other user means edit mode. Once the dialog is
    ''' confirmed, the user record is saved before any role change is sent, so a new user exists
    ''' before roles are granted to it.
    ''' </summary>
    Private Async Function ShowSecurityUserEditorAsync(user As SecurityUserDto) As Task
        Dim dlg = New SecurityUserEditorDialog(user, _securityRoles) With {.Owner = Me}
        Dim result As Boolean? = dlg.ShowDialog()
        ' Cancelling or closing the dialog returns before any request is sent.
        If Not result.GetValueOrDefault(False) Then Return

        Dim actionText = If(user Is Nothing, "Create User", "Edit User")
        ' Roles are compared ignoring case, and a user with no Roles list counts as having none.
        ' For example, original {Admin, Viewer} and assigned {admin, Editor} grant Editor and
        ' revoke Viewer; Admin is left alone.
        Dim originalRoleNames As New HashSet(Of String)((If(user?.Roles, New List(Of String)())), StringComparer.OrdinalIgnoreCase)
        Dim assignedRoleNames As New HashSet(Of String)(dlg.AssignedRoleNames, StringComparer.OrdinalIgnoreCase)
        ' Role requests address the username from the dialog, which is the new name when an edit
        ' renames the user.
        Dim targetUsername As String = dlg.Username
        Dim requiresAuthorizationReload As Boolean = False

        Try
            If user Is Nothing Then
                Await _adminConnection.CreateSecurityUserAsync(dlg.Username, dlg.DisplayName, dlg.Password, _connectionCancellation.Token)
            Else
                Await _adminConnection.UpdateSecurityUserAsync(user.Username, dlg.Username, dlg.DisplayName, dlg.UserIsEnabled, _connectionCancellation.Token)
                targetUsername = dlg.Username
            End If

            ' Grants go before revocations, each sorted case-insensitively, with one request per
            ' role. If a request fails partway through, the earlier changes stay applied on the
            ' server.
            For Each roleName In assignedRoleNames.Where(Function(candidateRole) Not originalRoleNames.Contains(candidateRole)).OrderBy(Function(candidateRole) candidateRole, StringComparer.OrdinalIgnoreCase)
                Await _adminConnection.SetSecurityUserRoleAsync(targetUsername, roleName, True, _connectionCancellation.Token)
            Next

            For Each roleName In originalRoleNames.Where(Function(candidateRole) Not assignedRoleNames.Contains(candidateRole)).OrderBy(Function(candidateRole) candidateRole, StringComparer.OrdinalIgnoreCase)
                Await _adminConnection.SetSecurityUserRoleAsync(targetUsername, roleName, False, _connectionCancellation.Token)
            Next

            Await LoadSecurityManagementAsync()
            SelectSecurityUser(targetUsername)
            _securityStatusText.Text = $"{actionText} completed."
        Catch ex As StudioAdminRequestException When ex.IsAuthorizationDenied
            AlverixDialogService.ShowInfo(Me, actionText, "Permission denied.")
            _securityStatusText.Text = "Permission denied."
            requiresAuthorizationReload = True
        Catch ex As OperationCanceledException
        Catch ex As Exception
            AlverixDialogService.ShowWarning(Me, actionText, If(String.IsNullOrWhiteSpace(ex.Message), "Operation failed.", ex.Message))
            _securityStatusText.Text = If(String.IsNullOrWhiteSpace(ex.Message), "Operation failed.", ex.Message)
            requiresAuthorizationReload = True
        End Try

        ' This reload runs only after a denial or a failure. The success path has already reloaded
        ' inside the Try block.
        If requiresAuthorizationReload Then
            Await LoadSecurityManagementAsync()
            SelectSecurityUser(targetUsername)
        End If
    End Function

    Private Async Sub SecurityEnableUserButton_Click(sender As Object, e As RoutedEventArgs)
        Dim user = GetSelectedSecurityUser(True)
        If user Is Nothing Then Return
        ' Enabling reuses the update call with the user's current name and display name, so only
        ' the enabled flag changes.
        Await RunSecurityMutationAsync("Enable User", Function() _adminConnection.UpdateSecurityUserAsync(user.Username, user.Username, user.DisplayName, True, _connectionCancellation.Token))
    End Sub

    Private Async Sub SecurityDisableUserButton_Click(sender As Object, e As RoutedEventArgs)
        Dim user = GetSelectedSecurityUser(True)
        If user Is Nothing Then Return
        ' Protected users are turned away locally, before any request is made.
        If user.IsProtected Then
            AlverixDialogService.ShowInfo(Me, "Disable User", "Protected admin users cannot be disabled.")
            Return
        End If
        Await RunSecurityMutationAsync("Disable User", Function() _adminConnection.UpdateSecurityUserAsync(user.Username, user.Username, user.DisplayName, False, _connectionCancellation.Token))
    End Sub

    Private Async Sub SecurityDeleteUserButton_Click(sender As Object, e As RoutedEventArgs)
        Dim user = GetSelectedSecurityUser(True)
        If user Is Nothing Then Return
        If user.IsProtected Then
            AlverixDialogService.ShowInfo(Me, "Delete User", "Protected admin users cannot be deleted.")
            Return
        End If
        If Not AlverixDialogService.ConfirmDanger(Me, "Delete User", $"Delete user '{user.Username}'?") Then Return
        ' A reason is requested under the "security.user.delete" key after the danger
        ' confirmation. Cancelling that prompt also abandons the delete.
        Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "security.user.delete", "Delete User", user.Username, _connectionCancellation.Token)
        If reasonResult.Cancelled Then Return
        Await RunSecurityMutationAsync("Delete User", Function() _adminConnection.DeleteSecurityUserAsync(user.Username, _connectionCancellation.Token, reasonResult.Reason))
    End Sub

#End Region
End Class
End Namespace
