' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Security administration: users, roles and permissions.
Imports Alverix.Common
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly UserViewPermissions As String() = {"security.view_users", "security.manage_users"}
    Private Shared ReadOnly RoleViewPermissions As String() = {"security.view_roles", "security.manage_roles"}
    Private Const ManageUsersPermission As String = "security.manage_users"
    Private Const ManageRolesPermission As String = "security.manage_roles"

    ''' <summary>
    ''' Permissions Studio checks on its own side (modules, targets, settings pages) besides those
    ''' the request kinds require; together they are the permissions a role can be given.
    ''' </summary>
    Private Shared ReadOnly StudioPermissions As String() = {
        "studio.login", "studio.module.console", "studio.module.devices", "studio.module.monitor", "studio.module.packages",
        "studio.module.scripts", "studio.module.tasks", "target.single", "target.multiple", "target.group",
        "deployments.view", "devices.view", "device.summary.view", "device.software_installer.view", "device.remote_command.cmd",
        "device.remote_desktop.connect", "device.remote_desktop.control", "groups.view", "tasks.view", "monitor.view",
        "packages.view", "package.policy.view", "scripts.view", "remote.view", "remote.control", "server.console",
        "remote_execute.command.device", "remote_execute.command.group", "remote_execute.script.device", "remote_execute.script.group",
        "Settings.View", "Settings.Manage", "Settings.Server.View", "Settings.Server.Manage", "Settings.Studio.View", "Settings.Studio.Manage",
        "Settings.Client.View", "Settings.Client.Manage", "Settings.Agent.View", "Settings.Agent.Manage",
        "Settings.Diagnostics.View", "Settings.Diagnostics.Manage", ServerState.FullControlPermission, "system.manage_licensing"}

    Private Sub RegisterSecurityKinds()
        Register(Of SecurityUserListRequestDto)("Security.User.List", AddressOf ListSecurityUsers, UserViewPermissions)
        Register(Of SecurityUserCreateRequestDto)("Security.User.Create", AddressOf CreateSecurityUser, ManageUsersPermission)
        Register(Of SecurityUserMutationRequestDto)("Security.User.Update", AddressOf UpdateSecurityUser, ManageUsersPermission)
        Register(Of SecurityUserMutationRequestDto)("Security.User.SetEnabled", AddressOf SetSecurityUserEnabled, ManageUsersPermission)
        Register(Of SecurityUserMutationRequestDto)("Security.User.Delete", AddressOf DeleteSecurityUser, ManageUsersPermission)
        Register(Of SecurityUserMutationRequestDto)("Security.User.ResetPassword", AddressOf ResetSecurityUserPassword, ManageUsersPermission)
        Register(Of SecurityUserTwoFactorResetRequestDto)("Security.User.TwoFactor.Reset", AddressOf ResetSecurityUserTwoFactor, ManageUsersPermission)
        Register(Of SecurityUserMutationRequestDto)("Security.User.SetRole", AddressOf SetSecurityUserRole, ManageUsersPermission, ManageRolesPermission)
        Register(Of SecurityUserMutationRequestDto)("Security.CurrentUser.ChangePassword", AddressOf ChangeCurrentUserPassword)
        Register(Of SecurityRoleListRequestDto)("Security.Role.List", AddressOf ListSecurityRoles, RoleViewPermissions)
        Register(Of SecurityRoleCreateRequestDto)("Security.Role.Create", AddressOf CreateSecurityRole, ManageRolesPermission)
        Register(Of SecurityRoleMutationRequestDto)("Security.Role.Copy", AddressOf CopySecurityRole, ManageRolesPermission)
        Register(Of SecurityRoleMutationRequestDto)("Security.Role.Rename", AddressOf RenameSecurityRole, ManageRolesPermission)
        Register(Of SecurityRoleMutationRequestDto)("Security.Role.SetDescription", AddressOf SetSecurityRoleDescription, ManageRolesPermission)
        Register(Of SecurityRoleMutationRequestDto)("Security.Role.SetPermission", AddressOf SetSecurityRolePermission, ManageRolesPermission)
        Register(Of SecurityRoleMutationRequestDto)("Security.Role.Delete", AddressOf DeleteSecurityRole, ManageRolesPermission)
        Register(Of SecurityPermissionListRequestDto)("Security.Permission.List", AddressOf ListSecurityPermissions, RoleViewPermissions)
    End Sub

    ''' <summary>
    ''' Registers the administration areas beside security: audit, settings, licences, external
    ''' tools, hardware support links, inventory and security posture.
    ''' </summary>
    Private Sub RegisterAdministrationKinds()
        RegisterAuditKinds()
        RegisterSettingsKinds()
        RegisterLicenceKinds()
        RegisterExternalToolKinds()
        RegisterHardwareSupportLinkKinds()
        RegisterInventoryKinds()
        RegisterSecurityPostureKinds()
    End Sub

