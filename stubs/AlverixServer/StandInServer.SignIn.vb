' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Sign-in: password challenge and proof, then TOTP, recovery codes, trusted devices and
' two-factor setup, and the signed-in user's own two-factor settings.
Imports System.Reflection
Imports System.Security.Cryptography
Imports Alverix.Protocol.Admin
Imports OtpNet

Partial Public NotInheritable Class StandInServer

    Private Const AuthenticatedState As String = "Authenticated"
    Private Const TwoFactorRequiredState As String = "TwoFactorRequired"
    Private Const TwoFactorSetupRequiredState As String = "TwoFactorSetupRequired"
    Private Const ChallengeLifetimeMinutes As Integer = 5
    Private Const MaxTwoFactorAttempts As Integer = 5
    Private Const RecoveryCodeCount As Integer = 10
    Private Const TotpIssuer As String = "Alverix"
    Private Const InvalidCredentialsMessage As String = "Invalid username or password."

    ''' <summary>
    ''' Keys the made-up salts of unknown users, so a challenge does not tell which users exist.
    ''' </summary>
    Private ReadOnly _decoySaltKey As Byte() = RandomNumberGenerator.GetBytes(32)

    Private Sub RegisterSignInKinds()
        RegisterSignInKind(Of AdminPasswordChallengeBeginRequestDto)("Admin.Auth.PasswordChallenge.Begin", AddressOf BeginPasswordChallenge)
        RegisterSignInKind(Of AdminAuthenticateProofRequestDto)("Admin.Authenticate.Proof", AddressOf AuthenticateProof)
        RegisterSignInKind(Of AdminTwoFactorVerifyTotpRequestDto)("Admin.Auth.TwoFactor.VerifyTotp", AddressOf VerifyTotp)
        RegisterSignInKind(Of AdminTwoFactorVerifyRecoveryCodeRequestDto)("Admin.Auth.TwoFactor.VerifyRecoveryCode", AddressOf VerifyRecoveryCode)
        RegisterSignInKind(Of AdminTwoFactorTrustedDeviceVerifyRequestDto)("Admin.Auth.TwoFactor.TrustedDevice.Verify", AddressOf VerifyTrustedDevice)
        RegisterSignInKind(Of AdminTwoFactorSetupBeginRequestDto)("Admin.Auth.TwoFactor.SetupBegin", AddressOf BeginSignInSetup)
        RegisterSignInKind(Of AdminTwoFactorSetupCompleteRequestDto)("Admin.Auth.TwoFactor.SetupComplete", AddressOf CompleteSignInSetup)
        Register(Of Object)("Server.Status.Get", AddressOf GetServerStatus)
        Register(Of AdminTwoFactorStatusGetRequestDto)("Admin.Auth.TwoFactor.Current.Status.Get", AddressOf GetCurrentTwoFactorStatus)
        Register(Of AdminTwoFactorCurrentSetupBeginRequestDto)("Admin.Auth.TwoFactor.Current.Setup.Begin", AddressOf BeginCurrentSetup)
        Register(Of AdminTwoFactorCurrentSetupCompleteRequestDto)("Admin.Auth.TwoFactor.Current.Setup.Complete", AddressOf CompleteCurrentSetup)
        Register(Of AdminTwoFactorRecoveryCodesRegenerateRequestDto)("Admin.Auth.TwoFactor.Current.RecoveryCodes.Regenerate", AddressOf RegenerateRecoveryCodes)
        Register(Of Object)("Admin.Auth.TwoFactor.Current.TrustedDevices.Revoke", AddressOf RevokeTrustedDevices)
    End Sub

#Region "Password"

    Private Function BeginPasswordChallenge(session As AdminSession, request As AdminPasswordChallengeBeginRequestDto) As AdminResponseEnvelope
        Dim username = If(request?.Username, String.Empty).Trim()
        Dim user = State.FindUser(username)
        Dim challenge As New PendingPasswordChallenge With {
            .ChallengeId = Guid.NewGuid(),
            .Username = username,
            .Nonce = RandomNumberGenerator.GetBytes(32),
            .ExpiresUtc = DateTimeOffset.UtcNow.AddMinutes(ChallengeLifetimeMinutes)
        }
        session.PasswordChallenge = challenge
        Dim salt = If(user?.PasswordSalt, HMACSHA256.HashData(_decoySaltKey, Text.Encoding.UTF8.GetBytes(username.ToUpperInvariant())).Take(16).ToArray())
        Return Ok(New AdminPasswordChallengeBeginResponseDto With {
            .ChallengeId = challenge.ChallengeId,
            .Salt = salt,
            .Iterations = If(user Is Nothing, ServerState.PasswordIterations, user.PasswordIterations),
            .Nonce = challenge.Nonce
        })
    End Function

    ''' <summary>
    ''' A challenge is good for one proof. Unknown user, disabled user and wrong password get the
    ''' same answer.
    ''' </summary>
    Private Function AuthenticateProof(session As AdminSession, request As AdminAuthenticateProofRequestDto) As AdminResponseEnvelope
        Dim challenge = session.PasswordChallenge
        session.PasswordChallenge = Nothing
        Dim user = State.FindUser(request?.Username)
        If challenge Is Nothing OrElse request Is Nothing OrElse user Is Nothing OrElse Not user.Enabled OrElse
           challenge.ChallengeId <> request.ChallengeId OrElse challenge.ExpiresUtc < DateTimeOffset.UtcNow OrElse
           Not String.Equals(challenge.Username, request.Username.Trim(), StringComparison.OrdinalIgnoreCase) OrElse
           Not ProofMatches(user, challenge.Nonce, request.Proof) Then
            Return Fail("InvalidCredentials", InvalidCredentialsMessage)
        End If

        If user.TwoFactorEnabled Then Return Ok(StartTwoFactor(session, user, TwoFactorRequiredState))
        If user.TwoFactorSetupRequired Then Return Ok(StartTwoFactor(session, user, TwoFactorSetupRequiredState))
        Return Ok(CompleteSignIn(session, user, "Password", False, Nothing, Nothing, Nothing))
    End Function

    Private Shared Function ProofMatches(user As UserAccount, nonce As Byte(), proof As Byte()) As Boolean
        If proof Is Nothing Then Return False
        Return CryptographicOperations.FixedTimeEquals(HMACSHA256.HashData(user.PasswordKey, nonce), proof)
    End Function

#End Region

#Region "Second factor"

    Private Function StartTwoFactor(session As AdminSession, user As UserAccount, authState As String) As AdminAuthenticateResponseDto
        Dim challenge As New PendingTwoFactorChallenge With {
            .ChallengeId = Guid.NewGuid(),
            .User = user,
            .AuthState = authState,
            .ExpiresUtc = DateTimeOffset.UtcNow.AddMinutes(ChallengeLifetimeMinutes)
        }
        session.TwoFactorChallenge = challenge
        Dim response = BuildAuthResponse(user, authState,
                                         If(authState = TwoFactorRequiredState, "Enter the code from your authenticator app.", "Set up two-factor sign-in to continue."))
        response.ChallengeId = challenge.ChallengeId
        response.ChallengeExpiresUtc = challenge.ExpiresUtc
        Return response
    End Function

    Private Function VerifyTotp(session As AdminSession, request As AdminTwoFactorVerifyTotpRequestDto) As AdminResponseEnvelope
        Dim challenge As PendingTwoFactorChallenge = Nothing
        Dim refusal = FindChallenge(session, request?.ChallengeId, TwoFactorRequiredState, challenge)
        If refusal IsNot Nothing Then Return refusal
        If Not VerifyTotpCode(challenge.User.TotpSecret, request.Code) Then
            Return CountFailedAttempt(session, challenge, "InvalidCode", "The authenticator code is not valid.")
        End If
        Return Ok(CompleteSignIn(session, challenge.User, ServerState.TwoFactorTotp, request.TrustThisDevice, request.TrustedDeviceName, request.TrustedDeviceWindowsUserName, request.TrustedDeviceClientLabel))
    End Function

    Private Function VerifyRecoveryCode(session As AdminSession, request As AdminTwoFactorVerifyRecoveryCodeRequestDto) As AdminResponseEnvelope
        Dim challenge As PendingTwoFactorChallenge = Nothing
        Dim refusal = FindChallenge(session, request?.ChallengeId, TwoFactorRequiredState, challenge)
        If refusal IsNot Nothing Then Return refusal
        If Not State.Settings.TwoFactor.RecoveryCodesAllowed Then
            Return Fail("RecoveryCodesNotAllowed", "Recovery codes are turned off on this server.")
        End If
        If Not ConsumeRecoveryCode(challenge.User, request.RecoveryCode) Then
            Return CountFailedAttempt(session, challenge, "InvalidCode", "The recovery code is not valid or was already used.")
        End If
        Return Ok(CompleteSignIn(session, challenge.User, "RecoveryCode", request.TrustThisDevice, request.TrustedDeviceName, request.TrustedDeviceWindowsUserName, request.TrustedDeviceClientLabel))
    End Function

    Private Function VerifyTrustedDevice(session As AdminSession, request As AdminTwoFactorTrustedDeviceVerifyRequestDto) As AdminResponseEnvelope
        Dim challenge As PendingTwoFactorChallenge = Nothing
        Dim refusal = FindChallenge(session, request?.ChallengeId, TwoFactorRequiredState, challenge)
        If refusal IsNot Nothing Then Return refusal
        If Not State.Settings.TwoFactor.TrustedDevicesAllowed Then
            Return Fail("TrustedDevicesNotAllowed", "Trusted devices are turned off on this server.")
        End If
        Dim now = DateTimeOffset.UtcNow
        challenge.User.TrustedDevices.RemoveAll(Function(d) d.ExpiresUtc <= now)
        Dim tokenHash = ServerState.HashSecret(request.Token)
        Dim device = challenge.User.TrustedDevices.FirstOrDefault(Function(d) d.TrustedDeviceId = request.TrustedDeviceId)
        If device Is Nothing OrElse Not CryptographicOperations.FixedTimeEquals(Convert.FromHexString(device.TokenHash), Convert.FromHexString(tokenHash)) Then
            Return CountFailedAttempt(session, challenge, "TrustedDeviceInvalid", "This device is not trusted for the account, or its trust expired.")
        End If
        Return Ok(CompleteSignIn(session, challenge.User, "TrustedDevice", False, Nothing, Nothing, Nothing))
    End Function

    Private Function BeginSignInSetup(session As AdminSession, request As AdminTwoFactorSetupBeginRequestDto) As AdminResponseEnvelope
        Dim challenge As PendingTwoFactorChallenge = Nothing
        Dim refusal = FindChallenge(session, request?.ChallengeId, TwoFactorSetupRequiredState, challenge)
        If refusal IsNot Nothing Then Return refusal
        challenge.SetupSecret = Base32Encoding.ToString(KeyGeneration.GenerateRandomKey(20))
        Return Ok(BuildSetupOffer(challenge.User, challenge.SetupSecret))
    End Function

    Private Function CompleteSignInSetup(session As AdminSession, request As AdminTwoFactorSetupCompleteRequestDto) As AdminResponseEnvelope
        Dim challenge As PendingTwoFactorChallenge = Nothing
        Dim refusal = FindChallenge(session, request?.ChallengeId, TwoFactorSetupRequiredState, challenge)
        If refusal IsNot Nothing Then Return refusal
        If challenge.SetupSecret Is Nothing Then Return Fail("SetupNotStarted", "Begin two-factor setup first.")
        If Not VerifyTotpCode(challenge.SetupSecret, request.Code) Then
            Return CountFailedAttempt(session, challenge, "InvalidCode", "The authenticator code is not valid.")
        End If
        Dim recoveryCodes = EnableTotp(challenge.User, challenge.SetupSecret)
        Dim response = CompleteSignIn(session, challenge.User, ServerState.TwoFactorTotp, False, Nothing, Nothing, Nothing)
        response.RecoveryCodes = recoveryCodes
        Return Ok(response)
    End Function

    ''' <summary>
    ''' The pending challenge of this connection with that id, for the step it is waiting for. The
    ''' Challenge* codes tell the client to start the sign-in again.
    ''' </summary>
    Private Shared Function FindChallenge(session As AdminSession, challengeId As Guid?, expectedState As String, ByRef challenge As PendingTwoFactorChallenge) As AdminResponseEnvelope
        challenge = session.TwoFactorChallenge
        If challenge Is Nothing OrElse Not challengeId.HasValue OrElse challenge.ChallengeId <> challengeId.Value Then
            Return Fail("ChallengeNotFound", "No sign-in challenge with that id is pending on this connection.")
        End If
        If challenge.ExpiresUtc < DateTimeOffset.UtcNow Then
            session.TwoFactorChallenge = Nothing
            Return Fail("ChallengeExpired", "The sign-in challenge expired. Sign in again.")
        End If
        If challenge.AuthState <> expectedState Then
            Return Fail("ChallengeInvalid", $"This sign-in is waiting for {challenge.AuthState}, not for this step.")
        End If
        Return Nothing
    End Function

    Private Shared Function CountFailedAttempt(session As AdminSession, challenge As PendingTwoFactorChallenge, errorCode As String, message As String) As AdminResponseEnvelope
        challenge.FailedAttempts += 1
        If challenge.FailedAttempts >= MaxTwoFactorAttempts Then
            session.TwoFactorChallenge = Nothing
            Return Fail("ChallengeExhausted", "Too many failed attempts. Sign in again.")
        End If
        Return Fail(errorCode, message)
    End Function

    ''' <summary>
    ''' Signs the session in by authMode, the step that completed it; with trustThisDevice (and the
    ''' server allowing it) it also issues a trusted-device token, of which only the hash is kept.
    ''' </summary>
    Private Function CompleteSignIn(session As AdminSession, user As UserAccount, authMode As String, trustThisDevice As Boolean,
                                    deviceName As String, windowsUserName As String, clientLabel As String) As AdminAuthenticateResponseDto
        Dim now = DateTimeOffset.UtcNow
        session.TwoFactorChallenge = Nothing
        session.User = user
        session.AuthMode = authMode
        user.LastLoginUtc = now
        ' A user with two-factor on only gets here through a verified second factor.
        If user.TwoFactorEnabled Then user.TwoFactorLastVerifiedUtc = now
        Dim response = BuildAuthResponse(user, AuthenticatedState, "Signed in.")
        Dim settings = State.Settings.TwoFactor
        If trustThisDevice AndAlso settings.TrustedDevicesAllowed AndAlso user.TwoFactorEnabled Then
            Dim token = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32))
            Dim device As New TrustedDeviceRecord With {
                .TrustedDeviceId = Guid.NewGuid().ToString("N"),
                .TokenHash = ServerState.HashSecret(token),
                .Name = deviceName,
                .WindowsUserName = windowsUserName,
                .ClientLabel = clientLabel,
                .CreatedUtc = now,
                .ExpiresUtc = now.AddDays(settings.TrustedDeviceDays)
            }
            user.TrustedDevices.Add(device)
            response.TrustedDeviceId = device.TrustedDeviceId
            response.TrustedDeviceToken = token
            response.TrustedDeviceExpiresUtc = device.ExpiresUtc
        End If
        Return response
    End Function

    ''' <summary>
    ''' Roles and permissions are told only once the user is signed in.
    ''' </summary>
    Private Function BuildAuthResponse(user As UserAccount, authState As String, message As String) As AdminAuthenticateResponseDto
        Dim settings = State.Settings.TwoFactor
        Dim authenticated = authState = AuthenticatedState
        Return New AdminAuthenticateResponseDto With {
            .Authenticated = authenticated,
            .State = authState,
            .Message = message,
            .UserId = user.UserId,
            .Username = user.Username,
            .DisplayName = user.DisplayName,
            .IsProtected = user.IsProtected,
            .Roles = If(authenticated, user.Roles.ToList(), New List(Of String)()),
            .EffectivePermissions = If(authenticated, State.GetEffectivePermissions(user), New List(Of String)()),
            .IsFullAdmin = authenticated AndAlso State.IsFullAdmin(user),
            .TwoFactorMethod = user.TwoFactorMethod,
            .RecoveryCodeAllowed = settings.RecoveryCodesAllowed,
            .TrustedDevicesAllowed = settings.TrustedDevicesAllowed,
            .TrustedDeviceDays = settings.TrustedDeviceDays
        }
    End Function

