Imports System.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Login dialog handlers"

        ''' <summary>
        ''' The login dialog's own sign-in: the dialog's settings and password, with a pending
        ''' second factor handed back to the dialog as it is.
        ''' </summary>
        Private Function HandleLoginDialogPasswordLoginAsync(dialog As LoginDialog, initialSettings As StudioSettings, initialPassword As String) As Task(Of AdminConnectionResult)
            Return LoginAsync(dialog)
        End Function

        Private Function HandleLoginDialogTotpVerifyAsync(challengeId As Guid, code As String, trustDevice As Boolean, initialSettings As StudioSettings, initialPassword As String) As Task(Of AdminConnectionResult)
            UseDialogCredentialsUnlessTyped(initialSettings, initialPassword)
            Return VerifyTwoFactorTotpAsync(challengeId, code, trustDevice)
        End Function

        Private Function HandleLoginDialogRecoveryCodeVerifyAsync(challengeId As Guid, recoveryCode As String, trustDevice As Boolean, initialSettings As StudioSettings, initialPassword As String) As Task(Of AdminConnectionResult)
            UseDialogCredentialsUnlessTyped(initialSettings, initialPassword)
            Return VerifyTwoFactorRecoveryCodeAsync(challengeId, recoveryCode, trustDevice)
        End Function

        Private Function HandleLoginDialogTwoFactorSetupBeginAsync(challengeId As Guid) As Task(Of AdminTwoFactorSetupBeginResponseDto)
            Return _adminConnection.BeginTwoFactorSetupAsync(challengeId, _connectionCancellation.Token)
        End Function

        ''' <summary>
        ''' Completing setup authenticates the challenge; the session itself is finished only once
        ''' the user has confirmed the recovery codes, through the authenticated-result handler.
        ''' </summary>
        Private Function HandleLoginDialogTwoFactorSetupCompleteAsync(challengeId As Guid, code As String, initialSettings As StudioSettings, initialPassword As String) As Task(Of AdminConnectionResult)
            UseDialogCredentialsUnlessTyped(initialSettings, initialPassword)
            Return _adminConnection.CompleteTwoFactorSetupAsync(challengeId, code, _connectionCancellation.Token)
        End Function

        Private Function HandleLoginDialogAuthenticatedResultAsync(result As AdminConnectionResult, initialSettings As StudioSettings, initialPassword As String) As Task(Of Boolean)
            UseDialogCredentialsUnlessTyped(initialSettings, initialPassword)
            Return CompleteTwoFactorSetupLoginAsync(result)
        End Function

        ''' <summary>
        ''' A challenge from a typed sign-in finishes with what was typed (kept by LoginAsync); one
        ''' from the saved credentials finishes with the settings and password the dialog was
        ''' opened with.
        ''' </summary>
        Private Sub UseDialogCredentialsUnlessTyped(initialSettings As StudioSettings, initialPassword As String)
            If _manualLoginSettings Is Nothing Then
                _manualLoginSettings = initialSettings
                _manualLoginPassword = If(initialPassword, String.Empty)
            End If
        End Sub

        ''' <summary>
        ''' The saved-credential sign-in reached a second factor that no trusted device satisfied,
        ''' so the open login dialog continues with that challenge and asks for a code.
        ''' </summary>
        Private Async Function CompleteManualLoginStartedAsync(cancellationToken As CancellationToken) As Task
            Dim pendingResult = _pendingTwoFactorLoginResult
            Dim dialog = OwnedWindows.OfType(Of LoginDialog)().FirstOrDefault(Function(candidate) candidate.IsVisible)
            If pendingResult Is Nothing OrElse dialog Is Nothing OrElse cancellationToken.IsCancellationRequested Then
                Return
            End If

            _manualLoginSettings = Nothing
            _manualLoginPassword = Nothing
            dialog.SetConnectionAttemptState(False, String.Empty)
            Await dialog.ContinueAuthenticationResultAsync(pendingResult)
        End Function

#End Region

#Region "My Account two-factor"

        Private Function ConfirmMyAccountTwoFactorSetupAsync(code As String) As Task(Of AdminTwoFactorRecoveryCodesRegenerateResponseDto)
            Return _adminConnection.CompleteCurrentTwoFactorSetupAsync(code, _connectionCancellation.Token)
        End Function

        ''' <summary>
        ''' New recovery codes replace the old ones; the server asks for an authenticator code or
        ''' one of the current recovery codes first. Six digits are taken as an authenticator code.
        ''' </summary>
        Private Async Sub MyAccountTwoFactorRegenerateCodesButton_Click(sender As Object, e As RoutedEventArgs)
            If Not IsAdminAuthenticated() Then Return

            Dim prompt As New AlverixInputDialog("Regenerate Recovery Codes", "Enter a code from your authenticator app, or one of your recovery codes.", String.Empty) With {
                .Owner = Me
            }
            If Not prompt.ShowDialog().GetValueOrDefault(False) Then Return
            Dim code = If(prompt.InputText, String.Empty).Trim()
            If code.Length = 0 Then Return
            Dim isAuthenticatorCode = code.Length = 6 AndAlso code.All(AddressOf Char.IsDigit)

            Try
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = "Regenerating recovery codes..."
                Dim response = Await _adminConnection.RegenerateCurrentTwoFactorRecoveryCodesAsync(code, Not isAuthenticatorCode, _connectionCancellation.Token)
                ShowMyAccountRecoveryCodes(response?.RecoveryCodes)
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = "New recovery codes generated. Save them now; the old codes no longer work."
            Catch ex As OperationCanceledException
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = "Recovery code regeneration was cancelled."
            Catch ex As Exception
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = $"Recovery codes were not regenerated. {ex.Message}"
                AlverixDialogService.ShowError(Me, "Regenerate Recovery Codes", ex.Message)
            End Try

            Await LoadMyAccountTwoFactorStatusAsync()
        End Sub

        ''' <summary>
        ''' Revokes every trusted device of the signed-in account on the server, so each of them
        ''' asks for a second factor again at its next sign-in.
        ''' </summary>
        Private Async Sub MyAccountTwoFactorForgetTrustedDevicesButton_Click(sender As Object, e As RoutedEventArgs)
            If Not IsAdminAuthenticated() Then Return
            If Not AlverixDialogService.Confirm(Me, "Forget Trusted Devices", "Forget every device trusted for two-factor sign-in? Each of them will ask for a code again.") Then Return

            Try
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = "Forgetting trusted devices..."
                Await _adminConnection.RevokeCurrentTwoFactorTrustedDevicesAsync(_connectionCancellation.Token)
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = "Trusted devices forgotten."
            Catch ex As OperationCanceledException
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = "Forgetting trusted devices was cancelled."
            Catch ex As Exception
                If MyAccountStatusText IsNot Nothing Then MyAccountStatusText.Text = $"Trusted devices were not forgotten. {ex.Message}"
                AlverixDialogService.ShowError(Me, "Forget Trusted Devices", ex.Message)
            End Try

            Await LoadMyAccountTwoFactorStatusAsync()
        End Sub

#End Region

    End Class

End Namespace
