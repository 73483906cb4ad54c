' Runs the main window's sign-in and sign-out against the server admin endpoint. LoginAsync lets
' only one attempt run at a time through a semaphore. It clears the previous session's timers,
' connection and failure fields, authenticates, and then sorts the result into full success,
' pending two-factor, rejected credentials, or an unreachable server or local component failure.
' Each outcome is left in _connectionState and the _lastLoginFailure fields. On success,
' CompleteAuthenticatedLoginResultAsync applies permissions, saves settings and credentials, loads
' data and only then starts polling. Logout stops polling, closes the connection and shows the
' authentication gate again.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Studio.Control
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns True only when authentication and post-login setup both finish; every other path
    ''' ends at the final Return False. The token can cancel the wait for the semaphore as well as
    ''' the attempt itself.
    ''' </summary>
    Private Async Function LoginAsync(settings As StudioSettings, password As String, isAutoLogin As Boolean, attemptCancellationToken As System.Threading.CancellationToken) As Task(Of Boolean)
        ' Interlocked increment gives each attempt its own id even if two calls overlap, and every
        ' log line of the attempt carries it.
        Dim attemptId As Long = System.Threading.Interlocked.Increment(_loginAttemptSequence)
        Dim attemptSource As String = If(isAutoLogin, "auto-login", "manual login")
        ' A count of zero means another attempt holds the semaphore, so WaitAsync below will
        ' block. This check only drives the log line and the status message and reserves nothing.
        If _loginSemaphore.CurrentCount = 0 Then
            Logger.Info("Studio {0} attempt {1} waiting for another login attempt to finish. ConnectionState={2}; AdminConnectionInstance={3}; AttemptCancellationRequested={4}; AppCancellationRequested={5}", attemptSource, attemptId, _connectionState, _adminConnection.InstanceId, attemptCancellationToken.IsCancellationRequested, _connectionCancellation.IsCancellationRequested)
            StatusText.Text = "Another sign-in attempt is finishing..."
        End If
        Try
            ' The wait sits outside the Try/Finally, so the Release at the end runs only after the
            ' semaphore was actually acquired. A cancelled wait returns False without touching any
            ' state.
            Await _loginSemaphore.WaitAsync(attemptCancellationToken)
        Catch ex As OperationCanceledException
            Logger.Info("Studio {0} attempt {1} was cancelled before it could start.", attemptSource, attemptId)
            Return False
        End Try

        Try
            Logger.Info("Studio {0} attempt {1} started. Target={2}:{3}; Username={4}; StateBefore={5}; AdminConnectionInstance={6}; IsAuthenticatedBefore={7}; AttemptCancellationRequested={8}; AppCancellationRequested={9}", attemptSource, attemptId, settings.ServerHost, settings.AdminPort, LogPrivacy.MaskUsername(settings.LastUsername), _connectionState, _adminConnection.InstanceId, _adminConnection.IsAuthenticated, attemptCancellationToken.IsCancellationRequested, _connectionCancellation.IsCancellationRequested)
            ' Timers and the old connection are stopped before any state changes, so polling from
            ' an earlier session does not run against a connection that is being replaced.
            StopAutoRefresh()
            StopAsyncNotificationPolling()
            StopDashboardAutoRefresh()
            _adminConnection.Close($"starting Studio {attemptSource} attempt {attemptId}")
            _connectionState = StudioAdminConnectionState.Connecting
            ' Failure fields are cleared so an outcome from a previous attempt is never reported
            ' for this one.
            _lastLoginFailureWasConnectionUnavailable = False
            _lastLoginFailureWasLocalRuntimeDependency = False
            _lastLoginFailureUserMessage = String.Empty
            _serverEndpointText = $"{settings.ServerHost}:{settings.AdminPort}"
            _latestServerStatus = Nothing
            ClearServerDeviceRows()
            LogoutButton.IsEnabled = False
            UpdateTrayIdentityText()
            ConnectionStatusText.Text = $"Connecting to {_serverEndpointText}"
            StatusText.Text = If(isAutoLogin, "Signing in with saved Windows credentials...", "Connecting and authenticating to Alverix Server admin endpoint...")

            Dim result = Await _adminConnection.AuthenticateAndGetServerStatusAsync(settings.ServerHost, settings.AdminPort, settings.LastUsername, password, attemptCancellationToken, attemptId)
            ' All three must hold. An authenticated result with no Status that is not two-factor
            ' pending and is connected falls into the rejected-credentials branch. If post-login
            ' setup returns False, no branch below runs and the method reaches Return False with
            ' the failure fields that setup wrote.
            If result.IsConnected AndAlso result.IsAuthenticated AndAlso result.Status IsNot Nothing Then
                Logger.Info("Studio {0} attempt {1} authenticated. Post-auth initialization starting. AdminConnectionInstance={2}", attemptSource, attemptId, _adminConnection.InstanceId)
                If Await CompleteAuthenticatedLoginResultAsync(result, settings, password, attemptSource, attemptCancellationToken) Then
                    Logger.Info("Studio {0} attempt {1} post-auth initialization completed.", attemptSource, attemptId)
                    Return True
                End If
            ElseIf result.IsTwoFactorPending Then
                Logger.Info("Studio {0} attempt {1} requires two-factor continuation. State={2}; AdminConnectionInstance={3}", attemptSource, attemptId, result.AuthState, _adminConnection.InstanceId)
                ' The result is kept, and the connection is left open, for a later two-factor
                ' continuation. Successful setup clears this field.
                _pendingTwoFactorLoginResult = result
                _lastLoginFailureWasConnectionUnavailable = False
                _lastLoginFailureUserMessage = If(String.IsNullOrWhiteSpace(result.Message), "Two-factor verification is required.", result.Message)
                _connectionState = StudioAdminConnectionState.ConnectedUnauthenticated
                ConnectionStatusText.Text = $"Connected to {_serverEndpointText}"
                StatusText.Text = "Two-factor verification required."
            ElseIf result.IsConnected Then
                ' Reached when the server answered but refused the credentials. This is recorded
                ' as not a connection problem, and the connection is still closed.
                Logger.Warn("Studio {0} attempt {1} failed authentication. Message={2}; AdminConnectionInstance={3}", attemptSource, attemptId, result.Message, _adminConnection.InstanceId)
                _lastLoginFailureWasConnectionUnavailable = False
                _lastLoginFailureUserMessage = If(String.IsNullOrWhiteSpace(result.Message), "Authentication failed.", result.Message)
                _connectionState = StudioAdminConnectionState.ConnectedUnauthenticated
                _adminConnection.Close($"authentication failed in Studio {attemptSource} attempt {attemptId}")
                SetServerDisconnected("Authentication failed. Sign in again to continue.")
            Else
                ' A local component failure is kept apart from an unreachable server: the
                ' connection-unavailable flag stays False and the dependency flag is set.
                If result.FailureKind = AdminConnectionFailureKind.LocalRuntimeDependencyFailure Then
                    Logger.Error("Studio {0} attempt {1} failed due to local dependency/version mismatch. Message={2}; AdminConnectionInstance={3}; ServerUnavailableDecision=False", attemptSource, attemptId, result.Message, _adminConnection.InstanceId)
                    _lastLoginFailureWasConnectionUnavailable = False
                    _lastLoginFailureWasLocalRuntimeDependency = True
                    _lastLoginFailureUserMessage = If(String.IsNullOrWhiteSpace(result.Message), "Studio failed to load a required local component. Rebuild and restart Studio/Server.", result.Message)
                Else
                    Logger.Warn("Studio {0} attempt {1} could not connect. Message={2}; AdminConnectionInstance={3}; FailureKind={4}; ServerUnavailableDecision=True", attemptSource, attemptId, result.Message, _adminConnection.InstanceId, result.FailureKind)
                    _lastLoginFailureWasConnectionUnavailable = True
                    _lastLoginFailureWasLocalRuntimeDependency = False
                    _lastLoginFailureUserMessage = result.Message
                End If
                ' Both no-connection cases close the connection. A blank server message falls back
                ' to a generic disconnected text in the status.
                _adminConnection.Close($"connection unavailable in Studio {attemptSource} attempt {attemptId}")
                SetServerDisconnected(If(String.IsNullOrWhiteSpace(result.Message), "Server: Disconnected", result.Message))
            End If
        Catch ex As OperationCanceledException
            ' Cancellation from any source lands here. It is recorded as connection unavailable
            ' with an empty user message, and both cancellation flags are logged to show which
            ' token fired.
            Logger.Info("Studio {0} attempt {1} cancelled. AttemptCancellationRequested={2}; AppCancellationRequested={3}; AdminConnectionInstance={4}", attemptSource, attemptId, attemptCancellationToken.IsCancellationRequested, _connectionCancellation.IsCancellationRequested, _adminConnection.InstanceId)
            _lastLoginFailureWasConnectionUnavailable = True
            _lastLoginFailureWasLocalRuntimeDependency = False
            _lastLoginFailureUserMessage = String.Empty
            _adminConnection.Close($"cancelled Studio {attemptSource} attempt {attemptId}")
            SetServerDisconnected("Server: Disconnected")
        Catch ex As Exception
            ' Any other exception is treated as the server being unavailable, and its message is
            ' shown to the user.
            Logger.Error(ex, "Studio {0} attempt {1} failed. AdminConnectionInstance={2}; ServerUnavailableDecision=True", attemptSource, attemptId, _adminConnection.InstanceId)
            _lastLoginFailureWasConnectionUnavailable = True
            _lastLoginFailureWasLocalRuntimeDependency = False
            _lastLoginFailureUserMessage = $"Admin login failed: {ex.Message}"
            _adminConnection.Close($"exception in Studio {attemptSource} attempt {attemptId}")
            SetServerDisconnected($"Admin login failed: {ex.Message}")
        Finally
            ' Runs on every exit after the semaphore was acquired, including the successful Return
            ' True, so the next waiting attempt can proceed.
            _loginSemaphore.Release()
            Logger.Info("Studio {0} attempt {1} finished. StateAfter={2}; LastFailureConnectionUnavailable={3}; LastFailureLocalRuntimeDependency={4}; AdminConnectionInstance={5}; IsAuthenticatedAfter={6}", attemptSource, attemptId, _connectionState, _lastLoginFailureWasConnectionUnavailable, _lastLoginFailureWasLocalRuntimeDependency, _adminConnection.InstanceId, _adminConnection.IsAuthenticated)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Gets its result by checking the authentication result, applying it to the UI and settings,
    ''' and loading data. A Nothing or unauthenticated result, or a missing Status, returns False
    ''' with a generic message. An exception from a later step reaches the caller, polling never
    ''' starts, and the pending two-factor result stays set.
    ''' </summary>
    Private Async Function CompleteAuthenticatedLoginResultAsync(result As AdminConnectionResult, settings As StudioSettings, password As String, loginKind As String, cancellationToken As System.Threading.CancellationToken) As Task(Of Boolean)
        If result Is Nothing OrElse Not result.IsAuthenticated OrElse result.Status Is Nothing Then
            _lastLoginFailureWasConnectionUnavailable = False
            _lastLoginFailureUserMessage = "Studio could not finish sign-in."
            Return False
        End If

        ' The current user is set first so the export flag, the rail and the landing page all
        ' reflect that user's permissions.
        _permissions.SetCurrentUser(result)
        _inventoryPanel.SetCanExport(_permissions.HasPermission("inventory.export"))
        ' Dashboard card options come from the stored settings, which are loaded before the new
        ' settings are saved two lines below.
        InitializeDashboardCardOptions(_settingsStore.Load())
        RebuildRailForPermissions()
        EnsurePostLoginLandingPage()
        ' Settings and the saved credential are written only after the server has accepted the
        ' sign-in.
        _settingsStore.Save(settings)
        UpdateSavedCredential(settings, password)
        ' The first data load is awaited before the timers start, so periodic refresh begins only
        ' once the initial status has been applied.
        Await RefreshAdminDataAsync(result.Status, "Signed in.", cancellationToken, True)
        StartAutoRefresh(settings)
        StartAsyncNotificationPolling()
        _pendingTwoFactorLoginResult = Nothing
        Logger.Info("Studio {0} authenticated user initialization completed. AdminConnectionInstance={1}; TwoFactorMethod={2}", loginKind, _adminConnection.InstanceId, result.TwoFactorMethod)
        Return True
    End Function

    ''' <summary>
    ''' The Async Sub handler just hands control to the shared logout routine.
    ''' </summary>
    Private Async Sub LogoutButton_Click(sender As Object, e As RoutedEventArgs)
        Await LogoutFromStudioAsync()
    End Sub

    ''' <summary>
    ''' Sets the manual-logout flag before anything else, then stops polling and closes the
    ''' connection with an empty reason.
    ''' </summary>
    Private Async Function LogoutFromStudioAsync() As Task
        _manualLogoutRequested = True
        StopAutoRefresh()
        StopAsyncNotificationPolling()
        _adminConnection.Close("")
        SetServerDisconnected("Server: Disconnected")
        ' Navigation returns to Dashboard before the authentication gate is shown without
        ' auto-login.
        SelectRailItem("Dashboard")
        Await ShowAuthenticationGateAsync(False, "Logged out.")
    End Function

    Private Async Sub TrayUsernameChangePasswordMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' The action runs only when both the window state and the connection report authenticated;
        ' otherwise a click does nothing.
        If _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated Then
            If TrayUsernameText?.ContextMenu IsNot Nothing Then TrayUsernameText.ContextMenu.IsOpen = False
            ' Awaiting an empty callback at Background priority lets the dispatcher finish
            ' higher-priority pending work, such as closing the context menu, before the password
            ' change starts.
            Await Dispatcher.InvokeAsync(Sub()
                                             Return
                                         End Sub, DispatcherPriority.Background)
            Await ChangeCurrentUserPasswordAsync()
        End If
    End Sub

End Class
End Namespace