#End Region

#Region "Signed-in user"

    Private Function GetServerStatus(session As AdminSession, request As Object) As AdminResponseEnvelope
        Dim status As New ServerStatusResponseDto With {
            .MachineName = Environment.MachineName,
            .Version = GetType(StandInServer).Assembly.GetName().Version.ToString(),
            .ConnectedClientCount = SessionCount,
            .KnownDeviceCount = State.Devices.Count,
            .UptimeSeconds = CLng((DateTimeOffset.UtcNow - State.StartedUtc).TotalSeconds)
        }
        Return Ok(status)
    End Function

    Private Function GetCurrentTwoFactorStatus(session As AdminSession, request As AdminTwoFactorStatusGetRequestDto) As AdminResponseEnvelope
        Dim user = session.User
        Dim now = DateTimeOffset.UtcNow
        Dim trustedDevices = user.TrustedDevices.Where(Function(d) d.ExpiresUtc > now).Select(Function(d) New AdminTwoFactorTrustedDeviceDto()).ToList()
        Return Ok(New AdminTwoFactorStatusResponseDto With {
            .Success = True,
            .TwoFactorEnabled = user.TwoFactorEnabled,
            .EnrolledUtc = user.TwoFactorEnrolledUtc,
            .LastVerifiedUtc = user.TwoFactorLastVerifiedUtc,
            .RecoveryCodesRemaining = user.RecoveryCodeHashes.Count,
            .TrustedDevices = trustedDevices,
            .CanEnable = Not user.TwoFactorEnabled,
            .CanRegenerateRecoveryCodes = user.TwoFactorEnabled AndAlso State.Settings.TwoFactor.RecoveryCodesAllowed,
            .CanRevokeTrustedDevices = trustedDevices.Count > 0
        })
    End Function

    ''' <summary>
    ''' Forgets every device trusted for the signed-in user, so each asks for a second factor at
    ''' its next sign-in; answers the two-factor status that follows.
    ''' </summary>
    Private Function RevokeTrustedDevices(session As AdminSession, request As Object) As AdminResponseEnvelope
        session.User.TrustedDevices.Clear()
        Return GetCurrentTwoFactorStatus(session, Nothing)
    End Function

    Private Function BeginCurrentSetup(session As AdminSession, request As AdminTwoFactorCurrentSetupBeginRequestDto) As AdminResponseEnvelope
        If session.User.TwoFactorEnabled Then Return Fail("AlreadyEnabled", "Two-factor sign-in is already on for this account.")
        session.PendingSetupSecret = Base32Encoding.ToString(KeyGeneration.GenerateRandomKey(20))
        Return Ok(BuildSetupOffer(session.User, session.PendingSetupSecret))
    End Function

    Private Function CompleteCurrentSetup(session As AdminSession, request As AdminTwoFactorCurrentSetupCompleteRequestDto) As AdminResponseEnvelope
        If session.PendingSetupSecret Is Nothing Then Return Fail("SetupNotStarted", "Begin two-factor setup first.")
        If Not VerifyTotpCode(session.PendingSetupSecret, request?.Code) Then Return Fail("InvalidCode", "The authenticator code is not valid.")
        Dim recoveryCodes = EnableTotp(session.User, session.PendingSetupSecret)
        session.PendingSetupSecret = Nothing
        Return Ok(New AdminTwoFactorRecoveryCodesRegenerateResponseDto With {.Success = True, .RecoveryCodes = recoveryCodes})
    End Function

    Private Function RegenerateRecoveryCodes(session As AdminSession, request As AdminTwoFactorRecoveryCodesRegenerateRequestDto) As AdminResponseEnvelope
        Dim user = session.User
        If Not user.TwoFactorEnabled Then Return Fail("TwoFactorNotEnabled", "Two-factor sign-in is off for this account.")
        If Not State.Settings.TwoFactor.RecoveryCodesAllowed Then Return Fail("RecoveryCodesNotAllowed", "Recovery codes are turned off on this server.")
        Dim verified = If(request IsNot Nothing AndAlso request.UseRecoveryCode,
                          ConsumeRecoveryCode(user, request.VerificationCode),
                          VerifyTotpCode(user.TotpSecret, request?.VerificationCode))
        If Not verified Then Return Fail("InvalidCode", "The verification code is not valid.")
        Return Ok(New AdminTwoFactorRecoveryCodesRegenerateResponseDto With {.Success = True, .RecoveryCodes = IssueRecoveryCodes(user)})
    End Function

