' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Users, roles and the two-factor settings it signs people in with.
Imports System.Security.Cryptography
Imports System.Text

Partial Public NotInheritable Class SeedData
    Public Property Settings As New ServerSettings()
    Public Property Roles As New List(Of RoleRecord)()
    Public Property Users As New List(Of SeedUser)()
End Class

''' <summary>
''' A seeded user. The password is read once to derive the key and is not kept.
''' </summary>
Public Class SeedUser
    Public Property Username As String
    Public Property DisplayName As String
    Public Property Password As String
    Public Property Roles As New List(Of String)()
    Public Property Enabled As Boolean = True
    Public Property IsProtected As Boolean
    Public Property TwoFactor As New SeedTwoFactor()
End Class

Public Class SeedTwoFactor
    Public Property Method As String = ServerState.TwoFactorNone
    Public Property Secret As String
    Public Property SetupRequired As Boolean
    Public Property RecoveryCodes As New List(Of String)()
End Class

''' <summary>
''' Server-wide settings; other areas add theirs in their own files.
''' </summary>
Partial Public Class ServerSettings
    Public Property TwoFactor As New TwoFactorSettings()
End Class

Public Class TwoFactorSettings
    Public Property TrustedDevicesAllowed As Boolean = True
    Public Property TrustedDeviceDays As Integer = 30
    Public Property RecoveryCodesAllowed As Boolean = True
End Class

Public Class RoleRecord
    Public Property RoleId As Guid
    Public Property Name As String
    Public Property Description As String
    Public Property Permissions As New List(Of String)()
    Public Property CreatedUtc As DateTimeOffset = DateTimeOffset.UtcNow

    ''' <summary>
    ''' A role granting full control is the system's own: it can't be deleted or have its
    ''' permissions changed, so the server always keeps an administrator role.
    ''' </summary>
    Public ReadOnly Property IsProtectedSystemRole As Boolean
        Get
            Return Permissions.Contains(ServerState.FullControlPermission, StringComparer.OrdinalIgnoreCase)
        End Get
    End Property
End Class

