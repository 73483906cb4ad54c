' Signs the user in from saved credentials while the login dialog is open. It makes a first
' attempt, then tries a stored trusted-device token when two-factor is pending, retries on a
' five-second timer while the server is unreachable, and otherwise falls back to manual entry.
' LoginAsync reports its outcome through shared fields (_pendingTwoFactorLoginResult,
' _lastLoginFailureWasConnectionUnavailable, _lastLoginFailureUserMessage), which each caller
' reads right after awaiting it to pick the next step. Dialog updates go through the dialog's
' Dispatcher so they run on its UI thread.
Imports System.Diagnostics
Imports System.Net.WebSockets
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Alverix.Protocol
Imports Alverix.Studio.Components
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Services
Imports Alverix.Studio.Utilities
Imports Alverix.Studio.ViewModels
Imports NLog

Namespace Shell
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' The checks run in a fixed order: success, then pending two-factor, then a dialog that is
    ''' gone or a cancelled token, then an unreachable server, then the generic failure. Reordering
    ''' them would, for example, show a failure message for a login that only needs a second factor.
    ''' </summary>
    Private Async Function RunDialogSavedLoginAsync(dialog As LoginDialog, settings As StudioSettings, savedPassword As String, cancellationToken As CancellationToken) As Task
        Try
            Dim loginSucceeded = Await LoginAsync(settings, savedPassword, True, cancellationToken)
            If loginSucceeded Then
                dialog.Dispatcher.Invoke(Sub() dialog.CompleteAutoLogin())
                Return
            End If

            ' A non-null pending two-factor result from LoginAsync means a second factor is
            ' required. A saved trusted-device token is tried first, and only if that yields
            ' nothing does control pass to the manual verification flow.
            If _pendingTwoFactorLoginResult IsNot Nothing Then
                Dim trustedDeviceLogin = Await TryCompleteWithTrustedDeviceAsync(_pendingTwoFactorLoginResult, settings, savedPassword, cancellationToken)
                If trustedDeviceLogin IsNot Nothing AndAlso trustedDeviceLogin.IsAuthenticated Then
                    dialog.Dispatcher.Invoke(Sub() dialog.CompleteAutoLogin())
                    Return
                End If

                ' InvokeAsync yields a DispatcherOperation whose Task produces the Task returned
                ' by CompleteManualLoginStartedAsync. The first Await gets that inner task from
                ' the UI thread and the second waits for it to finish. CancellationToken.None
                ' keeps this token from cutting the manual step short.
                Await Await dialog.Dispatcher.InvokeAsync(Function() CompleteManualLoginStartedAsync(CancellationToken.None)).Task
                Return
            End If

            If cancellationToken.IsCancellationRequested OrElse dialog Is Nothing OrElse Not dialog.IsVisible Then
                Return
            End If

            ' An unreachable server is not treated as a credential failure. The dialog shows the
            ' unavailable state and the retry loop keeps trying in the background.
            If _lastLoginFailureWasConnectionUnavailable Then
                dialog.Dispatcher.Invoke(Sub() dialog.ShowStartupConnectionUnavailable())
                Await RunSavedLoginRetryLoopAsync(dialog, settings, savedPassword, cancellationToken)
                Return
            End If

            ' A missing or whitespace-only failure message from LoginAsync is replaced by a
            ' generic prompt.
            Dim failureMessage = If(String.IsNullOrWhiteSpace(_lastLoginFailureUserMessage),
                                    "Saved sign-in failed. Enter your credentials to continue.",
                                    _lastLoginFailureUserMessage)
            dialog.Dispatcher.Invoke(Sub() dialog.ShowLoginFailure(failureMessage))
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is caught above and ends without logging. Any other error is logged and
            ' the dialog's connecting state is cleared so it is not left showing an attempt in
            ' progress.
            Logger.Error(ex, "Dialog saved credential login task failed.")
            If dialog IsNot Nothing AndAlso dialog.IsVisible Then
                dialog.Dispatcher.Invoke(Sub() dialog.SetConnectionAttemptState(False, String.Empty))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Only a connection-unavailable result continues the loop; every other outcome exits after one
    ''' pass. If the server is down twice and then up, the user sees success after three five-second
    ''' waits plus the time of three attempts.
    ''' </summary>
    Private Async Function RunSavedLoginRetryLoopAsync(dialog As LoginDialog, settings As StudioSettings, savedPassword As String, cancellationToken As CancellationToken) As Task
        ' The username is masked before it is logged.
        Logger.Info("Saved credential auto-login retry loop started. Target={0}:{1}; Username={2}", settings.ServerHost, settings.AdminPort, LogPrivacy.MaskUsername(settings.LastUsername))

        Try
            While Not cancellationToken.IsCancellationRequested AndAlso Not _isClosing AndAlso dialog IsNot Nothing AndAlso Not dialog.UserEditedFields
                ' Passing the token makes a cancelled wait throw OperationCanceledException, which
                ' is logged below as a cancellation.
                Await Task.Delay(TimeSpan.FromSeconds(5), cancellationToken)
                ' Checked again after the wait because the user may have started typing during the
                ' delay, which hands control to manual entry.
                If cancellationToken.IsCancellationRequested OrElse dialog.UserEditedFields Then
                    Exit While
                End If

                dialog.Dispatcher.Invoke(Sub() dialog.SetConnectionAttemptState(True, "Saved credentials found"))
                Logger.Info("Saved credential auto-login retry scheduled. Target={0}:{1}; Username={2}", settings.ServerHost, settings.AdminPort, LogPrivacy.MaskUsername(settings.LastUsername))

                Dim retrySucceeded = Await LoginAsync(settings, savedPassword, True, cancellationToken)
                If retrySucceeded Then
                    dialog.Dispatcher.Invoke(Sub() dialog.CompleteAutoLogin())
                    Exit While
                End If

                If _pendingTwoFactorLoginResult IsNot Nothing Then
                    Dim retryTrustedDeviceLogin = Await TryCompleteWithTrustedDeviceAsync(_pendingTwoFactorLoginResult, settings, savedPassword, cancellationToken)
                    If retryTrustedDeviceLogin IsNot Nothing AndAlso retryTrustedDeviceLogin.IsAuthenticated Then
                        dialog.Dispatcher.Invoke(Sub() dialog.CompleteAutoLogin())
                        Exit While
                    End If

                    Await Await dialog.Dispatcher.InvokeAsync(Function() CompleteManualLoginStartedAsync(CancellationToken.None)).Task
                    Exit While
                End If

                If _lastLoginFailureWasConnectionUnavailable Then
                    dialog.Dispatcher.Invoke(Sub() dialog.ShowStartupConnectionUnavailable())
                    Continue While
                End If

                Dim retryFailureMessage = If(String.IsNullOrWhiteSpace(_lastLoginFailureUserMessage),
                                             "Saved sign-in failed. Enter your credentials to continue.",
                                             _lastLoginFailureUserMessage)
                ' A credential failure ends the loop, and the user must then sign in by hand.
                dialog.Dispatcher.Invoke(Sub() dialog.ShowLoginFailure(retryFailureMessage))
                Exit While
            End While
        Catch ex As OperationCanceledException
            Logger.Info("Saved credential auto-login retry loop cancelled.")
        Catch ex As Exception
            Logger.Error(ex, "Saved credential auto-login retry loop failed.")
            ' Rethrown to RunDialogSavedLoginAsync, which logs again and resets the dialog's
            ' connection state.
            Throw
        Finally
            Logger.Info("Saved credential auto-login retry loop stopped.")
        End Try
    End Function

    ''' <summary>
    ''' Returns the authenticated result only when the stored token verifies and
    ''' CompleteAuthenticatedLoginResultAsync accepts it; in every other case it returns Nothing.
    ''' </summary>
    Private Async Function TryCompleteWithTrustedDeviceAsync(pendingResult As AdminConnectionResult,
                                                             settings As StudioSettings,
                                                             password As String,
                                                             cancellationToken As CancellationToken) As Task(Of AdminConnectionResult)
        ' The shortcut applies only to a pending challenge that has an id and where the server
        ' allows trusted devices.
        If pendingResult Is Nothing OrElse
           Not pendingResult.IsTwoFactorPending OrElse
           Not pendingResult.ChallengeId.HasValue OrElse
           Not pendingResult.TrustedDevicesAllowed Then
            Return Nothing
        End If

        ' The stored device is looked up by host, port, username and server identity thumbprint. A
        ' token saved for one server identity is therefore not offered to another.
        Dim trustedDevice = _twoFactorTrustedDeviceStore.TryGet(settings.ServerHost,
                                                                settings.AdminPort,
                                                                settings.LastUsername,
                                                                pendingResult.ServerIdentityThumbprint)
        If trustedDevice Is Nothing OrElse String.IsNullOrWhiteSpace(trustedDevice.Token) Then
            Return Nothing
        End If

        Try
            Dim trustedLoginResult = Await _adminConnection.VerifyTwoFactorTrustedDeviceAsync(
                pendingResult.ChallengeId.Value,
                trustedDevice.TrustedDeviceId,
                trustedDevice.Token,
                cancellationToken)
            If trustedLoginResult IsNot Nothing AndAlso trustedLoginResult.IsAuthenticated Then
                If Await CompleteAuthenticatedLoginResultAsync(trustedLoginResult, settings, password, "manual login trusted device 2FA", cancellationToken) Then
                    Return trustedLoginResult
                End If
            End If
        Catch ex As OperationCanceledException
            ' Cancellation propagates instead of counting as a failure, so the stored device is
            ' not deleted.
            Throw
        Catch ex As Exception
            Logger.Debug(ex, "Trusted-device 2FA continuation failed; falling back to interactive verification.")
        End Try

        ' Reached when verification is rejected, completion fails, or a non-cancellation error
        ' occurs. In each case the stored entry for this server and user is removed.
        _twoFactorTrustedDeviceStore.Delete(settings.ServerHost, settings.AdminPort, settings.LastUsername, pendingResult.ServerIdentityThumbprint)
        Return Nothing
    End Function

End Class
End Namespace
