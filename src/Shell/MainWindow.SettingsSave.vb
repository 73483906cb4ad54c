' Event handlers that save settings to the Alverix Server from the settings screens of the main
' window: the client Remote Desktop port, the server configuration settings and the notification
' settings, plus a temporary "Saved" caption on a button and the Add Group menu command. The save
' handlers follow one path: check that the connection is authenticated, validate the inputs,
' disable the controls, ask for a reason where the operation requires one, call
' `_adminConnection`, apply any returned metadata, then report the outcome in a status text. They
' share `_connectionState`, `_adminConnection` and the `_connectionCancellation` token.
Imports System.Globalization
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports Alverix.Studio.Controls

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        Private Async Sub ClientRemoteDesktopSaveButton_Click(sender As Object, e As RoutedEventArgs)
            ' Both the window's own state and the connection's flag must agree, so a stale state
            ' value alone cannot start a save.
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                ClientRemoteDesktopStatusText.Text = "Connect to Alverix Server before saving settings."
                Return
            End If

            ' A null Text becomes empty and fails TryParse. Surrounding spaces are trimmed first,
            ' so " 3389 " is accepted, while "0", "70000" or "abc" are rejected without contacting
            ' the server.
            Dim portText = If(ClientRemoteDesktopDefaultPortTextBox.Text, String.Empty).Trim()
            Dim port As Integer
            If Not Integer.TryParse(portText, port) OrElse port < 1 OrElse port > 65535 Then
                ClientRemoteDesktopStatusText.Text = "Default Remote Desktop port must be an integer from 1 to 65535."
                Return
            End If

            Try
                ' The button stays disabled across every await below, so a second click cannot
                ' start an overlapping save. The Finally block re-enables it on every exit path.
                ClientRemoteDesktopSaveButton.IsEnabled = False
                ClientRemoteDesktopStatusText.Text = "Saving Remote Desktop settings..."
                Dim reason = Await Alverix.Studio.Services.StudioReasonPromptService.EnsureReasonAsync(Me,
                    _adminConnection,
                    "config.settings.update",
                    "Save Client Remote Desktop Settings",
                    "Alverix Client",
                    _connectionCancellation.Token)
                ' A cancelled reason prompt returns from inside the Try, so the Finally block
                ' still restores the button.
                If reason.Cancelled Then
                    ClientRemoteDesktopStatusText.Text = "Save cancelled."
                    Return
                End If

                ' Exactly one key is sent. The invariant culture keeps the text of the port
                ' independent of the user's locale.
                Dim response = Await _adminConnection.UpdateServerSettingsAsync(
                    New List(Of ServerSettingsUpdateItemDto) From {
                        New ServerSettingsUpdateItemDto With {
                            .Key = "config.client.remoteDesktop.defaultPort",
                            .Value = port.ToString(CultureInfo.InvariantCulture)
                        }
                    },
                    _connectionCancellation.Token,
                    reason.Reason)
                If response IsNot Nothing AndAlso response.Metadata IsNot Nothing Then
                    ApplyServerSettingsMetadata(response.Metadata)
                End If

                ' When the response is Nothing, IsNullOrWhiteSpace(Nothing) is True and the
                ' default message is chosen. The If operator never evaluates the other branch, so
                ' response.StatusMessage is not dereferenced.
                ClientRemoteDesktopStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage),
                    "Remote Desktop settings saved.",
                    response.StatusMessage)
            Catch ex As OperationCanceledException
                ClientRemoteDesktopStatusText.Text = "Save cancelled."
            Catch ex As Exception
                ClientRemoteDesktopStatusText.Text = $"Save failed. {ex.Message}"
            Finally
                ' The button is re-enabled according to the user's "Client" permission rather than
                ' set to True, so a user without that right stays locked out.
                ClientRemoteDesktopSaveButton.IsEnabled = CanManageSettingsArea("Client")
            End Try
        End Sub

        Private Async Sub SettingsApplyServerSettingsButton_Click(sender As Object, e As RoutedEventArgs)
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                ServerConfigSettingsStatusText.Text = "Connect to Alverix Server before saving settings."
                Return
            End If

            ' All validation messages are joined into one status line, and nothing is sent while
            ' any remain.
            Dim validationErrors = ValidateServerConfigSettingsControls()
            If validationErrors.Count > 0 Then
                ServerConfigSettingsStatusText.Text = String.Join(" ", validationErrors)
                Return
            End If

            ' The mode comes from the Tag of the selected ComboBoxItem. It is Nothing when there
            ' is no selection or the item is not a ComboBoxItem, and then no confirmation is
            ' asked.
            Dim selectedMode = TryCast(TryCast(ServerTwoFactorModeComboBox.SelectedItem, ComboBoxItem)?.Tag, String)
            ' The danger confirmation appears whenever "required" is selected, in any letter case.
            ' Declining it returns before any control is disabled.
            If String.Equals(selectedMode, "required", StringComparison.OrdinalIgnoreCase) AndAlso
               Not AlverixDialogService.ConfirmDanger(Me,
                                               "Require 2FA",
                                               "Requiring two-factor authentication will force users without 2FA to set it up at next sign-in. Make sure at least one administrator has completed 2FA setup before continuing.",
                                               "Require 2FA",
                                               "Cancel") Then
                ServerConfigSettingsStatusText.Text = "Server settings save cancelled."
                Return
            End If

            Try
                SetServerConfigSettingsControlsEnabled(False)
                ServerConfigSettingsStatusText.Text = "Saving Server settings..."
                Dim reason = Await Alverix.Studio.Services.StudioReasonPromptService.EnsureReasonAsync(Me,
                    _adminConnection,
                    "config.settings.update",
                    "Save Server Settings",
                    "Alverix Server",
                    _connectionCancellation.Token)
                If reason.Cancelled Then
                    ServerConfigSettingsStatusText.Text = "Server settings save cancelled."
                    Return
                End If

                Dim response = Await _adminConnection.UpdateServerSettingsAsync(
                    BuildServerSettingsUpdateItems(),
                    _connectionCancellation.Token,
                    reason.Reason)

                If response IsNot Nothing AndAlso response.Metadata IsNot Nothing Then
                    ApplyServerSettingsMetadata(response.Metadata)
                End If

                ' The status message, the warnings and the errors are combined in that order. For
                ' example, "Saved." with warnings ["A", "B"] and no errors gives "Saved. A B". The
                ' default text is used only when all three are empty.
                Dim messages As New List(Of String)()
                If response IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(response.StatusMessage) Then
                    messages.Add(response.StatusMessage)
                End If
                If response IsNot Nothing AndAlso response.Warnings IsNot Nothing AndAlso response.Warnings.Count > 0 Then
                    messages.Add(String.Join(" ", response.Warnings))
                End If
                If response IsNot Nothing AndAlso response.Errors IsNot Nothing AndAlso response.Errors.Count > 0 Then
                    messages.Add(String.Join(" ", response.Errors))
                End If

                ServerConfigSettingsStatusText.Text = If(messages.Count = 0,
                    "Server settings saved.",
                    String.Join(" ", messages))
            Catch ex As OperationCanceledException
                ServerConfigSettingsStatusText.Text = "Server settings save cancelled."
            Catch ex As Exception
                ' A failure is shown both in the status text and in a modal error dialog.
                ServerConfigSettingsStatusText.Text = $"Server settings save failed. {ex.Message}"
                AlverixDialogService.ShowError(Me, "Save Server Settings", ex.Message)
            Finally
                ' These controls are re-enabled unconditionally, unlike the client button, which
                ' is re-enabled according to permission.
                SetServerConfigSettingsControlsEnabled(True)
            End Try
        End Sub

        Private Async Sub SettingsSaveButton_Click(sender As Object, e As RoutedEventArgs)
            ' The permission check comes before the connection check, so a read-only user sees the
            ' permission message even when disconnected. This save does not ask for a reason.
            If Not CanManageSettingsArea("Server") Then
                SettingsStatusText.Text = "You can view notification settings, but do not have permission to change them."
                Return
            End If

            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                SetNotificationSettingsControlsEnabled(False)
                SettingsStatusText.Text = "Connect to Alverix Server before saving settings."
                Return
            End If

            SetNotificationSettingsControlsEnabled(False)
            SettingsStatusText.Text = "Saving notification settings..."

            Try
                ' An unchecked or indeterminate checkbox (IsChecked Nothing) is sent as False.
                Dim response = Await _adminConnection.SetNotificationSettingsAsync(
                    WatchedNotificationsEnabledCheckBox.IsChecked.GetValueOrDefault(False),
                    WatchedNotifyInStudioCheckBox.IsChecked.GetValueOrDefault(False),
                    WatchedPopupEnabledCheckBox.IsChecked.GetValueOrDefault(False),
                    TransferNotificationsEnabledCheckBox.IsChecked.GetValueOrDefault(False),
                    PackageNotificationsEnabledCheckBox.IsChecked.GetValueOrDefault(False),
                    _connectionCancellation.Token)
                ApplyNotificationSettings(response)
                SettingsStatusText.Text = If(String.IsNullOrWhiteSpace(response.StatusMessage),
                    "Notification settings saved to Alverix Server.",
                    response.StatusMessage)
                ' Controls are re-enabled directly only on success. The failure paths leave that
                ' decision to UpdateNotificationSettingsAvailability.
                SetNotificationSettingsControlsEnabled(True)
                ' This call is not awaited, so the handler finishes while the "Saved" caption is
                ' still showing.
                ShowSettingsSavedButtonFeedback(SettingsSaveButton, "Save notifications")
            Catch ex As OperationCanceledException
                SettingsStatusText.Text = "Notification settings save was cancelled."
                UpdateNotificationSettingsAvailability()
            Catch ex As Exception
                SettingsStatusText.Text = $"Unable to save notification settings. {ex.Message}"
                UpdateNotificationSettingsAvailability()
            End Try
        End Sub

        ''' <summary>
        ''' Shows "Saved" on the button for three seconds and then restores the original caption,
        ''' without letting the button resize while the shorter text is shown.
        ''' </summary>
        Private Async Sub ShowSettingsSavedButtonFeedback(button As Button, originalText As String)
            If button Is Nothing Then
                Return
            End If

            Dim currentWidth = button.Width
            Dim hasFixedWidth = Not Double.IsNaN(currentWidth)

            ' A NaN Width means the button sizes itself to its content. Pinning it to the
            ' rounded-up ActualWidth (118.4 becomes 119) keeps the layout steady while "Saved" is
            ' shown.
            If Not hasFixedWidth AndAlso button.ActualWidth > 0 Then
                button.Width = Math.Ceiling(button.ActualWidth)
            End If

            button.Content = "Saved"

            Try
                Await Task.Delay(TimeSpan.FromSeconds(3))
            Catch ex As OperationCanceledException
                Return
            End Try

            ' The caption is restored only if it is still "Saved", so text set by other code
            ' during the delay is not overwritten. Width goes back to NaN only when it was not
            ' fixed to begin with.
            If button IsNot Nothing AndAlso
               String.Equals(TryCast(button.Content, String), "Saved", StringComparison.Ordinal) Then
                button.Content = originalText
                If Not hasFixedWidth Then
                    button.Width = Double.NaN
                End If
            End If
        End Sub

        Private Async Sub AddGroupMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim fromPaneItem As Alverix.Studio.Models.ScopeItem = Nothing
            Dim menuItem = TryCast(sender, MenuItem)
            ' A group from the pane is passed only when the menu item's Tag is "AddGroup" and the
            ' scope item is a group. Otherwise Nothing is passed to AddGroupFromGroupsPaneAsync.
            If String.Equals(TryCast(menuItem?.Tag, String), "AddGroup", StringComparison.OrdinalIgnoreCase) Then
                Dim sourceItem = GetScopeItemFromMenuSender(sender)
                If sourceItem IsNot Nothing AndAlso sourceItem.IsGroup Then
                    fromPaneItem = sourceItem
                End If
            End If

            Await AddGroupFromGroupsPaneAsync(fromPaneItem)
        End Sub
    End Class
End Namespace
