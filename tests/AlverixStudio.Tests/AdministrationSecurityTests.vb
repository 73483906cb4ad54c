Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' Security administration through StudioAdminConnection against the stand-in server: users,
''' passwords, two-factor reset, roles and the permissions they grant.
''' </summary>
<Collection("LocalAppData")>
Public Class AdministrationSecurityTests
    Inherits StandInServerTestBase

    Private Const NewUser As String = "auditor"
    Private Const NewPassword As String = "Quarterly-Review-7"

    Private ReadOnly _other As New StudioAdminConnection()

    Public Overrides Sub Dispose()
        _other.Dispose()
        MyBase.Dispose()
    End Sub

    Private Async Function FindUserAsync(username As String) As Task(Of SecurityUserDto)
        Return (Await _connection.GetSecurityUsersAsync(_none)).Users.FirstOrDefault(Function(u) u.Username = username)
    End Function

    Private Async Function FindRoleAsync(name As String) As Task(Of SecurityRoleDto)
        Return (Await _connection.GetSecurityRolesAsync(_none)).Roles.FirstOrDefault(Function(r) r.Name = name)
    End Function

#Region "Users"

    <Fact>
    Public Async Function CreatedUserSignsInWithTheirPassword() As Task
        Await SignInAsync()

        Await _connection.CreateSecurityUserAsync(NewUser, "Audit Team", NewPassword, _none)

        Assert.Equal("Audit Team", (Await FindUserAsync(NewUser)).DisplayName)
        Dim result = Await _fixture.SignInAsync(_other, NewUser, NewPassword)
        Assert.True(result.IsAuthenticated, result.Message)
    End Function

    <Fact>
    Public Async Function CreateRefusesATakenNameAndAWeakPassword() As Task
        Await SignInAsync()

        Dim taken = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.CreateSecurityUserAsync("HELPDESK", "", NewPassword, _none))
        Assert.Equal("AlreadyExists", taken.ErrorCode)
        Dim weak = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.CreateSecurityUserAsync(NewUser, "", "short", _none))
        Assert.Equal("PasswordRejected", weak.ErrorCode)
        Assert.Null(Await FindUserAsync(NewUser))
    End Function

    <Fact>
    Public Async Function UpdateRenamesTheUserWhoThenSignsInUnderTheNewName() As Task
        Await SignInAsync()

        Await _connection.UpdateSecurityUserAsync(F.HelpdeskUser, "servicedesk", "Service Desk", True, _none)

        Assert.Null(Await FindUserAsync(F.HelpdeskUser))
        Assert.Equal("Service Desk", (Await FindUserAsync("servicedesk")).DisplayName)
        Assert.True((Await _fixture.SignInAsync(_other, "servicedesk", F.HelpdeskPassword)).IsAuthenticated)
    End Function

    <Fact>
    Public Async Function DisabledUserIsSignedOutAndRefusedAtSignIn() As Task
        Await SignInAsync()
        Assert.True((Await _fixture.SignInAsync(_other, F.HelpdeskUser, F.HelpdeskPassword)).IsAuthenticated)
        Dim closed As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        AddHandler _other.ConnectionClosed, Sub(sender, e) closed.TrySetResult(True)

        Await _connection.SetSecurityUserEnabledAsync(F.HelpdeskUser, False, _none)

        Await closed.Task.WaitAsync(TimeSpan.FromSeconds(5))
        Assert.False((Await FindUserAsync(F.HelpdeskUser)).IsEnabled)
        Dim refused = Await _fixture.SignInAsync(_other, F.HelpdeskUser, F.HelpdeskPassword)
        Assert.False(refused.IsAuthenticated)
    End Function

    <Fact>
    Public Async Function DeleteRemovesTheUserButNeitherAProtectedAccountNorYourOwn() As Task
        Await SignInAsync()

        Await _connection.DeleteSecurityUserAsync(F.HelpdeskUser, _none, "Left the team")

        Assert.Null(Await FindUserAsync(F.HelpdeskUser))
        Assert.False((Await _fixture.SignInAsync(_other, F.HelpdeskUser, F.HelpdeskPassword)).IsAuthenticated)
        Dim protectedUser = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.DeleteSecurityUserAsync(F.AdminUser, _none))
        Assert.Equal("Protected", protectedUser.ErrorCode)
        Dim pending = Await _fixture.SignInAsync(_other, F.TotpUser, F.TotpPassword)
        Assert.True((Await _other.VerifyTwoFactorTotpAsync(pending.ChallengeId.Value, F.CurrentCode(F.TotpSecret), _none)).IsAuthenticated)
        Dim self = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _other.DeleteSecurityUserAsync(F.TotpUser, _none))
        Assert.Equal("InvalidRequest", self.ErrorCode)
        Assert.NotNull(Await FindUserAsync(F.TotpUser))
    End Function

    <Fact>
    Public Async Function ResetPasswordReplacesTheOldOne() As Task
        Await SignInAsync()

        Await _connection.ResetSecurityUserPasswordAsync(F.HelpdeskUser, NewPassword, _none)

        Assert.False((Await _fixture.SignInAsync(_other, F.HelpdeskUser, F.HelpdeskPassword)).IsAuthenticated)
        Assert.True((Await _fixture.SignInAsync(_other, F.HelpdeskUser, NewPassword)).IsAuthenticated)
    End Function

    <Fact>
    Public Async Function TwoFactorResetSendsTheUserBackToEnrolment() As Task
        Await SignInAsync()

        Await _connection.ResetSecurityUserTwoFactorAsync(F.TotpUser, _none)

        Dim user = Await FindUserAsync(F.TotpUser)
        Assert.False(user.TwoFactorEnabled)
        Assert.Equal(0, user.TwoFactorRecoveryCodesRemaining)
        Assert.Equal("TwoFactorSetupRequired", (Await _fixture.SignInAsync(_other, F.TotpUser, F.TotpPassword)).AuthState)
    End Function

    <Fact>
    Public Async Function SignedInUserChangesTheirPasswordOnlyWithTheCurrentOne() As Task
        Await SignInAsync(F.HelpdeskUser, F.HelpdeskPassword)

        Dim wrong = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.ChangeCurrentUserPasswordAsync("not-it", NewPassword, _none))
        Assert.Equal("InvalidPassword", wrong.ErrorCode)
        Await _connection.ChangeCurrentUserPasswordAsync(F.HelpdeskPassword, NewPassword, _none)

        Assert.True((Await _fixture.SignInAsync(_other, F.HelpdeskUser, NewPassword)).IsAuthenticated)
    End Function

