' Handles the main window's account and agent-policy actions: saving the global agent policy,
' changing the signed-in user's password, and loading and enabling two-factor authentication. Each
' action awaits a call on the shared admin connection, using the shared connection cancellation
' token, and writes the outcome to a status text block. Cancellation is reported separately from
' other failures. Enabling 2FA hands code verification to the setup dialog through a callback,
' then reloads the 2FA status.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Text.Json
Imports System.Windows
Imports Alverix.Protocol
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Core
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds the policy from the global combo boxes and sends it only after a reason has been
    ''' obtained. The Finally block re-checks CanManageGlobalAgentPolicy instead of simply
    ''' re-enabling the button, so the button stays disabled for users who cannot manage the policy.
    ''' </summary>
    Private Async Sub GlobalAgentPolicySaveButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            GlobalAgentPolicySaveButton.IsEnabled = False
            GlobalAgentPolicyStatusText.Text = "Saving Agent Policy..."

            ' Obtains a reason for this action key. If the prompt is cancelled, nothing is sent,
            ' and the returned Reason is passed to the update call.
            Dim promptResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "agent.policy.global.updated",
                "Save Global Agent Policy",
                "Global Agent Policy",
                _connectionCancellation.Token)
            If promptResult.Cancelled Then
                GlobalAgentPolicyStatusText.Text = "Save cancelled."
                Return
            End If

            Dim response = Await _adminConnection.UpdateGlobalAgentPolicyAsync(BuildAgentPolicyOverrideFromCombos(GetGlobalAgentPolicyComboBoxes(), True), _connectionCancellation.Token, promptResult.Reason)
            ' The window is updated from the server's response rather than from the combo
            ' selections. A null response or a blank StatusMessage falls back to the default text.
            ApplyGlobalAgentPolicy(response)
            GlobalAgentPolicyStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Agent Policy saved.", response.StatusMessage)
        Catch ex As OperationCanceledException
            ' This runs both when the connection token is cancelled and when the call is
            ' cancelled.
            GlobalAgentPolicyStatusText.Text = "Save cancelled."
        Catch ex As Exception
            GlobalAgentPolicyStatusText.Text = $"Save failed. {ex.Message}"
        Finally
            GlobalAgentPolicySaveButton.IsEnabled = CanManageGlobalAgentPolicy()
        End Try
    End Sub

    Private Async Sub MyAccountChangePasswordButton_Click(sender As Object, e As RoutedEventArgs)
        Await ChangeCurrentUserPasswordAsync()
    End Sub

    ''' <summary>
    ''' Requires sign-in. If permissions are not loaded, the dialog receives an empty username. A
    ''' false or null dialog result returns before any status text changes.
    ''' </summary>
    Private Async Function ChangeCurrentUserPasswordAsync() As Task
        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, "Change Password", "Sign in before changing your password.")
            Return
        End If

        Dim dialog As New CurrentUserPasswordDialog(If(_permissions?.Username, String.Empty)) With {
            .Owner = Me
        }
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If

        Try
            ' MyAccountStatusText is checked for Nothing before every write in these methods.
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = "Changing password..."
            End If

            Dim response = Await _adminConnection.ChangeCurrentUserPasswordAsync(dialog.CurrentPassword, dialog.NewPassword, _connectionCancellation.Token)
            ' The server's message is preferred, and a blank one becomes "Password changed." The
            ' same text goes to both status texts and an info dialog.
            Dim message = If(String.IsNullOrWhiteSpace(response?.Message), "Password changed.", response.Message)
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = message
            End If
            StatusText.Text = message
            AlverixDialogService.ShowInfo(Me, "Change Password", message)
        Catch ex As OperationCanceledException
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = "Password change was cancelled."
            End If
        Catch ex As Exception
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = $"Password change failed. {ex.Message}"
            End If
            AlverixDialogService.ShowError(Me, "Change Password", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When the user is not signed in, or on a general failure, the status is applied as Nothing.
    ''' Cancellation is swallowed and leaves the current display unchanged.
    ''' </summary>
    Private Async Function LoadMyAccountTwoFactorStatusAsync() As Task
        If Not IsAdminAuthenticated() Then
            ApplyMyAccountTwoFactorStatus(Nothing)
            Return
        End If

        Try
            Dim status = Await _adminConnection.GetCurrentTwoFactorStatusAsync(_connectionCancellation.Token)
            ApplyMyAccountTwoFactorStatus(status)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ApplyMyAccountTwoFactorStatus(Nothing)
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = $"2FA status is not available. {ex.Message}"
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts setup on the server, then shows a dialog that calls
    ''' ConfirmMyAccountTwoFactorSetupAsync to verify codes. shouldRefresh is set on dialog cancel,
    ''' on success and on general failure, but not on OperationCanceledException.
    ''' </summary>
    Private Async Sub MyAccountTwoFactorEnableButton_Click(sender As Object, e As RoutedEventArgs)
        If Not IsAdminAuthenticated() Then
            Return
        End If

        Dim shouldRefresh = False

        Try
            MyAccountTwoFactorEnableButton.IsEnabled = False
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = "Starting two-factor setup..."
            End If

            Dim setupResponse = Await _adminConnection.BeginCurrentTwoFactorSetupAsync(_connectionCancellation.Token)
            Dim dialog As New CurrentUserTwoFactorSetupDialog(setupResponse) With {
                .Owner = Me,
                .VerifyHandler = AddressOf ConfirmMyAccountTwoFactorSetupAsync
            }

            Dim dialogResult = dialog.ShowDialog()
            If Not dialogResult.GetValueOrDefault(False) Then
                If MyAccountStatusText IsNot Nothing Then
                    MyAccountStatusText.Text = "2FA setup was cancelled."
                End If
                shouldRefresh = True
            Else
                ' Recovery codes are read from the dialog only when it returns true.
                ShowMyAccountRecoveryCodes(dialog.RecoveryCodes)
                If MyAccountStatusText IsNot Nothing Then
                    MyAccountStatusText.Text = "Two-factor authentication enabled."
                End If
                shouldRefresh = True
            End If
        Catch ex As OperationCanceledException
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = "2FA setup was cancelled."
            End If
        Catch ex As Exception
            If MyAccountStatusText IsNot Nothing Then
                MyAccountStatusText.Text = "2FA setup failed."
            End If
            ' Unlike the password path, the error dialog shows a fixed message instead of
            ' ex.Message.
            AlverixDialogService.ShowError(Me, "Enable 2FA", "Two-factor setup could not be completed. Try again.")
            shouldRefresh = True
        End Try

        ' The reload runs outside the Try block, and LoadMyAccountTwoFactorStatusAsync handles its
        ' own exceptions.
        If shouldRefresh Then
            Await LoadMyAccountTwoFactorStatusAsync()
        End If
    End Sub

End Class
End Namespace
