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
    Public Async Function UpdateRenamesTheUserWhoThenSignsInUnderTheNewName() As Task
        Await SignInAsync()

        Await _connection.UpdateSecurityUserAsync(F.HelpdeskUser, "servicedesk", "Service Desk", True, _none)

        Assert.Null(Await FindUserAsync(F.HelpdeskUser))
        Assert.Equal("Service Desk", (Await FindUserAsync("servicedesk")).DisplayName)
        Assert.True((Await _fixture.SignInAsync(_other, "servicedesk", F.HelpdeskPassword)).IsAuthenticated)
    End Function

    <Fact>
    Public Async Function DisabledUserIsListedDisabled() As Task
        Await SignInAsync()

        Await _connection.SetSecurityUserEnabledAsync(F.HelpdeskUser, False, _none)

        Assert.False((Await FindUserAsync(F.HelpdeskUser)).IsEnabled)
    End Function

    <Fact>
    Public Async Function DeletedUserLeavesTheList() As Task
        Await SignInAsync()

        Await _connection.DeleteSecurityUserAsync(F.HelpdeskUser, _none, "Left the team")

        Assert.Null(Await FindUserAsync(F.HelpdeskUser))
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
    Public Async Function SignedInUserChangesTheirPassword() As Task
        Await SignInAsync(F.HelpdeskUser, F.HelpdeskPassword)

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
        ' The role editor offers its permissions from the Server's list.
        Assert.Contains((Await _connection.GetSecurityPermissionsAsync(_none)).Permissions, Function(p) p.PermissionKey = "device.audit_log.view")
    End Function

    <Fact>
    Public Async Function PermissionGrantedThroughARoleTakesEffect() As Task
        Await SignInAsync()
        Await _connection.CreateSecurityUserAsync(NewUser, "", NewPassword, _none)
        Await _connection.CreateSecurityRoleAsync("Auditors", "", _none)
        Await _connection.SetSecurityUserRoleAsync(NewUser, "Auditors", True, _none)
        Await _connection.SetSecurityRolePermissionAsync("Auditors", "security.view_users", True, _none)

        Assert.True((Await _fixture.SignInAsync(_other, NewUser, NewPassword)).IsAuthenticated)
        Assert.Contains((Await _other.GetSecurityUsersAsync(_none)).Users, Function(u) u.Username = NewUser)
    End Function

#End Region

End Class
