' Handles a login started from a login dialog, including any second-factor step. LoginAsync copies
' the dialog's settings and password into two fields, clears leftover two-factor state and runs
' the server flow. When that flow leaves a pending two-factor result, a trusted-device attempt
' comes first and the pending result is returned if it fails. The TOTP, recovery-code and setup
' methods then finish the login with the values stored in those fields, so LoginAsync must run
' before any of them.
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.ViewModels


Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Set by LoginAsync and read by every two-factor completion method; it stays Nothing until a
    ''' dialog login has started.
    ''' </summary>
    Private _manualLoginSettings As StudioSettings
    ''' <summary>
    ''' The password kept from the same dialog login, so a later second-factor step can finish
    ''' without asking for it again.
    ''' </summary>
    Private _manualLoginPassword As String

#If False Then
    ' Out of the build: a sign-in path for a navigation design that this window does not have
    ' (_navigation, ViewKeys, a window-configured login dialog). ShowAuthenticationGateAsync is
    ' the sign-in this window uses.
    Private Async Function ShowSignInAsync() As Task
        If _navigation.Current <> ViewKeys.Login OrElse
           (_adminConnection.IsConnected AndAlso _adminConnection.IsAuthenticated) Then
            Return
        End If

        _pendingTwoFactorLoginResult = Nothing

        Dim settings As StudioSettings = _studioSettings.Load()
        Dim dlg As LoginDialog = Await LoadLoginDialogForWindowConfiguredAsync(settings)
        If MaybeCompleteWindowConfiguredLogin() Then Return
        AttachLoginDialog(dlg)
        ' Checked again after the awaits, since the view or the connection may have changed while
        ' the dialog loaded.
        If _navigation.Current <> ViewKeys.Login OrElse
           (_adminConnection.IsConnected AndAlso _adminConnection.IsAuthenticated) Then
            If ReferenceEquals(_activeLoginDialog, dlg) Then
                _activeLoginDialog = Nothing
            End If

            Return
        End If

        If String.IsNullOrWhiteSpace(settings.EncryptedPasswordBlob) Then
            ShowActiveOverview()
        End If
    End Function

#End If

    Private Function IsWindowConfiguredLoginDialog(dlg As LoginDialog) As Boolean
        ' The null checks come first, so CType only sees a non-null Tag, and only the exact string
        ' WindowConfigured matches.
        Return dlg IsNot Nothing AndAlso dlg.Tag IsNot Nothing AndAlso CType(dlg.Tag, String) = "WindowConfigured"
    End Function

