Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Alverix.Studio.Services
Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' Sign-in and the admin link, through StudioAdminConnection against the stand-in server:
''' password proof, second factors, certificate pinning, permissions and a dropped link.
''' </summary>
<Collection("LocalAppData")>
Public Class SignInTests
    Inherits StandInServerTestBase

    <Fact>
    Public Async Function SignInWithTheRightPasswordBringsStatusAndPermissions() As Task
        Dim result = Await _fixture.SignInAsync(_connection, F.AdminUser, F.AdminPassword)

        Assert.True(result.IsAuthenticated, result.Message)
        Assert.True(_connection.IsAuthenticated)
        Assert.Equal("Built-in Administrator", result.DisplayName)
        Assert.True(result.IsFullAdmin)
        Assert.Contains("system.full_control", result.EffectivePermissions)
        Assert.Equal(Environment.MachineName, result.Status.MachineName)
        Assert.Equal(1, result.Status.ConnectedClientCount)
        Assert.Equal(_fixture.Server.CertificateFingerprint, result.ServerIdentityThumbprint)
    End Function

    <Fact>
    Public Async Function WrongPasswordIsRefusedAndDisconnected() As Task
        Dim result = Await _fixture.SignInAsync(_connection, F.AdminUser, "not-the-password")

        Assert.False(result.IsAuthenticated)
        Assert.Equal("Invalid username or password.", result.Message)
        Assert.False(_connection.IsConnected)
    End Function

    <Fact>
    Public Async Function ClosedPortAndSilentServerAreReportedUnavailable() As Task
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim closedPort = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        Dim refused = Await _connection.AuthenticateAndGetServerStatusAsync(F.Host, closedPort, F.AdminUser, F.AdminPassword, CancellationToken.None)
        Assert.Equal(AdminConnectionFailureKind.ServerUnavailable, refused.FailureKind)

        ' Accepts TCP but never answers the TLS handshake: the 15-second connect limit ends it.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim timedOut = Await _connection.AuthenticateAndGetServerStatusAsync(F.Host, CType(silent.LocalEndpoint, IPEndPoint).Port, F.AdminUser, F.AdminPassword, CancellationToken.None)
            Assert.Equal(AdminConnectionFailureKind.ServerUnavailable, timedOut.FailureKind)
            Assert.StartsWith("Timed out connecting", timedOut.Message)
        Finally
            silent.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function TotpChallengeRefusesAWrongCodeAndTakesTheRightOne() As Task
        Dim pending = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Assert.True(pending.IsTwoFactorPending)
        Assert.Equal("TwoFactorRequired", pending.AuthState)
        Assert.False(_connection.IsAuthenticated)
        Assert.Empty(pending.EffectivePermissions)

        Dim wrong = Await _connection.VerifyTwoFactorTotpAsync(pending.ChallengeId.Value, F.WrongCode(F.TotpSecret), CancellationToken.None)
        Assert.False(wrong.IsAuthenticated)
        Assert.Equal("InvalidCode", wrong.AuthState)
        Assert.False(wrong.IsTwoFactorChallengeInvalidated)

        Dim signedIn = Await _connection.VerifyTwoFactorTotpAsync(pending.ChallengeId.Value, F.CurrentCode(F.TotpSecret), CancellationToken.None)
        Assert.True(signedIn.IsAuthenticated, signedIn.Message)
        Assert.True(_connection.IsAuthenticated)
        Assert.NotNull(signedIn.Status)
        Assert.Contains("system.full_control", signedIn.EffectivePermissions)
    End Function

    <Fact>
    Public Async Function TooManyWrongCodesInvalidateTheChallenge() As Task
        Dim pending = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Dim result As AdminConnectionResult = Nothing
        For attempt = 1 To 5
            result = Await _connection.VerifyTwoFactorTotpAsync(pending.ChallengeId.Value, F.WrongCode(F.TotpSecret), CancellationToken.None)
        Next
        Assert.Equal("ChallengeExhausted", result.AuthState)
        Assert.True(result.IsTwoFactorChallengeInvalidated)
    End Function

    <Fact>
    Public Async Function RecoveryCodeSignsIn() As Task
        Dim pending = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)

        Dim signedIn = Await _connection.VerifyTwoFactorRecoveryCodeAsync(pending.ChallengeId.Value, F.TotpRecoveryCode.ToLowerInvariant(), CancellationToken.None)

        Assert.True(signedIn.IsAuthenticated, signedIn.Message)
        ' The audit tells how the user signed in.
        Await _connection.CreateGroupAsync("Kiosks", CancellationToken.None)
        Assert.Equal("RecoveryCode", (Await _connection.QueryAuditAsync(New Alverix.Protocol.Admin.AuditQueryRequestDto With {.EventType = "group.create"}, CancellationToken.None)).Events.Single().AuthMode)
    End Function

    <Fact>
    Public Async Function TrustedDeviceTokenSignsInAgainWithoutACode() As Task
        Dim first = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Dim trusted = Await _connection.VerifyTwoFactorTotpAsync(first.ChallengeId.Value, F.CurrentCode(F.TotpSecret), CancellationToken.None,
                                                                 trustThisDevice:=True, trustedDeviceName:="TEST-PC", trustedDeviceClientLabel:="Alverix Studio")
        Assert.True(trusted.IsAuthenticated, trusted.Message)
        Assert.NotEmpty(trusted.TrustedDeviceToken)

        Dim again = Await _fixture.SignInAsync(_connection, F.TotpUser, F.TotpPassword)
        Dim signedIn = Await _connection.VerifyTwoFactorTrustedDeviceAsync(again.ChallengeId.Value, trusted.TrustedDeviceId, trusted.TrustedDeviceToken, CancellationToken.None)
        Assert.True(signedIn.IsAuthenticated, signedIn.Message)
    End Function

    <Fact>
    Public Async Function RequiredSetupDuringSignInEnrolsTheAuthenticator() As Task
        Dim pending = Await _fixture.SignInAsync(_connection, F.SetupUser, F.SetupPassword)
        Assert.Equal("TwoFactorSetupRequired", pending.AuthState)

        Dim offer = Await _connection.BeginTwoFactorSetupAsync(pending.ChallengeId.Value, CancellationToken.None)
        Assert.StartsWith("otpauth://totp/", offer.OtpAuthUri)

        Dim enrolled = Await _connection.CompleteTwoFactorSetupAsync(pending.ChallengeId.Value, F.CurrentCode(offer.ManualKey), CancellationToken.None)
        Assert.True(enrolled.IsAuthenticated, enrolled.Message)
        Assert.Equal("Totp", enrolled.TwoFactorMethod)
        Assert.Equal(10, enrolled.RecoveryCodes.Count)

        Dim nextSignIn = Await _fixture.SignInAsync(_connection, F.SetupUser, F.SetupPassword)
        Assert.Equal("TwoFactorRequired", nextSignIn.AuthState)
    End Function

    <Fact>
    Public Async Function SignedInUserTurnsOnTwoFactorAndRenewsRecoveryCodes() As Task
        Await _fixture.SignInAsync(_connection, F.AdminUser, F.AdminPassword)
        Assert.True((Await _connection.GetCurrentTwoFactorStatusAsync(CancellationToken.None)).CanEnable)

        Dim offer = Await _connection.BeginCurrentTwoFactorSetupAsync(CancellationToken.None)
        Dim enrolled = Await _connection.CompleteCurrentTwoFactorSetupAsync(F.CurrentCode(offer.ManualKey), CancellationToken.None)
        Dim status = Await _connection.GetCurrentTwoFactorStatusAsync(CancellationToken.None)
        Assert.True(status.TwoFactorEnabled)
        Assert.Equal(10, status.RecoveryCodesRemaining)

        Dim renewed = Await _connection.RegenerateCurrentTwoFactorRecoveryCodesAsync(enrolled.RecoveryCodes(0), True, CancellationToken.None)
        Assert.Equal(10, renewed.RecoveryCodes.Count)
    End Function

    <Fact>
    Public Async Function ChangedServerCertificateIsRefused() As Task
        Dim pinned = New String("A"c, 64)
        _fixture.TrustStore.Save(F.Host, _fixture.Server.Port, pinned, "CN=Earlier Server", "CN=Earlier Server")

        Dim result = Await _fixture.SignInAsync(_connection, F.AdminUser, F.AdminPassword)

        Assert.False(result.IsAuthenticated)
        Assert.False(_connection.IsConnected)
        Assert.Equal(pinned, _fixture.TrustStore.Find(F.Host, _fixture.Server.Port).CertificateFingerprint)

        ' A server restarted with its certificate file keeps the certificate the program pinned.
        Dim kept = IO.Path.Combine(IO.Path.GetTempPath(), $"{Guid.NewGuid():N}.pfx")
        Dim seed = IO.Path.Combine(AppContext.BaseDirectory, "seed.json")
        Dim firstFingerprint As String
        Using first = Alverix.StandIn.StandInServer.Start(0, seed, kept)
            firstFingerprint = first.CertificateFingerprint
        End Using
        Using restarted = Alverix.StandIn.StandInServer.Start(0, seed, kept)
            _fixture.TrustStore.Save(F.Host, restarted.Port, firstFingerprint, "CN=Alverix Stand-in Server", "CN=Alverix Stand-in Server")
            Assert.True((Await _connection.AuthenticateAndGetServerStatusAsync(F.Host, restarted.Port, F.AdminUser, F.AdminPassword, CancellationToken.None)).IsAuthenticated)
        End Using
        IO.File.Delete(kept)
    End Function

    <Fact>
    Public Async Function SecurityUserListNeedsItsPermission() As Task
        Await _fixture.SignInAsync(_connection, F.HelpdeskUser, F.HelpdeskPassword)
        Dim denied = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.GetSecurityUsersAsync(CancellationToken.None))
        Assert.True(denied.IsAuthorizationDenied)

        Await _fixture.SignInAsync(_connection, F.AdminUser, F.AdminPassword)
        Dim users = Await _connection.GetSecurityUsersAsync(CancellationToken.None)
        Assert.Equal({"admin", "helpdesk", "secops", "newadmin", "former"}, users.Users.Select(Function(u) u.Username))
        Assert.False(users.Users.Single(Function(u) u.Username = "former").IsEnabled)
    End Function

    <Fact>
    Public Async Function ServerDroppingTheLinkRaisesConnectionClosed() As Task
        Await _fixture.SignInAsync(_connection, F.AdminUser, F.AdminPassword)
        Dim closed As New TaskCompletionSource(Of StudioAdminConnectionClosedEventArgs)(TaskCreationOptions.RunContinuationsAsynchronously)
        AddHandler _connection.ConnectionClosed, Sub(sender, e) closed.TrySetResult(e)

        _fixture.Server.DropAllConnections()

        Await closed.Task.WaitAsync(TimeSpan.FromSeconds(5))
        Assert.False(_connection.IsAuthenticated)
    End Function

End Class