#End Region

#Region "TOTP and recovery codes"

    Private Shared Function BuildSetupOffer(user As UserAccount, secret As String) As AdminTwoFactorSetupBeginResponseDto
        Return New AdminTwoFactorSetupBeginResponseDto With {
            .OtpAuthUri = New OtpUri(OtpType.Totp, secret, user.Username, TotpIssuer).ToString(),
            .ManualKey = secret
        }
    End Function

    Private Shared Function VerifyTotpCode(secret As String, code As String) As Boolean
        If String.IsNullOrWhiteSpace(secret) OrElse String.IsNullOrWhiteSpace(code) Then Return False
        Dim matchedStep As Long
        Return New Totp(Base32Encoding.ToBytes(secret)).VerifyTotp(code.Replace(" ", String.Empty).Trim(), matchedStep, VerificationWindow.RfcSpecifiedNetworkDelay)
    End Function

    Private Function EnableTotp(user As UserAccount, secret As String) As List(Of String)
        user.TwoFactorMethod = ServerState.TwoFactorTotp
        user.TotpSecret = secret
        user.TwoFactorSetupRequired = False
        user.TwoFactorEnrolledUtc = DateTimeOffset.UtcNow
        user.TwoFactorLastVerifiedUtc = user.TwoFactorEnrolledUtc
        Return If(State.Settings.TwoFactor.RecoveryCodesAllowed, IssueRecoveryCodes(user), New List(Of String)())
    End Function

    ''' <summary>
    ''' Replaces the user's recovery codes; the plain codes are returned once and only their
    ''' hashes kept.
    ''' </summary>
    Private Shared Function IssueRecoveryCodes(user As UserAccount) As List(Of String)
        Const Alphabet As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim codes = Enumerable.Range(0, RecoveryCodeCount).Select(
            Function(i) RandomNumberGenerator.GetString(Alphabet, 4) & "-" & RandomNumberGenerator.GetString(Alphabet, 4)).ToList()
        user.RecoveryCodeHashes = codes.Select(AddressOf ServerState.HashRecoveryCode).ToList()
        Return codes
    End Function

    Private Shared Function ConsumeRecoveryCode(user As UserAccount, code As String) As Boolean
        If String.IsNullOrWhiteSpace(code) Then Return False
        Return user.RecoveryCodeHashes.Remove(ServerState.HashRecoveryCode(code))
    End Function

#End Region

End Class