''' <summary>
''' An account as the server keeps it: the PBKDF2 key of the password with its salt, and hashes of
''' recovery codes and trusted-device tokens, never the secrets themselves (the TOTP secret aside,
''' which the server needs to check codes).
''' </summary>
Partial Public Class UserAccount
    Public Property UserId As Guid = Guid.NewGuid()
    Public Property Username As String
    Public Property DisplayName As String
    Public Property PasswordSalt As Byte()
    Public Property PasswordIterations As Integer
    Public Property PasswordKey As Byte()
    Public Property Roles As New List(Of String)()
    Public Property Enabled As Boolean
    Public Property IsProtected As Boolean
    Public Property CreatedUtc As DateTimeOffset = DateTimeOffset.UtcNow
    Public Property LastLoginUtc As DateTimeOffset?
    Public Property TwoFactorMethod As String = ServerState.TwoFactorNone
    Public Property TotpSecret As String
    Public Property TwoFactorSetupRequired As Boolean
    Public Property TwoFactorEnrolledUtc As DateTimeOffset?
    Public Property TwoFactorLastVerifiedUtc As DateTimeOffset?
    Public Property RecoveryCodeHashes As New List(Of String)()
    Public Property TrustedDevices As New List(Of TrustedDeviceRecord)()

    Public ReadOnly Property TwoFactorEnabled As Boolean
        Get
            Return String.Equals(TwoFactorMethod, ServerState.TwoFactorTotp, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
End Class

Public Class TrustedDeviceRecord
    Public Property TrustedDeviceId As String
    Public Property TokenHash As String
    Public Property Name As String
    Public Property WindowsUserName As String
    Public Property ClientLabel As String
    Public Property CreatedUtc As DateTimeOffset
    Public Property ExpiresUtc As DateTimeOffset
End Class

Partial Public NotInheritable Class ServerState

    Public Const FullControlPermission As String = "system.full_control"
    Public Const TwoFactorNone As String = "None"
    Public Const TwoFactorTotp As String = "Totp"
    Public Const PasswordIterations As Integer = 100000

    Public Property Settings As New ServerSettings()
    Public ReadOnly Property Roles As New List(Of RoleRecord)()
    Public ReadOnly Property Users As New List(Of UserAccount)()

    ''' <summary>
    ''' Loads the administration areas beside security: settings and inventory history.
    ''' </summary>
    Private Sub LoadAdministration(seed As SeedData)
        LoadSettings()
        LoadInventory(seed)
    End Sub

    Private Sub LoadSecurity(seed As SeedData)
        Settings = If(seed.Settings, New ServerSettings())
        For Each role In If(seed.Roles, New List(Of RoleRecord)())
            If role.RoleId = Guid.Empty Then role.RoleId = Guid.NewGuid()
            Roles.Add(role)
        Next
        For Each seedUser In If(seed.Users, New List(Of SeedUser)())
            Dim twoFactor = If(seedUser.TwoFactor, New SeedTwoFactor())
            Dim user As New UserAccount With {
                .Username = seedUser.Username,
                .DisplayName = If(seedUser.DisplayName, seedUser.Username),
                .Roles = If(seedUser.Roles, New List(Of String)()),
                .Enabled = seedUser.Enabled,
                .IsProtected = seedUser.IsProtected,
                .TwoFactorMethod = If(String.IsNullOrWhiteSpace(twoFactor.Method), TwoFactorNone, twoFactor.Method),
                .TotpSecret = twoFactor.Secret,
                .TwoFactorSetupRequired = twoFactor.SetupRequired,
                .RecoveryCodeHashes = If(twoFactor.RecoveryCodes, New List(Of String)()).Select(AddressOf HashRecoveryCode).ToList()
            }
            If user.TwoFactorEnabled Then user.TwoFactorEnrolledUtc = user.CreatedUtc
            SetPassword(user, seedUser.Password)
            Users.Add(user)
        Next
    End Sub

    Public Shared Sub SetPassword(user As UserAccount, password As String)
        user.PasswordSalt = RandomNumberGenerator.GetBytes(16)
        user.PasswordIterations = PasswordIterations
        user.PasswordKey = DerivePasswordKey(password, user.PasswordSalt, user.PasswordIterations)
    End Sub

    Public Shared Function DerivePasswordKey(password As String, salt As Byte(), iterations As Integer) As Byte()
        Return Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(If(password, String.Empty)), salt, iterations, HashAlgorithmName.SHA256, 32)
    End Function

    Public Function FindUser(username As String) As UserAccount
        If String.IsNullOrWhiteSpace(username) Then Return Nothing
        Return Users.FirstOrDefault(Function(u) String.Equals(u.Username, username.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function FindRole(name As String) As RoleRecord
        If String.IsNullOrWhiteSpace(name) Then Return Nothing
        Return Roles.FirstOrDefault(Function(r) String.Equals(r.Name, name.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function VerifyPassword(user As UserAccount, password As String) As Boolean
        Return CryptographicOperations.FixedTimeEquals(DerivePasswordKey(password, user.PasswordSalt, user.PasswordIterations), user.PasswordKey)
    End Function

    ''' <summary>
    ''' The union of the permissions of the user's roles, in the order first met.
    ''' </summary>
    Public Function GetEffectivePermissions(user As UserAccount) As List(Of String)
        Return Roles.Where(Function(r) user.Roles.Contains(r.Name, StringComparer.OrdinalIgnoreCase)).
                     SelectMany(Function(r) If(r.Permissions, New List(Of String)())).
                     Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Public Function IsFullAdmin(user As UserAccount) As Boolean
        Return GetEffectivePermissions(user).Contains(FullControlPermission, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' No permission listed means any signed-in user; otherwise one of them, or full control.
    ''' </summary>
    Public Function HasAnyPermission(user As UserAccount, permissions As IReadOnlyCollection(Of String)) As Boolean
        If permissions Is Nothing OrElse permissions.Count = 0 Then Return True
        Dim effective = GetEffectivePermissions(user)
        Return effective.Contains(FullControlPermission, StringComparer.OrdinalIgnoreCase) OrElse
               permissions.Any(Function(p) effective.Contains(p, StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Recovery codes compare without case, spaces or dashes, as people type them.
    ''' </summary>
    Public Shared Function HashRecoveryCode(code As String) As String
        Dim normalized = New String(If(code, String.Empty).Where(Function(c) Char.IsLetterOrDigit(c)).ToArray()).ToUpperInvariant()
        Return HashSecret(normalized)
    End Function

    Public Shared Function HashSecret(value As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(If(value, String.Empty))))
    End Function

End Class
