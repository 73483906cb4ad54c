' Loads the security users, roles and permissions from the admin connection into the window's
' collections, and routes the security grid and buttons to that load or to the user editor. Each
' list is requested only when the caller holds a matching view or manage permission; otherwise an
' empty response stands in for it. All three fetches finish before any collection is cleared. The
' previous user and role selection is restored by name, and only then are the user-role and
' role-permission rows rebuilt.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Common
Imports Alverix.Common.Monitoring.Snmp
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Browser
Imports Alverix.Studio.Services
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports WpfBinding = System.Windows.Data.Binding
Imports WpfButton = System.Windows.Controls.Button
Imports WpfCheckBox = System.Windows.Controls.CheckBox
Imports WpfColor = System.Windows.Media.Color
Imports WpfComboBox = System.Windows.Controls.ComboBox
Imports WpfKeyEventArgs = System.Windows.Input.KeyEventArgs
Imports WpfMouseButtonEventArgs = System.Windows.Input.MouseButtonEventArgs
Imports WpfMouseEventArgs = System.Windows.Input.MouseEventArgs
Imports WpfPoint = System.Windows.Point
Imports WpfTextBox = System.Windows.Controls.TextBox
Imports WpfWindow = System.Windows.Window

Namespace Shell
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Security Management"

    Private Async Function LoadSecurityManagementAsync() As Task
        Try
            ' Selection is remembered by name before the collections are cleared, because the
            ' selected objects are discarded and replaced; an empty name means nothing was
            ' selected.
            Dim selectedUsername = If(Me.GetSelectedSecurityUser(False)?.Username, String.Empty)
            Dim selectedRoleName = If(Me.GetSelectedSecurityRole(False)?.Name, String.Empty)

            Dim usersResponse As SecurityUserListResponseDto
            Dim rolesResponse As SecurityRoleListResponseDto
            Dim permissionsResponse As SecurityPermissionListResponseDto

            If Me.HasAnyPermission("security.view_users", "security.manage_users") Then
                usersResponse = Await Me._adminConnection.GetSecurityUsersAsync(Me._connectionCancellation.Token)
            Else
                usersResponse = New SecurityUserListResponseDto()
            End If

            If Me.HasAnyPermission("security.view_roles", "security.manage_roles") Then
                rolesResponse = Await Me._adminConnection.GetSecurityRolesAsync(Me._connectionCancellation.Token)
            Else
                rolesResponse = New SecurityRoleListResponseDto()
            End If

            ' Permissions are gated by the same role keys as the roles list.
            If Me.HasAnyPermission("security.view_roles", "security.manage_roles") Then
                permissionsResponse = Await Me._adminConnection.GetSecurityPermissionsAsync(Me._connectionCancellation.Token)
            Else
                permissionsResponse = New SecurityPermissionListResponseDto()
            End If

            ' Fetching is complete at this point, so a failed request above leaves the previously
            ' loaded data in place.
            Me._securityUsers.Clear()
            Me._securityUserRows.Clear()
            ' A null list from the server is treated as empty. Each DTO is stored both raw and
            ' wrapped in a grid row, and the two collections are filled in the same order.
            For Each user In If(usersResponse.Users, New List(Of SecurityUserDto)())
                Me._securityUsers.Add(user)
                Me._securityUserRows.Add(New SecurityUserRow(user))
            Next

            Me._securityRoles.Clear()
            Me._securityRoleRows.Clear()
            For Each role In If(rolesResponse.Roles, New List(Of SecurityRoleDto)())
                Me._securityRoles.Add(role)
                Me._securityRoleRows.Add(New SecurityRoleRow(role))
            Next

            Me._securityPermissions.Clear()
            ' Sorted by category, then by key within a category, so permissions in one category
            ' appear together in key order.
            For Each permission In If(permissionsResponse.Permissions, New List(Of SecurityPermissionDto)()).
                OrderBy(Function(item) item.Category).
                ThenBy(Function(item) item.PermissionKey)
                Me._securityPermissions.Add(permission)
            Next

            Me.RestoreSecuritySelection(selectedUsername, selectedRoleName)
            Me.RebuildSecurityUserRoleRows()
            Me.RebuildSecurityRolePermissionRows()
            ' The loaded flag is set only when every step succeeds; any exception skips it.
            Me._securityLoaded = True
            Me._securityStatusText.Text = $"Loaded {Me._securityUsers.Count} user(s), {Me._securityRoles.Count} role(s), and {Me._securityPermissions.Count} permission(s)."
        Catch ex As StudioAdminRequestException When ex.IsAuthorizationDenied
            Me._securityStatusText.Text = "Permission denied."
        Catch ex As OperationCanceledException
        Catch ex As Exception
            Me._securityStatusText.Text = $"Security load failed: {ex.Message}"
        End Try
    End Function

#End Region

#Region "Security Event Handlers"

    Private Async Sub SecurityUsersGrid_MouseDoubleClick(sender As Object, e As WpfMouseButtonEventArgs)
        ' Double-clicks do nothing unless the user may manage users.
        If Not Me.HasAnyPermission("security.manage_users") Then
            Return
        End If

        Dim header = FindAncestor(Of DataGridColumnHeader)(TryCast(e.OriginalSource, DependencyObject))
        ' Double-clicks on a column header are ignored, so only clicks on rows open the editor.
        If header IsNot Nothing Then
            Return
        End If

        Await Me.ShowSecurityUserEditorAsync(Me.GetSelectedSecurityUser(False))
    End Sub

    Private Async Sub SecurityRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await Me.LoadSecurityManagementAsync()
    End Sub

    Private Async Sub SecurityCreateUserButton_Click(sender As Object, e As RoutedEventArgs)
        ' Passing Nothing opens the editor for a new user.
        Await Me.ShowSecurityUserEditorAsync(Nothing)
    End Sub

    Private Async Sub SecurityEditUserButton_Click(sender As Object, e As RoutedEventArgs)
        Await Me.ShowSecurityUserEditorAsync(Me.GetSelectedSecurityUser(True))
    End Sub

#End Region

End Class
End Namespace
