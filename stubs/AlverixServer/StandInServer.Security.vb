' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Security administration: users and roles.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Sub RegisterSecurityKinds()
        Register(Of SecurityUserListRequestDto)("Security.User.List", AddressOf ListSecurityUsers, "security.view_users", "security.manage_users")
    End Sub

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

End Class