#If False Then
    ''' <summary>
    ''' Completes only when the active dialog is window-configured, its credentials ask for
    ''' auto-login and a stored credential exists. Tag is cleared before the deferred call, so a
    ''' repeat call returns False.
    ''' </summary>
    Private Function MaybeCompleteWindowConfiguredLogin() As Boolean
        Dim activeDialog As LoginDialog = TryCast(_activeLoginDialog, LoginDialog)
        If activeDialog Is Nothing OrElse Not IsWindowConfiguredLoginDialog(activeDialog) Then Return False

        Dim credentials = activeDialog.GetCredentials()
        If credentials Is Nothing OrElse Not credentials.AutoLogin OrElse Not _studioSettings.HasManualAutoLoginCredential Then
            Return False
        End If

        activeDialog.Tag = Nothing
        Dispatcher.BeginInvoke(Sub() activeDialog.CompleteAutoLogin(), DispatcherPriority.Loaded)
        Return True
    End Function
#End If

    Friend Async Function LoginAsync(loginDialog As LoginDialog) As Task(Of AdminConnectionResult)
        Dim settings As StudioSettings = loginDialog.CreateSettings()
        Dim password As String = loginDialog.Password
        ' Stored before the server call, so the verify methods below can reuse these values once
        ' the second factor is accepted.
        _manualLoginSettings = settings
        _manualLoginPassword = password

        _manualLogoutRequested = False
        ' Cleared so that the check in LoginWithServerFlowAsync only sees a two-factor result from
        ' this attempt, not one left by an earlier attempt.
        _pendingTwoFactorLoginResult = Nothing

        Logger.Info(
            "Studio manual login requested. Target={0}:{1}; Username={2}",
            settings.ServerHost,
            settings.AdminPort,
            LogPrivacy.MaskUsername(settings.LastUsername))

        Return Await LoginWithServerFlowAsync(settings, password, loginDialog)
    End Function

    Private Async Function LoginWithServerFlowAsync(settingsValue As StudioSettings, password As String, activeDialog As Object) As Task(Of AdminConnectionResult)
        Dim success As Boolean = Await LoginAsync(settingsValue, password, False, _connectionCancellation.Token)
        If success Then
            Return New AdminConnectionResult() With {.IsConnected = True, .IsAuthenticated = True}
        End If

        ' A pending two-factor result means the password step did not authenticate. A
        ' trusted-device attempt is tried first, and if it does not authenticate the pending
        ' result is returned unchanged.
        If _pendingTwoFactorLoginResult IsNot Nothing Then
            Dim trustedResult As AdminConnectionResult = Await TryCompleteWithTrustedDeviceAsync(_pendingTwoFactorLoginResult, settingsValue, password, _connectionCancellation.Token)
            If trustedResult IsNot Nothing AndAlso trustedResult.IsAuthenticated Then
                Return trustedResult
            End If
            Return _pendingTwoFactorLoginResult
        End If
        ' A non-blank stored message wins. Otherwise the text depends on the connection flag. For
        ' example, a blank message with the connection unavailable gives IsConnected False and the
        ' server-unavailable text.
        Return New AdminConnectionResult() With {.IsConnected = Not _lastLoginFailureWasConnectionUnavailable, .IsAuthenticated = False, .Message = If(Not String.IsNullOrWhiteSpace(_lastLoginFailureUserMessage), _lastLoginFailureUserMessage, If(_lastLoginFailureWasConnectionUnavailable, "Server unavailable. Check the server address or try again.", "Login failed. Check the server, username, and password."))}
    End Function

    ''' <summary>
    ''' A Nothing or unauthenticated result is returned as is, without saving or completing
    ''' anything.
    ''' </summary>
    Friend Async Function VerifyTwoFactorTotpAsync(challengeId As Guid, code As String, trustThisDevice As Boolean) As Task(Of AdminConnectionResult)
        Dim result As AdminConnectionResult = Await _adminConnection.VerifyTwoFactorTotpAsync(challengeId, code, _connectionCancellation.Token, trustThisDevice, Environment.MachineName, GetCurrentWindowsUserName(), "Alverix Studio")

        If result IsNot Nothing AndAlso result.IsAuthenticated Then
            ' The trusted-device result is saved before completion, using the settings stored by
            ' LoginAsync.
            SaveTrustedDeviceResultIfPresent(result, _manualLoginSettings)
            Await CompleteAuthenticatedLoginResultAsync(
                result,
                _manualLoginSettings,
                _manualLoginPassword,
                "manual login 2FA",
                _connectionCancellation.Token)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same as the TOTP path, except a recovery code is checked and the completion gets a different
    ''' label.
    ''' </summary>
    Friend Async Function VerifyTwoFactorRecoveryCodeAsync(challengeId As Guid, recoveryCode As String, trustThisDevice As Boolean) As Task(Of AdminConnectionResult)
        Dim result As AdminConnectionResult = Await _adminConnection.VerifyTwoFactorRecoveryCodeAsync(challengeId, recoveryCode, _connectionCancellation.Token, trustThisDevice, Environment.MachineName, GetCurrentWindowsUserName(), "Alverix Studio")

        If result IsNot Nothing AndAlso result.IsAuthenticated Then
            SaveTrustedDeviceResultIfPresent(result, _manualLoginSettings)
            Await CompleteAuthenticatedLoginResultAsync(
                result,
                _manualLoginSettings,
                _manualLoginPassword,
                "manual login recovery 2FA",
                _connectionCancellation.Token)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Skips verification and passes the caller's result straight to completion, returning its
    ''' Boolean outcome.
    ''' </summary>
    Friend Async Function CompleteTwoFactorSetupLoginAsync(result As AdminConnectionResult) As Task(Of Boolean)
        Return Await CompleteAuthenticatedLoginResultAsync(
            result,
            _manualLoginSettings,
            _manualLoginPassword,
            "manual login 2FA setup",
            _connectionCancellation.Token)
    End Function

End Class
End Namespace