#End Region

#Region "Roles and permissions"

    <Fact>
    Public Async Function RoleIsCreatedCopiedRenamedDescribedAndDeleted() As Task
        Await SignInAsync()

        Await _connection.CreateSecurityRoleAsync("Auditors", "Reads the audit trail.", _none)
        Await _connection.SetSecurityRolePermissionAsync("Auditors", "device.audit_log.view", True, _none)
        Await _connection.CopySecurityRoleAsync("Auditors", "Auditors Copy", _none)
        Await _connection.RenameSecurityRoleAsync("Auditors Copy", "Reviewers", _none)
        Await _connection.SetSecurityRoleDescriptionAsync("Reviewers", "Reviews changes.", _none)

        Dim reviewers = Await FindRoleAsync("Reviewers")
        Assert.Equal("Reviews changes.", reviewers.Description)
        Assert.Equal({"device.audit_log.view"}, reviewers.Permissions)
        Assert.Null(Await FindRoleAsync("Auditors Copy"))

        Await _connection.DeleteSecurityRoleAsync("Reviewers", _none)
        Assert.Null(Await FindRoleAsync("Reviewers"))
        Assert.NotNull(Await FindRoleAsync("Auditors"))
    End Function

    <Fact>
    Public Async Function GrantedPermissionTakesEffectAndWithoutItTheUserIsDenied() As Task
        Await SignInAsync()
        Await _connection.CreateSecurityUserAsync(NewUser, "", NewPassword, _none)
        Await _connection.CreateSecurityRoleAsync("Auditors", "", _none)
        Await _connection.SetSecurityUserRoleAsync(NewUser, "Auditors", True, _none)
        Assert.True((Await _fixture.SignInAsync(_other, NewUser, NewPassword)).IsAuthenticated)

        Dim denied = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _other.GetSecurityUsersAsync(_none))
        Assert.True(denied.IsAuthorizationDenied)

        Await _connection.SetSecurityRolePermissionAsync("Auditors", "security.view_users", True, _none)
        Assert.Contains((Await _other.GetSecurityUsersAsync(_none)).Users, Function(u) u.Username = NewUser)

        Await _connection.SetSecurityUserRoleAsync(NewUser, "Auditors", False, _none)
        Assert.True((Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _other.GetSecurityUsersAsync(_none))).IsAuthorizationDenied)
    End Function

    <Fact>
    Public Async Function RenamedRoleKeepsItsMembersAndTheSystemRoleStaysIntact() As Task
        Await SignInAsync()

        Await _connection.RenameSecurityRoleAsync("Helpdesk", "Service Desk", _none)
        Assert.Equal({"Service Desk"}, (Await FindUserAsync(F.HelpdeskUser)).Roles)
        Assert.Contains("devices.view", (Await FindUserAsync(F.HelpdeskUser)).EffectivePermissions)

        Dim deleteSystem = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.DeleteSecurityRoleAsync("Administrators", _none))
        Assert.Equal("Protected", deleteSystem.ErrorCode)
        Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.SetSecurityRolePermissionAsync("Administrators", "system.full_control", False, _none))
        Dim unknown = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.SetSecurityRolePermissionAsync("Service Desk", "devices.everything", True, _none))
        Assert.Equal("InvalidRequest", unknown.ErrorCode)
        Assert.True((Await FindRoleAsync("Administrators")).IsProtectedSystemRole)
    End Function

    <Fact>
    Public Async Function PermissionListOffersWhatKindsAndStudioCheck() As Task
        Await SignInAsync()

        Dim keys = (Await _connection.GetSecurityPermissionsAsync(_none)).Permissions.Select(Function(p) p.PermissionKey).ToList()

        Assert.Contains("inventory.export", keys)
        Assert.Contains("studio.module.devices", keys)
        Assert.Contains("system.full_control", keys)
        Assert.Equal(keys.Count, keys.Distinct(StringComparer.OrdinalIgnoreCase).Count())
    End Function

#End Region

End Class