#Region "Users"

    Private Function ListSecurityUsers(session As AdminSession, request As SecurityUserListRequestDto) As AdminResponseEnvelope
        Return Ok(New SecurityUserListResponseDto With {.Users = State.Users.Select(AddressOf ToSecurityUserDto).ToList()})
    End Function

    Private Function ToSecurityUserDto(user As UserAccount) As SecurityUserDto
        Return New SecurityUserDto With {
            .UserId = user.UserId,
            .Username = user.Username,
            .DisplayName = user.DisplayName,
            .IsEnabled = user.Enabled,
            .IsProtected = user.IsProtected,
            .IsFullAdmin = State.IsFullAdmin(user),
            .CreatedUtc = user.CreatedUtc,
            .LastLoginUtc = user.LastLoginUtc,
            .Roles = user.Roles.ToList(),
            .EffectivePermissions = State.GetEffectivePermissions(user),
            .TwoFactorEnabled = user.TwoFactorEnabled,
            .TwoFactorSetupPending = user.TwoFactorSetupRequired AndAlso Not user.TwoFactorEnabled,
            .TwoFactorRecoveryCodesRemaining = user.RecoveryCodeHashes.Count,
            .TwoFactorEnrolledUtc = user.TwoFactorEnrolledUtc
        }
    End Function

    Private Function CreateSecurityUser(session As AdminSession, request As SecurityUserCreateRequestDto) As AdminResponseEnvelope
        Dim username = If(request?.Username, String.Empty).Trim()
        If username.Length = 0 Then Return Fail("InvalidRequest", "A username is required.")
        If State.FindUser(username) IsNot Nothing Then Return Fail("AlreadyExists", $"A user named {username} already exists.")
        Dim passwordProblem = SecurityPasswordPolicy.Validate(username, request.Password, request.Password, String.Empty)
        If passwordProblem.Length > 0 Then Return Fail("PasswordRejected", passwordProblem)
        Dim user As New UserAccount With {
            .Username = username,
            .DisplayName = If(String.IsNullOrWhiteSpace(request.DisplayName), username, request.DisplayName.Trim()),
            .Enabled = True
        }
        ServerState.SetPassword(user, request.Password)
        State.Users.Add(user)
        Return UserChanged(session, "security.user.create", user, $"Created user {username}.")
    End Function

    ''' <summary>
    ''' Renames the user and sets the display name and enabled state, all as sent.
    ''' </summary>
    Private Function UpdateSecurityUser(session As AdminSession, request As SecurityUserMutationRequestDto) As AdminResponseEnvelope
        Dim user = State.FindUser(request?.Username)
        If user Is Nothing Then Return UserNotFound(request?.Username)
        Dim newUsername = If(request.NewUsername, String.Empty).Trim()
        If newUsername.Length > 0 AndAlso Not String.Equals(newUsername, user.Username, StringComparison.OrdinalIgnoreCase) AndAlso State.FindUser(newUsername) IsNot Nothing Then
            Return Fail("AlreadyExists", $"A user named {newUsername} already exists.")
        End If
        Dim refusal = RefuseDisabling(session, user, request.IsEnabled)
        If refusal IsNot Nothing Then Return refusal
        If newUsername.Length > 0 Then user.Username = newUsername
        If Not String.IsNullOrWhiteSpace(request.DisplayName) Then user.DisplayName = request.DisplayName.Trim()
        SetEnabled(user, request.IsEnabled)
        Return UserChanged(session, "security.user.update", user, $"Updated user {user.Username}.", request.Reason)
    End Function

    Private Function SetSecurityUserEnabled(session As AdminSession, request As SecurityUserMutationRequestDto) As AdminResponseEnvelope
        Dim user = State.FindUser(request?.Username)
        If user Is Nothing Then Return UserNotFound(request?.Username)
        Dim refusal = RefuseDisabling(session, user, request.IsEnabled)
        If refusal IsNot Nothing Then Return refusal
        SetEnabled(user, request.IsEnabled)
        Return UserChanged(session, If(request.IsEnabled, "security.user.enable", "security.user.disable"), user,
                           $"{If(request.IsEnabled, "Enabled", "Disabled")} user {user.Username}.", request.Reason)
    End Function

    Private Function DeleteSecurityUser(session As AdminSession, request As SecurityUserMutationRequestDto) As AdminResponseEnvelope
        Dim user = State.FindUser(request?.Username)
        If user Is Nothing Then Return UserNotFound(request?.Username)
        If user.IsProtected Then Return Fail("Protected", $"{user.Username} is a protected account and can't be deleted.")
        If user Is session.User Then Return Fail("InvalidRequest", "You can't delete the account you are signed in with.")
        Dim refusal = RefuseWithoutReason("security.user.delete", request.Reason)
        If refusal IsNot Nothing Then Return refusal
        State.Users.Remove(user)
        EndSessionsOf(user)
        Return UserChanged(session, "security.user.delete", user, $"Deleted user {user.Username}.", request.Reason)
    End Function

    Private Function ResetSecurityUserPassword(session As AdminSession, request As SecurityUserMutationRequestDto) As AdminResponseEnvelope
        Dim user = State.FindUser(request?.Username)
        If user Is Nothing Then Return UserNotFound(request?.Username)
        Dim refusal = RefuseWithoutReason("security.user.resetpassword", request.Reason)
        If refusal IsNot Nothing Then Return refusal
        Dim passwordProblem = SecurityPasswordPolicy.Validate(user.Username, request.Password, request.Password, String.Empty)
        If passwordProblem.Length > 0 Then Return Fail("PasswordRejected", passwordProblem)
        ServerState.SetPassword(user, request.Password)
        Return UserChanged(session, "security.user.resetpassword", user, $"Reset the password of {user.Username}.", request.Reason)
    End Function

    ''' <summary>
    ''' Forgets the authenticator, recovery codes and trusted devices; a user who had two-factor
    ''' sign-in enrols again at the next sign-in.
    ''' </summary>
    Private Function ResetSecurityUserTwoFactor(session As AdminSession, request As SecurityUserTwoFactorResetRequestDto) As AdminResponseEnvelope
        Dim user = State.FindUser(request?.Username)
        If user Is Nothing Then Return UserNotFound(request?.Username)
        user.TwoFactorSetupRequired = user.TwoFactorEnabled OrElse user.TwoFactorSetupRequired
        user.TwoFactorMethod = ServerState.TwoFactorNone
        user.TotpSecret = Nothing
        user.TwoFactorEnrolledUtc = Nothing
        user.RecoveryCodeHashes.Clear()
        user.TrustedDevices.Clear()
        Return UserChanged(session, "security.user.twofactor.reset", user, $"Reset two-factor sign-in of {user.Username}.", request.Reason)
    End Function

    Private Function SetSecurityUserRole(session As AdminSession, request As SecurityUserMutationRequestDto) As AdminResponseEnvelope
        Dim user = State.FindUser(request?.Username)
        If user Is Nothing Then Return UserNotFound(request?.Username)
        Dim role = State.FindRole(request.RoleName)
        If role Is Nothing Then Return RoleNotFound(request.RoleName)
        If user.IsProtected Then Return Fail("Protected", $"The roles of the protected account {user.Username} can't be changed.")
        user.Roles.RemoveAll(Function(r) String.Equals(r, role.Name, StringComparison.OrdinalIgnoreCase))
        If request.Add Then user.Roles.Add(role.Name)
        Return UserChanged(session, "security.user.setrole", user,
                           $"{If(request.Add, "Added", "Removed")} role {role.Name} {If(request.Add, "to", "from")} {user.Username}.", request.Reason)
    End Function

    Private Function ChangeCurrentUserPassword(session As AdminSession, request As SecurityUserMutationRequestDto) As AdminResponseEnvelope
        Dim user = session.User
        If Not ServerState.VerifyPassword(user, request?.CurrentPassword) Then Return Fail("InvalidPassword", "The current password is wrong.")
        Dim passwordProblem = SecurityPasswordPolicy.Validate(user.Username, request.Password, request.Password, String.Empty)
        If passwordProblem.Length > 0 Then Return Fail("PasswordRejected", passwordProblem)
        ServerState.SetPassword(user, request.Password)
        Return UserChanged(session, "security.currentuser.changepassword", user, $"{user.Username} changed their password.")
    End Function

    Private Function RefuseDisabling(session As AdminSession, user As UserAccount, enable As Boolean) As AdminResponseEnvelope
        If enable OrElse Not user.Enabled Then Return Nothing
        If user.IsProtected Then Return Fail("Protected", $"{user.Username} is a protected account and can't be disabled.")
        If user Is session.User Then Return Fail("InvalidRequest", "You can't disable the account you are signed in with.")
        Return Nothing
    End Function

    Private Sub SetEnabled(user As UserAccount, enable As Boolean)
        user.Enabled = enable
        If Not enable Then EndSessionsOf(user)
    End Sub

    ''' <summary>
    ''' Closes the connections of a user who was disabled or deleted, so no session outlives the
    ''' account's right to sign in.
    ''' </summary>
    Private Sub EndSessionsOf(user As UserAccount)
        For Each session In _sessions.Keys.Where(Function(s) s.User Is user).ToList()
            session.Close()
        Next
    End Sub

    Private Function UserChanged(session As AdminSession, eventType As String, user As UserAccount, message As String, Optional reason As String = "") As AdminResponseEnvelope
        State.RecordAudit(session, eventType, "Security", "User", user.UserId.ToString("D"), user.Username, message, reason)
        Return Ok(New SecurityUserMutationResponseDto With {.Message = message})
    End Function

    Private Shared Function UserNotFound(username As String) As AdminResponseEnvelope
        Return Fail("NotFound", $"No user is named {username}.")
    End Function

#End Region

#Region "Roles and permissions"

    Private Function ListSecurityRoles(session As AdminSession, request As SecurityRoleListRequestDto) As AdminResponseEnvelope
        Return Ok(New SecurityRoleListResponseDto With {.Roles = State.Roles.Select(Function(role) New SecurityRoleDto With {
            .RoleId = role.RoleId,
            .Id = role.RoleId,
            .Name = role.Name,
            .Description = role.Description,
            .RoleType = If(role.IsProtectedSystemRole, "System", "Custom"),
            .IsBuiltIn = role.IsProtectedSystemRole,
            .IsEnabled = True,
            .IsProtectedSystemRole = role.IsProtectedSystemRole,
            .AssignedUserCount = State.Users.Where(Function(u) u.Roles.Contains(role.Name, StringComparer.OrdinalIgnoreCase)).Count(),
            .CreatedUtc = role.CreatedUtc,
            .PermissionKeys = role.Permissions.ToList(),
            .Permissions = role.Permissions.ToList()
        }).ToList()})
    End Function

    Private Function CreateSecurityRole(session As AdminSession, request As SecurityRoleCreateRequestDto) As AdminResponseEnvelope
        Dim name = If(String.IsNullOrWhiteSpace(request?.RoleName), request?.Name, request.RoleName)
        Dim refusal = RefuseRoleName(name)
        If refusal IsNot Nothing Then Return refusal
        Dim unknown = If(request.Permissions, New List(Of String)()).FirstOrDefault(Function(p) Not IsKnownPermission(p))
        If unknown IsNot Nothing Then Return Fail("InvalidRequest", $"There is no permission {unknown}.")
        Dim role As New RoleRecord With {
            .RoleId = Guid.NewGuid(),
            .Name = name.Trim(),
            .Description = If(request.Description, String.Empty),
            .Permissions = If(request.Permissions, New List(Of String)()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        }
        State.Roles.Add(role)
        Return RoleChanged(session, "security.role.create", role, $"Created role {role.Name}.")
    End Function

    Private Function CopySecurityRole(session As AdminSession, request As SecurityRoleMutationRequestDto) As AdminResponseEnvelope
        Dim source = State.FindRole(request?.RoleName)
        If source Is Nothing Then Return RoleNotFound(request?.RoleName)
        Dim refusal = RefuseRoleName(request.NewRoleName)
        If refusal IsNot Nothing Then Return refusal
        Dim role As New RoleRecord With {
            .RoleId = Guid.NewGuid(),
            .Name = request.NewRoleName.Trim(),
            .Description = source.Description,
            .Permissions = source.Permissions.ToList()
        }
        State.Roles.Add(role)
        Return RoleChanged(session, "security.role.copy", role, $"Copied role {source.Name} to {role.Name}.")
    End Function

    ''' <summary>
    ''' Users hold roles by name, so their role lists follow the new name.
    ''' </summary>
    Private Function RenameSecurityRole(session As AdminSession, request As SecurityRoleMutationRequestDto) As AdminResponseEnvelope
        Dim role = State.FindRole(request?.RoleName)
        If role Is Nothing Then Return RoleNotFound(request?.RoleName)
        Dim newName = If(request.NewRoleName, String.Empty).Trim()
        If Not String.Equals(newName, role.Name, StringComparison.OrdinalIgnoreCase) Then
            Dim refusal = RefuseRoleName(newName)
            If refusal IsNot Nothing Then Return refusal
        End If
        Dim oldName = role.Name
        For Each user In State.Users
            Dim index = user.Roles.FindIndex(Function(r) String.Equals(r, oldName, StringComparison.OrdinalIgnoreCase))
            If index >= 0 Then user.Roles(index) = newName
        Next
        role.Name = newName
        Return RoleChanged(session, "security.role.rename", role, $"Renamed role {oldName} to {newName}.")
    End Function

    Private Function SetSecurityRoleDescription(session As AdminSession, request As SecurityRoleMutationRequestDto) As AdminResponseEnvelope
        Dim role = State.FindRole(request?.RoleName)
        If role Is Nothing Then Return RoleNotFound(request?.RoleName)
        role.Description = If(request.Description, String.Empty)
        Return RoleChanged(session, "security.role.setdescription", role, $"Changed the description of role {role.Name}.")
    End Function

    Private Function SetSecurityRolePermission(session As AdminSession, request As SecurityRoleMutationRequestDto) As AdminResponseEnvelope
        Dim role = State.FindRole(request?.RoleName)
        If role Is Nothing Then Return RoleNotFound(request?.RoleName)
        If role.IsProtectedSystemRole Then Return Fail("Protected", $"The permissions of the system role {role.Name} can't be changed.")
        If Not IsKnownPermission(request.PermissionKey) Then Return Fail("InvalidRequest", $"There is no permission {request.PermissionKey}.")
        role.Permissions.RemoveAll(Function(p) String.Equals(p, request.PermissionKey, StringComparison.OrdinalIgnoreCase))
        If request.Add Then role.Permissions.Add(request.PermissionKey.Trim())
        Return RoleChanged(session, "security.role.setpermission", role,
                           $"{If(request.Add, "Granted", "Revoked")} {request.PermissionKey} {If(request.Add, "to", "from")} role {role.Name}.", request.Reason)
    End Function

    ''' <summary>
    ''' Deleting a role takes it from every user that held it.
    ''' </summary>
    Private Function DeleteSecurityRole(session As AdminSession, request As SecurityRoleMutationRequestDto) As AdminResponseEnvelope
        Dim role = State.FindRole(request?.RoleName)
        If role Is Nothing Then Return RoleNotFound(request?.RoleName)
        If role.IsProtectedSystemRole Then Return Fail("Protected", $"The system role {role.Name} can't be deleted.")
        Dim refusal = RefuseWithoutReason("security.role.delete", request.Reason)
        If refusal IsNot Nothing Then Return refusal
        State.Roles.Remove(role)
        For Each user In State.Users
            user.Roles.RemoveAll(Function(r) String.Equals(r, role.Name, StringComparison.OrdinalIgnoreCase))
        Next
        Return RoleChanged(session, "security.role.delete", role, $"Deleted role {role.Name}.", request.Reason)
    End Function

    Private Function ListSecurityPermissions(session As AdminSession, request As SecurityPermissionListRequestDto) As AdminResponseEnvelope
        Return Ok(New SecurityPermissionListResponseDto With {.Permissions = KnownPermissions().Select(Function(key) New SecurityPermissionDto With {
            .PermissionKey = key,
            .DisplayName = key.Substring(key.IndexOf("."c) + 1).Replace("_", " ").Replace(".", " "),
            .Description = String.Empty,
            .Category = key.Substring(0, key.IndexOf("."c)),
            .IsDangerous = key = ServerState.FullControlPermission OrElse key = ManageUsersPermission OrElse key = ManageRolesPermission,
            .IsBuiltIn = True
        }).ToList()})
    End Function

    ''' <summary>
    ''' Every permission some request kind requires, and those Studio checks itself.
    ''' </summary>
    Private Function KnownPermissions() As List(Of String)
        Return _kinds.Values.SelectMany(Function(k) k.Permissions).Concat(StudioPermissions).
                      Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(p) p, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Function IsKnownPermission(key As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(key) AndAlso KnownPermissions().Contains(key.Trim(), StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function RefuseRoleName(name As String) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(name) Then Return Fail("InvalidRequest", "A role name is required.")
        If State.FindRole(name) IsNot Nothing Then Return Fail("AlreadyExists", $"A role named {name.Trim()} already exists.")
        Return Nothing
    End Function

    Private Function RoleChanged(session As AdminSession, eventType As String, role As RoleRecord, message As String, Optional reason As String = "") As AdminResponseEnvelope
        State.RecordAudit(session, eventType, "Security", "Role", role.RoleId.ToString("D"), role.Name, message, reason)
        Return Ok(New SecurityRoleMutationResponseDto())
    End Function

    Private Shared Function RoleNotFound(name As String) As AdminResponseEnvelope
        Return Fail("NotFound", $"No role is named {name}.")
    End Function

#End Region

End Class
