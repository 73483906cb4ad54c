' Gates the main window behind a sign-in loop and lets the groups pane move a group under a new
' parent or to the root. ShowAuthenticationGateAsync may read a saved password and start a
' background saved-credential login while the login dialog is open. It then falls back to a manual
' LoginAsync, re-showing the dialog with an error until the connection is Authenticated, sign-in
' is abandoned, or the window is closing. The move paths check authentication and resolve a
' destination parent from _scopes by full path or name. They then hand off to MoveGroupAsync,
' which calls the admin connection and refreshes the pane.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Requests are dropped while a gate is already showing or the window is closing, so one dialog
    ''' loop runs at a time; the flag set below is cleared in the Finally however the loop exits.
    ''' </summary>
    Private Async Function ShowAuthenticationGateAsync(allowAutoLogin As Boolean, initialError As String) As Task
        If _loginGateOpen OrElse _isClosing Then
            Logger.Info(
                "Studio authentication gate request ignored. GateOpen={0}; IsClosing={1}; AllowAutoLogin={2}; InitialError={3}; ConnectionState={4}; AdminConnectionInstance={5}",
                _loginGateOpen,
                _isClosing,
                allowAutoLogin,
                initialError,
                _connectionState,
                _adminConnection.InstanceId)
            Return
        End If

        Logger.Info(
            "Studio authentication gate opened. AllowAutoLogin={0}; InitialError={1}; ConnectionState={2}; AdminConnectionInstance={3}; IsAuthenticated={4}",
            allowAutoLogin,
            initialError,
            _connectionState,
            _adminConnection.InstanceId,
            _adminConnection.IsAuthenticated)

        _loginGateOpen = True
        Dim settings = _settingsStore.Load()
        Dim dialogError = initialError
        Dim savedPassword = String.Empty
        Dim hasSavedPassword = False
        Try
            ApplyLoginGateVisualState(True, "Connecting to Alverix Server", "Contacting server...")
            ' Auto-login needs caller permission, the remember setting and a non-blank last
            ' username; a successful password read clears the initial error so the first dialog
            ' doesn't show a stale failure while the saved login runs.
            If allowAutoLogin AndAlso
               settings.RememberCredentials AndAlso
               Not String.IsNullOrWhiteSpace(settings.LastUsername) Then
                Logger.Info("Studio saved credential auto-login requested. Target={0}:{1}; Username={2}", settings.ServerHost, settings.AdminPort, LogPrivacy.MaskUsername(settings.LastUsername))
                Dim credentialTarget = WindowsCredentialStore.BuildAdminCredentialTarget(settings.ServerHost, settings.AdminPort, settings.LastUsername)
                If WindowsCredentialStore.TryReadPassword(credentialTarget, savedPassword) Then
                    hasSavedPassword = True
                    dialogError = String.Empty
                End If
            End If

            ' Each pass shows one dialog; a failed manual login loops back with its message, and
            ' the loop otherwise ends by Return, by closing, or when _connectionState becomes
            ' Authenticated.
            While Not _isClosing AndAlso _connectionState <> StudioAdminConnectionState.Authenticated

                ApplyLoginGateVisualState(True, "Connect to Alverix Server", If(String.IsNullOrWhiteSpace(dialogError), "Sign in to continue.", dialogError))
                IsEnabled = True

                Dim dialog = New LoginDialog(settings, dialogError) With {.Owner = Me}
                ConfigureTwoFactorLoginDialog(dialog, settings, savedPassword)

                ' hasSavedPassword can be true only on the first pass because it is reset before
                ' the manual attempt, so later dialogs never restart the background saved login.
                Dim savedLoginCts As CancellationTokenSource = Nothing
                Dim savedLoginTask As Task = Nothing
                Dim retainedCredentials = False
                If hasSavedPassword Then
                    dialog.SetConnectionAttemptState(True, "Contacting Alverix Server with saved credentials...")
                    ' Linking to _connectionCancellation lets window shutdown stop the background
                    ' login too, while this local source lets the end of the dialog stop it.
                    savedLoginCts = CancellationTokenSource.CreateLinkedTokenSource(_connectionCancellation.Token)
                    savedLoginTask = RunDialogSavedLoginAsync(dialog, settings, savedPassword, savedLoginCts.Token)
                End If

                Try
                    ' ShowDialog blocks here in a nested message loop, so the background login
                    ' keeps running meanwhile; the Finally cancels it however the dialog ends.
                    retainedCredentials = dialog.ShowDialog().GetValueOrDefault()
                Finally
                    If savedLoginCts IsNot Nothing Then
                        savedLoginCts.Cancel()
                    End If
                End Try

                If savedLoginTask IsNot Nothing Then
                    Try
                        ' Awaiting after cancellation makes sure the background task has finished
                        ' before the dialog's result flags are read; cancellation is expected and
                        ' swallowed, other faults are only logged.
                        Await savedLoginTask
                    Catch ex As OperationCanceledException
                    Catch ex As Exception
                        Logger.Error(ex, "Saved credential retry task failed.")
                    End Try
                End If

                If savedLoginCts IsNot Nothing Then
                    savedLoginCts.Dispose()
                End If

                ' A false or missing dialog result means the user gave up on signing in, so the
                ' whole window closes.
                If Not retainedCredentials Then
                    Close()
                    Return
                End If
                ' Either flag means sign-in already completed through the dialog, so no manual
                ' LoginAsync is run.
                If dialog.AutoLoginSucceeded Then
                    Return
                End If
                If dialog.HandledAuthenticationSucceeded Then
                    Return
                End If

                ' From here the dialog's edited fields replace the loaded settings, and a false
                ' manual-logout flag is passed on to the login that follows.
                hasSavedPassword = False
                settings = dialog.CreateSettings()
                Dim password = dialog.Password
                dialogError = String.Empty
                _manualLogoutRequested = False

                Logger.Info("Studio manual login requested. Target={0}:{1}; Username={2}", settings.ServerHost, settings.AdminPort, LogPrivacy.MaskUsername(settings.LastUsername))
                Dim loginSucceeded = Await LoginAsync(settings, password, False, _connectionCancellation.Token)
                If loginSucceeded Then
                    Return
                End If

                Logger.Warn("Studio manual login reported to user. LastFailureConnectionUnavailable={0}; LastFailureLocalRuntimeDependency={1}; ConnectionState={2}; Message={3}",
                            _lastLoginFailureWasConnectionUnavailable,
                            _lastLoginFailureWasLocalRuntimeDependency,
                            _connectionState,
                            _lastLoginFailureUserMessage)
                ' Message precedence: the last failure's user message if present, else a
                ' server-unavailable text for connection failures, else a generic
                ' credential-failure text.
                dialogError = If(Not String.IsNullOrWhiteSpace(_lastLoginFailureUserMessage),
                                 _lastLoginFailureUserMessage,
                                 If(_lastLoginFailureWasConnectionUnavailable,
                                    "Server unavailable. Check the server address or try again.",
                                    "Login failed. Check the server, username, and password."))
            End While
        Finally
            ' Runs on every exit, including Close and exceptions, so the window is re-enabled and
            ' the gate overlay hidden.
            IsEnabled = True
            _loginGateOpen = False
            ApplyLoginGateVisualState(False, String.Empty, String.Empty)
            Logger.Info(
                "Studio authentication gate closed. ConnectionState={0}; AdminConnectionInstance={1}; IsAuthenticated={2}",
                _connectionState,
                _adminConnection.InstanceId,
                _adminConnection.IsAuthenticated)
        End Try
    End Function

    Private Async Function MoveGroupFromGroupsPaneAsync(item As ScopeItem) As Task
        If _connectionState <> StudioAdminConnectionState.Authenticated Then
            AlverixDialogService.ShowInfo(Me, "Move Group", "Connect to Alverix Server before moving groups.")
            Return
        End If

        Dim moveDialog = New AlverixInputDialog("Move Group", $"Enter destination parent path for '{item.Name}'. Leave blank to move to root.", String.Empty) With {
            .Owner = Me
        }
        If Not moveDialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If

        ' Null input counts as empty; a blank trimmed path leaves parentGroupId Nothing, which
        ' MoveGroupAsync sends as a move to the root.
        Dim destinationPath = (If(moveDialog.InputText, String.Empty)).Trim()
        Dim parentGroupId As Guid? = Nothing
        If Not String.IsNullOrWhiteSpace(destinationPath) Then
            ' Candidate parents are groups not named "Default" whose full path or plain name
            ' equals the input, ignoring case.
            Dim matches = _scopes.
                Where(Function(scope) scope IsNot Nothing AndAlso
                                      scope.ItemKind = GroupsPaneItemKind.Group AndAlso
                                      Not String.Equals(scope.Name, "Default", StringComparison.OrdinalIgnoreCase) AndAlso
                                      (String.Equals(scope.FullPath, destinationPath, StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(scope.Name, destinationPath, StringComparison.OrdinalIgnoreCase))).
                ToList()

            ' If one candidate matches by FullPath and another only by Name, the full-path match
            ' wins; two name-only matches, or two full-path matches, stay ambiguous and are
            ' rejected below.
            If matches.Count > 1 Then
                Dim fullPathMatches = matches.Where(Function(scope) String.Equals(scope.FullPath, destinationPath, StringComparison.OrdinalIgnoreCase)).ToList()
                If fullPathMatches.Count = 1 Then
                    matches = fullPathMatches
                End If
            End If
            If matches.Count > 1 Then
                AlverixDialogService.ShowInfo(Me, "Move Group", "That parent name is ambiguous. Use the full group path.")
                Return
            End If

            Dim parentMatch As ScopeItem = matches.FirstOrDefault()
            ' No candidate at all, including when only a "Default" group matched, stops the move
            ' without calling the server.
            If parentMatch Is Nothing Then
                AlverixDialogService.ShowInfo(Me, "Move Group", "No matching custom group parent was found. Use the full path shown in the groups pane.")
                Return
            End If

            parentGroupId = parentMatch.GroupId
        End If

        Await MoveGroupAsync(item, parentGroupId)
    End Function

    ''' <summary>
    ''' Skips the prompt and the parent lookup, passing Nothing so the group goes to the root.
    ''' </summary>
    Private Async Function MoveGroupToRootFromGroupsPaneAsync(item As ScopeItem) As Task
        If _connectionState <> StudioAdminConnectionState.Authenticated Then
            AlverixDialogService.ShowInfo(Me, "Move Group", "Connect to Alverix Server before moving groups.")
            Return
        End If

        Await MoveGroupAsync(item, Nothing)
    End Function

    Private Async Function MoveGroupAsync(item As ScopeItem, parentGroupId As Guid?) As Task
        Try
            StatusText.Text = "Moving group..."
            Dim response As GroupMutationResponseDto = Await _adminConnection.MoveGroupAsync(item.GroupId, parentGroupId, _connectionCancellation.Token)
            ' Removes the destination parent from the collapsed set before the pane is refreshed;
            ' a root move has no parent id and leaves the set unchanged.
            If parentGroupId.HasValue Then
                _collapsedGroupIds.Remove(parentGroupId.Value)
            End If
            ' Targets the refresh at the group as returned by the server, with its new parent and
            ' full path, falling back to the original item when the response has no group.
            Dim targetScope = If(response?.Group Is Nothing,
                                 item,
                                 ScopeItem.CreateGroup(response.Group.Name, response.Group.GroupId, response.Group.ParentGroupId, response.Group.FullPath, 0, False, True))
            Await RefreshGroupsPaneAsync(targetScope, True)
            ' The server's status message wins when present; otherwise a default text names the
            ' moved group.
            StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"Group moved: {item.Name}", response.StatusMessage)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ShowGroupManagementError("Move Group", ex.Message)
        End Try
    End Function

End Class
End Namespace
