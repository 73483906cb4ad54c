' Drives a modal sign-in window through up to three stages: password entry, a two-factor step
' (verifying a code or setting up an authenticator), and confirming newly issued recovery codes.
' Each network step goes through a handler delegate that the owner assigns. Results come back into
' ContinueAuthenticationResultAsync or the button handlers, which switch panels and finally close
' the window by setting DialogResult. A nullable challenge id marks the two-factor stage, and
' ResetChallengeState returns everything to password entry. Status text is also scanned for "try
' again in N seconds/minutes", which locks the Login button behind a one-second countdown timer.
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public Class LoginDialog
        ''' <summary>
        ''' Port assumed by ParseServerAddress when the address text contains no colon at all.
        ''' </summary>
        Private Const DefaultAdminPort As Integer = 45751
        ''' <summary>
        ''' Settings passed to the constructor (or a new default instance for Nothing);
        ''' CreateSettings copies every non-connection value from here.
        ''' </summary>
        Private ReadOnly _initialSettings As StudioSettings
        ''' <summary>
        ''' Content the Login button had from markup, kept so it can be restored after the
        ''' "Connecting..." and countdown captions replace it.
        ''' </summary>
        Private ReadOnly _normalLoginButtonContent As Object
        ''' <summary>
        ''' Ticks once a second only while a retry lockout is active, so the countdown caption on
        ''' the Login button stays current.
        ''' </summary>
        Private ReadOnly _retryTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(1)}
        ''' <summary>
        ''' True until the constructor has filled the fields, so Field_Changed ignores those
        ''' programmatic edits.
        ''' </summary>
        Private _isInitializing As Boolean = True
        ''' <summary>
        ''' End of a server-requested login lockout; Nothing means the Login button is not locked.
        ''' </summary>
        Private _loginDisabledUntilUtc As DateTimeOffset?
        ''' <summary>
        ''' Set while one window changes the other's WindowState, so the two state handlers do not
        ''' echo each other.
        ''' </summary>
        Private _isSynchronizingWindowState As Boolean
        ''' <summary>
        ''' Having a value means the dialog is in the two-factor stage for this server challenge;
        ''' Cancel and the verify buttons branch on it.
        ''' </summary>
        Private _challengeId As Guid?
        Private _isRecoveryCodeMode As Boolean
        ''' <summary>
        ''' Authenticated result from setup completion, held back until the user confirms the
        ''' recovery codes are saved.
        ''' </summary>
        Private _pendingSetupResult As AdminConnectionResult
        ''' <summary>
        ''' Exact text this dialog put on the clipboard, so closing only clears the clipboard if it
        ''' still holds that text.
        ''' </summary>
        Private _copiedRecoveryCodes As String = String.Empty
        ''' <summary>
        ''' Set by CompleteAutoLogin so the owner can tell an automatic sign-in apart from one the
        ''' user made.
        ''' </summary>
        Public Property AutoLoginSucceeded As Boolean
        ''' <summary>
        ''' Becomes True on the first user edit of server, username or password after construction.
        ''' </summary>
        Public Property UserEditedFields As Boolean
        ''' <summary>
        ''' True when this dialog itself finished authentication through its handlers, not merely
        ''' validated the fields.
        ''' </summary>
        Public Property HandledAuthenticationSucceeded As Boolean
        ''' <summary>
        ''' When Nothing, a valid Login click just closes the dialog with DialogResult True and
        ''' leaves the caller to connect.
        ''' </summary>
        Public Property PasswordLoginHandler As Func(Of LoginDialog, Task(Of AdminConnectionResult))
        ''' <summary>
        ''' Called with the challenge id, the trimmed code and whether to trust this device.
        ''' </summary>
        Public Property TotpVerifyHandler As Func(Of Guid, String, Boolean, Task(Of AdminConnectionResult))
        Public Property RecoveryCodeVerifyHandler As Func(Of Guid, String, Boolean, Task(Of AdminConnectionResult))
        ''' <summary>
        ''' Returns the manual key and otpauth URI used to fill the setup panel.
        ''' </summary>
        Public Property SetupBeginHandler As Func(Of Guid, Task(Of AdminTwoFactorSetupBeginResponseDto))
        Public Property SetupCompleteHandler As Func(Of Guid, String, Task(Of AdminConnectionResult))
        ''' <summary>
        ''' Receives the held setup result after the recovery codes are confirmed; returning False
        ''' keeps the dialog open with an error.
        ''' </summary>
        Public Property FinalizeAuthenticatedLoginHandler As Func(Of AdminConnectionResult, Task(Of Boolean))

        ''' <summary>
        ''' Settings and errorMessage may be Nothing; a message containing a retry delay starts the
        ''' lockout at once.
        ''' </summary>
        Public Sub New(settings As StudioSettings, errorMessage As String)
            InitializeComponent()
            NativeWindowChromeThemeService.Attach(Me)
            ' Kept invisible until Loaded has centered it over the owner, so it is not seen at its
            ' first position.
            Opacity = 0
            AddHandler Loaded, AddressOf LoginDialog_Loaded
            _initialSettings = If(settings, New StudioSettings())
            _normalLoginButtonContent = LoginButton.Content
            TitleText.Text = $"Alverix Studio v{GetStudioVersion()}"

            ' A stored host is shown as "host:port" so that ParseServerAddress reads back the same
            ' port.
            If String.IsNullOrWhiteSpace(_initialSettings.ServerHost) Then
                ServerHostBox.Text = String.Empty
            Else
                ServerHostBox.Text = $"{_initialSettings.ServerHost}:{_initialSettings.AdminPort.ToString(CultureInfo.InvariantCulture)}"
            End If
            UsernameBox.Text = _initialSettings.LastUsername
            RememberCredentialsCheckBox.IsChecked = _initialSettings.RememberCredentials
            ' Cleared only after every field is filled; later edits count as user edits.
            _isInitializing = False
            ' Subscribed before the error message is applied below, because that call can start
            ' the timer.
            AddHandler _retryTimer.Tick, AddressOf RetryTimer_Tick
            If Not String.IsNullOrWhiteSpace(errorMessage) Then
                ShowError(errorMessage)
                ApplyLoginRetryDelayFromMessage(errorMessage)
            End If
        End Sub

        ''' <summary>
        ''' Owner state is watched only from Loaded on; OnClosed removes the same handler.
        ''' </summary>
        Private Sub LoginDialog_Loaded(sender As Object, e As RoutedEventArgs)
            If Owner IsNot Nothing Then
                AddHandler Owner.StateChanged, AddressOf Owner_StateChanged
            End If
            CenterInOwner()
            Opacity = 1
        End Sub

        ''' <summary>
        ''' Reparsed from the text box on each read; text that does not parse gives an empty host
        ''' here and port 0 in AdminPort.
        ''' </summary>
        Public ReadOnly Property ServerHost As String
            Get
                Dim host = String.Empty
                Dim port = 0
                ParseServerAddress(ServerHostBox.Text, host, port)
                Return host
            End Get
        End Property

        Public ReadOnly Property AdminPort As Integer
            Get
                Dim host = String.Empty
                Dim port = 0
                ParseServerAddress(ServerHostBox.Text, host, port)
                Return port
            End Get
        End Property

        ''' <summary>
        ''' Trimmed, unlike Password, whose spaces are kept because they are part of the secret.
        ''' </summary>
        Public ReadOnly Property Username As String
            Get
                Return UsernameBox.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return PasswordBox.Password
            End Get
        End Property

        Public ReadOnly Property RememberCredentials As Boolean
            Get
                Return RememberCredentialsCheckBox.IsChecked.GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Only the four connection fields come from the dialog; every other listed value is taken
        ''' from _initialSettings unchanged. A StudioSettings property that is not listed here gets
        ''' the new instance's default instead.
        ''' </summary>
        Public Function CreateSettings() As StudioSettings
            Return New StudioSettings() With {
                .ServerHost = ServerHost,
                .AdminPort = AdminPort,
                .LastUsername = Username,
                .RememberCredentials = RememberCredentials,
                .AutoRefreshEnabled = _initialSettings.AutoRefreshEnabled,
                .AutoRefreshIntervalSeconds = _initialSettings.AutoRefreshIntervalSeconds,
                .ConsoleCommandAutocompleteEnabled = _initialSettings.ConsoleCommandAutocompleteEnabled,
                .ConsoleCommandHelpHintsEnabled = _initialSettings.ConsoleCommandHelpHintsEnabled,
                .ConsoleCommandHelpHintDelayMs = _initialSettings.ConsoleCommandHelpHintDelayMs,
                .MainWindowLeft = _initialSettings.MainWindowLeft,
                .MainWindowTop = _initialSettings.MainWindowTop,
                .MainWindowWidth = _initialSettings.MainWindowWidth,
                .MainWindowHeight = _initialSettings.MainWindowHeight,
                .MainWindowState = _initialSettings.MainWindowState,
                .MainWindowScreenDeviceName = _initialSettings.MainWindowScreenDeviceName,
                .MainWindowScreenWorkingAreaLeft = _initialSettings.MainWindowScreenWorkingAreaLeft,
                .MainWindowScreenWorkingAreaTop = _initialSettings.MainWindowScreenWorkingAreaTop,
                .MainWindowScreenWorkingAreaWidth = _initialSettings.MainWindowScreenWorkingAreaWidth,
                .MainWindowScreenWorkingAreaHeight = _initialSettings.MainWindowScreenWorkingAreaHeight,
                .ConsoleFloatingWindow = _initialSettings.ConsoleFloatingWindow,
                .ActiveTasksFloatingWindow = _initialSettings.ActiveTasksFloatingWindow,
                .ConsoleDockState = _initialSettings.ConsoleDockState,
                .ActiveTasksDockState = _initialSettings.ActiveTasksDockState,
                .BottomDockHeight = _initialSettings.BottomDockHeight,
                .ActiveTasksDockHeight = _initialSettings.ActiveTasksDockHeight,
                .ConsoleDockHeight = _initialSettings.ConsoleDockHeight,
                .NotificationsPaneWidth = _initialSettings.NotificationsPaneWidth,
                .NotificationsPaneExpanded = _initialSettings.NotificationsPaneExpanded,
                .DeviceGridColumns = _initialSettings.DeviceGridColumns,
                .DeviceGridSortColumnKey = _initialSettings.DeviceGridSortColumnKey,
                .DeviceGridSortDirection = _initialSettings.DeviceGridSortDirection,
                .RecentScanTargets = _initialSettings.RecentScanTargets,
                .LastSuccessfulScanTarget = _initialSettings.LastSuccessfulScanTarget,
                .DashboardVisibleCardKeys = _initialSettings.DashboardVisibleCardKeys,
                .DashboardKnownCardKeys = _initialSettings.DashboardKnownCardKeys,
                .ThemeMode = _initialSettings.ThemeMode
            }
        End Function

        ''' <summary>
        ''' During a challenge, Cancel abandons only the two-factor step and returns to password
        ''' entry; otherwise it closes the dialog.
        ''' </summary>
        Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
            If _challengeId.HasValue Then
                ResetChallengeState("Sign in to continue.")
            Else
                DialogResult = False
            End If
        End Sub

        ''' <summary>
        ''' Uses a fixed foreground color, while ShowStatus uses the theme's secondary brush, so
        ''' errors and status read differently.
        ''' </summary>
        Private Sub ShowError(message As String)
            ErrorText.Text = message
            ErrorText.Foreground = New SolidColorBrush(Color.FromRgb(180, 35, 24))

            ErrorText.Visibility = Visibility.Visible
        End Sub


        ''' <summary>
        ''' Empty or whitespace hides the text area. Any other message is also scanned for a retry
        ''' delay, so a server status such as "try again in 30 seconds" locks the Login button too.
        ''' </summary>
        Public Sub ShowStatus(message As String)
            If String.IsNullOrWhiteSpace(message) Then
                ErrorText.Text = String.Empty
                ErrorText.Visibility = Visibility.Collapsed
            Else
                ErrorText.Text = message
                ErrorText.Foreground = TryCast(TryFindResource("SecondaryTextBrush"), Brush)
                ErrorText.Visibility = Visibility.Visible
                ApplyLoginRetryDelayFromMessage(message)
            End If
        End Sub

        ''' <summary>
        ''' Ending an attempt hands the button to UpdateLoginRetryButton, which can disable it again
        ''' if a lockout is still running.
        ''' </summary>
        Public Sub SetConnectionAttemptState(isConnecting As Boolean, message As String)
            ServerHostBox.IsEnabled = Not isConnecting
            UsernameBox.IsEnabled = Not isConnecting
            PasswordBox.IsEnabled = Not isConnecting
            RememberCredentialsCheckBox.IsEnabled = Not isConnecting
            LoginButton.IsEnabled = Not isConnecting
            If isConnecting Then
                LoginButton.Content = "Connecting..."
            Else
                LoginButton.Content = _normalLoginButtonContent
                UpdateLoginRetryButton()
            End If
            ShowStatus(message)
        End Sub

        ''' <summary>
        ''' Credential fields stay disabled and the Login button is hidden until ResetChallengeState
        ''' brings them back.
        ''' </summary>
        Private Sub EnterTwoFactorVerify(recoveryCodeAllowed As Boolean, trustedDevicesAllowed As Boolean, trustedDeviceDays As Integer)
            SetCredentialFieldsEnabled(False)
            LoginButton.Visibility = Visibility.Collapsed
            TwoFactorPanel.Visibility = Visibility.Visible
            TwoFactorVerifyPanel.Visibility = Visibility.Visible
            TwoFactorSetupPanel.Visibility = Visibility.Collapsed
            RecoveryCodesPanel.Visibility = Visibility.Collapsed
            TwoFactorTitleText.Text = "Two-factor verification"
            TwoFactorInstructionText.Text = "Enter the code from your authenticator app."
            TwoFactorModeButton.Visibility = If(recoveryCodeAllowed, Visibility.Visible, Visibility.Collapsed)
            TrustThisDeviceCheckBox.Visibility = If(trustedDevicesAllowed, Visibility.Visible, Visibility.Collapsed)
            TrustThisDeviceCheckBox.IsChecked = False
            ' Math.Max keeps the caption at 1 day or more if the server reports 0 or a negative
            ' count.
            TrustThisDeviceCheckBox.Content = $"Trust this device for {Math.Max(1, trustedDeviceDays)} days"
            ' Each new challenge starts in authenticator mode, even if recovery codes are allowed.
            _isRecoveryCodeMode = False
            UpdateTwoFactorCodeMode()
            ShowStatus(String.Empty)
            TwoFactorCodeBox.Focus()
        End Sub

        ''' <summary>
        ''' Clears the box so a partial code typed for one mode is not sent as the other kind.
        ''' </summary>
        Private Sub TwoFactorModeButton_Click(sender As Object, e As RoutedEventArgs)
            _isRecoveryCodeMode = Not _isRecoveryCodeMode
            TwoFactorCodeBox.Text = String.Empty
            UpdateTwoFactorCodeMode()
            TwoFactorCodeBox.Focus()
        End Sub

        ''' <summary>
        ''' A Nothing list shows an empty box. The saved checkbox is reset, so every new list must
        ''' be confirmed again.
        ''' </summary>
        Private Sub ShowSetupRecoveryCodes(recoveryCodes As IEnumerable(Of String))
            TwoFactorVerifyPanel.Visibility = Visibility.Collapsed
            TwoFactorSetupPanel.Visibility = Visibility.Collapsed
            RecoveryCodesPanel.Visibility = Visibility.Visible
            TwoFactorTitleText.Text = "Recovery codes"
            TwoFactorInstructionText.Text = "Save these codes before continuing."
            RecoveryCodesBox.Text = String.Join(Environment.NewLine, If(recoveryCodes, Enumerable.Empty(Of String)()))
            SavedRecoveryCodesCheckBox.IsChecked = False
            ShowStatus(String.Empty)
        End Sub

        ''' <summary>
        ''' Remembers the exact text so ClearCopiedRecoveryCodesClipboard can tell whether the
        ''' clipboard still holds these codes.
        ''' </summary>
        Private Sub CopyRecoveryCodesButton_Click(sender As Object, e As RoutedEventArgs)
            If Not String.IsNullOrWhiteSpace(RecoveryCodesBox.Text) Then
                Clipboard.SetText(RecoveryCodesBox.Text)
                _copiedRecoveryCodes = RecoveryCodesBox.Text
            End If
        End Sub

        Private Sub UpdateTwoFactorCodeMode()
            If _isRecoveryCodeMode Then
                TwoFactorCodeLabel.Text = "Recovery code"
                TwoFactorInstructionText.Text = "Enter one of your unused recovery codes."
                TwoFactorModeButton.Content = "Use authenticator"
            Else
                TwoFactorCodeLabel.Text = "Authenticator code"
                TwoFactorInstructionText.Text = "Enter the code from your authenticator app."
                TwoFactorModeButton.Content = "Use recovery code"
            End If
        End Sub

        ''' <summary>
        ''' Only the "ChallengeExhausted" state, compared without case, gets the attempts message;
        ''' Nothing or any other state gets the generic one.
        ''' </summary>
        Private Shared Function GetInvalidatedChallengeMessage(result As AdminConnectionResult) As String
            If result IsNot Nothing AndAlso String.Equals(result.AuthState, "ChallengeExhausted", StringComparison.OrdinalIgnoreCase) Then
                Return "Too many incorrect verification attempts. Please sign in again."
            End If

            Return "The two-factor verification challenge is no longer valid. Please sign in again."
        End Function

        ''' <summary>
        ''' Shows the Login button enabled even during a lockout; the running retry timer disables
        ''' it again on its next tick, and LoginButton_Click checks the lockout first.
        ''' </summary>
        Private Sub ResetPasswordAttemptState(message As String)
            SetCredentialFieldsEnabled(True)
            LoginButton.Visibility = Visibility.Visible
            LoginButton.IsEnabled = True
            LoginButton.Content = _normalLoginButtonContent
            ShowError(message)
        End Sub

        ''' <summary>
        ''' Clears every trace of the challenge, including the QR image and any recovery codes.
        ''' clearPassword is passed as True when the server invalidated the challenge, so the user
        ''' must type the password again.
        ''' </summary>
        Public Sub ResetChallengeState(message As String, Optional clearPassword As Boolean = False)
            _challengeId = Nothing
            _isRecoveryCodeMode = False
            _pendingSetupResult = Nothing
            TwoFactorCodeBox.Text = String.Empty
            SetupCodeBox.Text = String.Empty
            SetupManualKeyBox.Text = String.Empty
            ClearSetupQrCode()
            RecoveryCodesBox.Text = String.Empty
            TrustThisDeviceCheckBox.IsChecked = False
            TrustThisDeviceCheckBox.Visibility = Visibility.Collapsed
            If clearPassword Then
                PasswordBox.Password = String.Empty
            End If
            TwoFactorPanel.Visibility = Visibility.Collapsed
            ' The verify panel is left visible inside the collapsed parent, which is the layout
            ' EnterTwoFactorVerify expects.
            TwoFactorVerifyPanel.Visibility = Visibility.Visible
            TwoFactorSetupPanel.Visibility = Visibility.Collapsed
            RecoveryCodesPanel.Visibility = Visibility.Collapsed
            ResetPasswordAttemptState(message)
        End Sub

        ''' <summary>
        ''' When no image can be made from the URI, fallback text replaces the QR panel; the manual
        ''' key box is filled either way.
        ''' </summary>
        Private Sub RenderSetupQrCode(otpAuthUri As String)
            Dim qrImage As System.Windows.Media.Imaging.BitmapSource = Nothing
            If StudioQrCodeRenderer.TryCreateImage(otpAuthUri, qrImage) Then
                SetupQrImage.Source = qrImage
                SetupQrPanel.Visibility = Visibility.Visible
                SetupQrFallbackText.Visibility = Visibility.Collapsed
            Else
                SetupQrImage.Source = Nothing
                SetupQrPanel.Visibility = Visibility.Collapsed
                SetupQrFallbackText.Visibility = Visibility.Visible
            End If
        End Sub

        Private Sub ClearSetupQrCode()
            SetupQrImage.Source = Nothing
            SetupQrPanel.Visibility = Visibility.Collapsed
            SetupQrFallbackText.Visibility = Visibility.Collapsed
        End Sub

        Private Sub SetCredentialFieldsEnabled(isEnabled As Boolean)
            ServerHostBox.IsEnabled = isEnabled
            UsernameBox.IsEnabled = isEnabled
            PasswordBox.IsEnabled = isEnabled
            RememberCredentialsCheckBox.IsEnabled = isEnabled
        End Sub

        ''' <summary>
        ''' A delay that is missing, zero or negative leaves any current lockout untouched. A
        ''' positive one replaces the deadline, counted from now.
        ''' </summary>
        Private Sub ApplyLoginRetryDelayFromMessage(message As String)
            Dim retryDelay = TryExtractRetryDelay(message)
            If Not retryDelay.HasValue OrElse retryDelay.Value <= TimeSpan.Zero Then
                Return
            End If

            _loginDisabledUntilUtc = DateTimeOffset.UtcNow.Add(retryDelay.Value)
            UpdateLoginRetryButton()
            _retryTimer.Start()
        End Sub

        Private Sub RetryTimer_Tick(sender As Object, e As EventArgs)
            UpdateLoginRetryButton()
        End Sub

        ''' <summary>
        ''' Checked at click time because the button state may be stale between timer ticks.
        ''' </summary>
        Private Function IsLoginRetryDisabled() As Boolean
            Return _loginDisabledUntilUtc.HasValue AndAlso DateTimeOffset.UtcNow < _loginDisabledUntilUtc.Value
        End Function

        ''' <summary>
        ''' Handles three cases: no lockout, an expired lockout (clear it, restore the button, stop
        ''' the timer), or a running one that shows a countdown.
        ''' </summary>
        Private Sub UpdateLoginRetryButton()
            If Not _loginDisabledUntilUtc.HasValue Then
                LoginButton.IsEnabled = True
                LoginButton.Content = _normalLoginButtonContent
                _retryTimer.Stop()
                Return
            End If

            Dim remaining = _loginDisabledUntilUtc.Value - DateTimeOffset.UtcNow
            If remaining <= TimeSpan.Zero Then
                _loginDisabledUntilUtc = Nothing
                LoginButton.IsEnabled = True
                LoginButton.Content = _normalLoginButtonContent
                ' Runs only on the tick that sees expiry, so the "try again" text disappears
                ' together with the lock.
                ClearExpiredRetryMessage()
                _retryTimer.Stop()
                Return
            End If

            ' Rounded up so the caption never reads 0 while still locked; 4.2 seconds left shows
            ' "Login (5s)".
            Dim secondsRemaining = Math.Max(1, CInt(Math.Ceiling(remaining.TotalSeconds)))
            LoginButton.IsEnabled = False
            LoginButton.Content = $"Login ({FormatCountdown(secondsRemaining)})"
        End Sub

        ''' <summary>
        ''' Only clears the text if it still contains a retry phrase, so a different message shown
        ''' since then stays visible.
        ''' </summary>
        Private Sub ClearExpiredRetryMessage()
            If ErrorText Is Nothing OrElse String.IsNullOrWhiteSpace(ErrorText.Text) Then
                Return
            End If

            If TryExtractRetryDelay(ErrorText.Text).HasValue Then
                ErrorText.Text = String.Empty
                ErrorText.Visibility = Visibility.Collapsed
            End If
        End Sub

        ''' <summary>
        ''' Matches the first "try again in N second(s)/minute(s)" phrase in any letter case.
        ''' "minutes" matches because the pattern needs only the "minute" prefix; for example "try
        ''' again in 3 minutes" gives 180 seconds. Digits that Integer.TryParse with
        ''' NumberStyles.None rejects, or values too large for Integer, give Nothing.
        ''' </summary>
        Private Shared Function TryExtractRetryDelay(message As String) As TimeSpan?
            If String.IsNullOrWhiteSpace(message) Then
                Return Nothing
            End If

            Dim match = Regex.Match(message, "try again in\s+(\d+)\s+(second|minute)", RegexOptions.IgnoreCase)
            If Not match.Success Then
                Return Nothing
            End If

            Dim amount As Integer
            If Not Integer.TryParse(match.Groups(1).Value, NumberStyles.None, CultureInfo.InvariantCulture, amount) OrElse amount <= 0 Then
                Return Nothing
            End If

            If match.Groups(2).Value.StartsWith("minute", StringComparison.OrdinalIgnoreCase) Then
                Return TimeSpan.FromMinutes(CLng(amount))
            End If

            Return TimeSpan.FromSeconds(CLng(amount))
        End Function

        ''' <summary>
        ''' Below 60 the value is shown in seconds; from 60 on it is rounded up to whole minutes, so
        ''' 60 gives "1m", 61 gives "2m" and 59 gives "59s".
        ''' </summary>
        Private Shared Function FormatCountdown(seconds As Integer) As String
            If seconds < 60 Then
                Return $"{seconds}s"
            End If

            Dim minutes = CInt(Math.Ceiling(seconds / 60.0R))
            Return $"{minutes}m"
        End Function

        ''' <summary>
        ''' Setting DialogResult closes the window when it was shown modally.
        ''' </summary>
        Public Sub CompleteAutoLogin()
            AutoLoginSucceeded = True
            DialogResult = True
        End Sub

#Region "Saved-credential sign-in progress"

        ''' <summary>
        ''' The fields are usable again while the owner keeps retrying; an edit stops its retries.
        ''' </summary>
        Public Sub ShowStartupConnectionUnavailable()
            SetConnectionAttemptState(False, "Alverix Server could not be reached. Retrying with the saved credentials every 5 seconds; edit the fields to sign in yourself.")
        End Sub

        ''' <summary>
        ''' Clears status first because ShowStatus with empty text collapses the message area;
        ''' ShowError then makes it visible again in the error color.
        ''' </summary>
        Public Sub ShowLoginFailure(message As String)
            SetConnectionAttemptState(False, String.Empty)
            ShowError(message)
        End Sub

#End Region

        ''' <summary>
        ''' Drops the typed password, clears any recovery codes still on the clipboard, and unhooks
        ''' the timer and owner events so the owner keeps no reference to the closed dialog.
        ''' </summary>
        Protected Overrides Sub OnClosed(e As EventArgs)
            PasswordBox.Password = String.Empty
            ClearCopiedRecoveryCodesClipboard()
            _retryTimer.Stop()
            RemoveHandler _retryTimer.Tick, AddressOf RetryTimer_Tick
            RemoveHandler Loaded, AddressOf LoginDialog_Loaded
            If Owner IsNot Nothing Then
                RemoveHandler Owner.StateChanged, AddressOf Owner_StateChanged
            End If
            MyBase.OnClosed(e)
        End Sub

        ''' <summary>
        ''' Clears the clipboard only when it still holds exactly the copied codes, so other text
        ''' the user copied later is left alone.
        ''' </summary>
        Private Sub ClearCopiedRecoveryCodesClipboard()
            If String.IsNullOrEmpty(_copiedRecoveryCodes) Then
                Return
            End If

            Try
                If Clipboard.ContainsText() AndAlso
                    String.Equals(Clipboard.GetText(), _copiedRecoveryCodes, StringComparison.Ordinal) Then
                    Clipboard.Clear()
                End If
            Catch ex As Exception
                ' The clipboard can be locked by another process; ignore cleanup failures.
            Finally
                ' Reset even on failure, so cleanup is tried at most once per copy.
                _copiedRecoveryCodes = String.Empty
            End Try
        End Sub

        ''' <summary>
        ''' Minimizing the dialog also minimizes its owner; the flag keeps Owner_StateChanged from
        ''' answering that change.
        ''' </summary>
        Protected Overrides Sub OnStateChanged(e As EventArgs)
            MyBase.OnStateChanged(e)
            If _isSynchronizingWindowState Then
                Return
            End If
            If WindowState = WindowState.Minimized AndAlso Owner IsNot Nothing AndAlso Owner.WindowState <> WindowState.Minimized Then
                _isSynchronizingWindowState = True
                Try
                    Owner.WindowState = WindowState.Minimized
                Finally
                    _isSynchronizingWindowState = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Acts only when the owner is restored while the dialog is still minimized: it brings the
        ''' dialog back, recenters it and activates it.
        ''' </summary>
        Private Sub Owner_StateChanged(sender As Object, e As EventArgs)
            If _isSynchronizingWindowState OrElse Owner Is Nothing OrElse Owner.WindowState = WindowState.Minimized OrElse WindowState <> WindowState.Minimized Then
                Return
            End If
            _isSynchronizingWindowState = True
            Try
                WindowState = WindowState.Normal
                CenterInOwner()
                Activate()
            Finally
                _isSynchronizingWindowState = False
            End Try
        End Sub

        ''' <summary>
        ''' Skipped while the owner is minimized, since its screen would give a misleading position.
        ''' </summary>
        Private Sub CenterInOwner()
            If Owner Is Nothing OrElse Owner.WindowState = WindowState.Minimized Then
                Return
            End If

            ' Forces a layout pass so ActualWidth and ActualHeight are measured; before the first
            ' layout they are 0 and Width and Height are used instead.
            UpdateLayout()
            Dim area = GetOwnerScreenWorkingArea()
            Dim dialogWidth = If(ActualWidth > 0, ActualWidth, Width)
            Dim dialogHeight = If(ActualHeight > 0, ActualHeight, Height)
            If dialogWidth <= 0 OrElse dialogHeight <= 0 OrElse area.Width <= 0 OrElse area.Height <= 0 Then
                Return
            End If

            ' For example, a 1920 x 1040 working area at (0, 0) and a 480 x 600 dialog give Left
            ' 720 and Top 220.
            Left = area.Left + ((area.Width - dialogWidth) / 2)
            Top = area.Top + ((area.Height - dialogHeight) / 2)
        End Sub

        ''' <summary>
        ''' The working area of the screen that shows most of the owner (the primary screen before
        ''' the owner has a handle), converted from device pixels to this window's units.
        ''' </summary>
        Private Function GetOwnerScreenWorkingArea() As Rect
            ' An owner without a handle gives IntPtr.Zero, which selects the primary screen.
            Dim handle = New Interop.WindowInteropHelper(Owner).Handle
            Dim screen = If(handle = IntPtr.Zero, Forms.Screen.PrimaryScreen, Forms.Screen.FromHandle(handle))
            Dim workingArea = screen.WorkingArea
            Dim area As New Rect(workingArea.Left, workingArea.Top, workingArea.Width, workingArea.Height)
            Dim source = PresentationSource.FromVisual(Owner)
            If source?.CompositionTarget IsNot Nothing Then
                ' Forms.Screen reports device pixels; at 150% scaling a 1920-pixel width becomes
                ' 1280 units. Without a presentation source the area stays in pixels.
                area.Transform(source.CompositionTarget.TransformFromDevice)
            End If
            Return area
        End Function

        ''' <summary>
        ''' The checkbox is not wired here, so toggling Remember does not count as an edit.
        ''' </summary>
        Private Sub Field_Changed(sender As Object, e As RoutedEventArgs) Handles ServerHostBox.TextChanged, UsernameBox.TextChanged, PasswordBox.PasswordChanged
            If _isInitializing Then
                Return
            End If

            UserEditedFields = True
        End Sub

        ''' <summary>
        ''' Returns an empty string when valid, otherwise the first message that applies; host and
        ''' port are set either way.
        ''' </summary>
        Private Shared Function ValidateServerAddress(value As String, ByRef host As String, ByRef port As Integer) As String
            ParseServerAddress(value, host, port)

            If String.IsNullOrWhiteSpace(host) Then
                Return "Server address is required."
            End If

            If port <= 0 Then
                Return "Server address must include a valid port, for example 127.0.0.1:45751."
            End If

            If port > 65535 Then
                Return "Port must be between 1 and 65535."
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' The outputs are reset first, so any early return means empty host and port 0. The last
        ''' colon splits host from port: "[::1]:45751" gives host "::1" and port 45751. "server"
        ''' with no colon uses DefaultAdminPort. "server:" or ":45751" give port 0, which fails
        ''' validation. A non-numeric port, or one outside Integer, also gives 0.
        ''' </summary>
        Private Shared Sub ParseServerAddress(value As String, ByRef host As String, ByRef port As Integer)
            host = String.Empty
            port = 0

            Dim trimmed = (If(value, String.Empty)).Trim()
            If trimmed.Length = 0 Then
                Return
            End If

            Dim separatorIndex = trimmed.LastIndexOf(":"c)
            If separatorIndex < 0 Then
                host = trimmed.Trim("["c, "]"c)
                port = DefaultAdminPort
            ElseIf separatorIndex = 0 OrElse separatorIndex = trimmed.Length - 1 Then
                host = trimmed.Trim("["c, "]"c)
                port = 0
            Else
                host = trimmed.Substring(0, separatorIndex).Trim().Trim("["c, "]"c)
                If Not Integer.TryParse(trimmed.Substring(separatorIndex + 1).Trim(), NumberStyles.None, CultureInfo.InvariantCulture, port) Then
                    port = 0
                End If
            End If
        End Sub

        ''' <summary>
        ''' Prefers the informational version attribute, falling back to the assembly version and
        ''' then "unknown".
        ''' </summary>
        Private Shared Function GetStudioVersion() As String
            Dim informationalVersion = Assembly.GetExecutingAssembly().GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion
            If Not String.IsNullOrWhiteSpace(informationalVersion) Then
                Return informationalVersion.Trim()
            End If

            Dim version = Assembly.GetExecutingAssembly().GetName().Version
            If version Is Nothing Then
                Return "unknown"
            End If

            Return version.ToString()
        End Function

        ''' <summary>
        ''' Checks run in a fixed order and stop at the first failure: lockout, address, username,
        ''' password.
        ''' </summary>
        Private Async Sub LoginButton_Click(sender As Object, e As RoutedEventArgs)
            If IsLoginRetryDisabled() Then
                UpdateLoginRetryButton()
                Return
            End If

            Dim host = String.Empty
            Dim port = 0
            Dim addressError = ValidateServerAddress(ServerHostBox.Text, host, port)
            If Not String.IsNullOrWhiteSpace(addressError) Then
                ShowError(addressError)
                Return
            End If

            If String.IsNullOrWhiteSpace(host) Then
                ShowError("Server address is required.")
                Return
            End If

            If port <= 0 OrElse port > 65535 Then
                ShowError("Port must be between 1 and 65535.")
                Return
            End If

            If String.IsNullOrWhiteSpace(Username) Then
                ShowError("Username is required.")
                Return
            End If

            ' IsNullOrEmpty rather than IsNullOrWhiteSpace, so a password made only of spaces is
            ' accepted.
            If String.IsNullOrEmpty(Password) Then
                ShowError("Password is required.")
                Return
            End If

            If PasswordLoginHandler Is Nothing Then
                DialogResult = True
                Return
            End If

            Await RunPasswordLoginAsync()
        End Sub

        ''' <summary>
        ''' Any exception from the handler or from processing its result becomes the generic failure
        ''' message, with the fields re-enabled.
        ''' </summary>
        Private Async Function RunPasswordLoginAsync() As Task
            SetConnectionAttemptState(True, "Contacting Alverix Server...")
            Try
                Dim result = Await PasswordLoginHandler(Me)
                Await ContinueAuthenticationResultAsync(result)
            Catch ex As Exception
                ResetPasswordAttemptState("Login failed. Check the server, username, and password.")
            End Try
        End Function

        ''' <summary>
        ''' Public so the owner can also push in a result it obtained on its own. Nothing resets to
        ''' password entry. An authenticated result closes the dialog. A pending two-factor result
        ''' that has a challenge id goes to setup or verify depending on AuthState. Anything else
        ''' shows the server's message or a generic one.
        ''' </summary>
        Public Async Function ContinueAuthenticationResultAsync(result As AdminConnectionResult) As Task
            If result Is Nothing Then
                ResetPasswordAttemptState("Login failed. Check the server, username, and password.")
                Return
            End If

            If result.IsAuthenticated Then
                HandledAuthenticationSucceeded = True
                DialogResult = True
                Return
            End If

            If result.IsTwoFactorPending AndAlso result.ChallengeId.HasValue Then
                _challengeId = result.ChallengeId
                If String.Equals(result.AuthState, "TwoFactorSetupRequired", StringComparison.OrdinalIgnoreCase) Then
                    Await EnterTwoFactorSetupAsync(result.ChallengeId.Value)
                    Return
                End If

                EnterTwoFactorVerify(result.RecoveryCodeAllowed, result.TrustedDevicesAllowed, result.TrustedDeviceDays)
                Return
            End If

            ResetPasswordAttemptState(If(String.IsNullOrWhiteSpace(result.Message), "Login failed. Check the server, username, and password.", result.Message))
        End Function

        ''' <summary>
        ''' Without SetupBeginHandler the challenge cannot go on, so it is dropped and password
        ''' entry returns.
        ''' </summary>
        Private Async Function EnterTwoFactorSetupAsync(challengeId As Guid) As Task
            If SetupBeginHandler Is Nothing Then
                ResetChallengeState("Two-factor setup is not available in this Studio build.")
                Return
            End If

            SetCredentialFieldsEnabled(False)
            LoginButton.Visibility = Visibility.Collapsed
            TwoFactorPanel.Visibility = Visibility.Visible
            TwoFactorVerifyPanel.Visibility = Visibility.Collapsed
            TwoFactorSetupPanel.Visibility = Visibility.Visible
            RecoveryCodesPanel.Visibility = Visibility.Collapsed
            TwoFactorTitleText.Text = "Set up two-factor authentication"
            TwoFactorInstructionText.Text = "Add this manual key to your authenticator app, then enter the generated code."
            ' Disabled until the key arrives, so no code can be sent before setup has begun.
            SetupVerifyButton.IsEnabled = False
            SetupVerifyButton.Content = "Loading..."
            ClearSetupQrCode()
            ShowStatus("Preparing two-factor setup...")

            Try
                Dim setup = Await SetupBeginHandler(challengeId)
                SetupManualKeyBox.Text = setup.ManualKey
                RenderSetupQrCode(setup.OtpAuthUri)
                SetupCodeBox.Text = String.Empty
                ShowStatus(String.Empty)
                SetupCodeBox.Focus()
            Catch ex As Exception
                ResetChallengeState("Two-factor setup could not be started.")
            Finally
                SetupVerifyButton.IsEnabled = True
                SetupVerifyButton.Content = "Verify setup"
            End Try
        End Function

        ''' <summary>
        ''' Without a challenge id there is nothing to verify, so the dialog returns to password
        ''' entry.
        ''' </summary>
        Private Async Sub TwoFactorVerifyButton_Click(sender As Object, e As RoutedEventArgs)
            If Not _challengeId.HasValue Then
                ResetChallengeState("Sign in to continue.")
                Return
            End If

            Dim code = TwoFactorCodeBox.Text.Trim()
            If String.IsNullOrWhiteSpace(code) Then
                ShowError(If(_isRecoveryCodeMode, "Recovery code is required.", "Authenticator code is required."))
                Return
            End If

            TwoFactorVerifyButton.IsEnabled = False
            TwoFactorVerifyButton.Content = "Verifying..."
            Try
                ' Trust is requested only when the server allowed it, which is what made the
                ' checkbox visible, and the box is checked.
                Dim trustDevice = TrustThisDeviceCheckBox.Visibility = Visibility.Visible AndAlso TrustThisDeviceCheckBox.IsChecked.GetValueOrDefault(False)
                Dim verifyResult As AdminConnectionResult
                If _isRecoveryCodeMode Then
                    verifyResult = Await RecoveryCodeVerifyHandler(_challengeId.Value, code, trustDevice)
                Else
                    verifyResult = Await TotpVerifyHandler(_challengeId.Value, code, trustDevice)
                End If
                If verifyResult IsNot Nothing AndAlso verifyResult.IsAuthenticated Then
                    HandledAuthenticationSucceeded = True
                    DialogResult = True
                ElseIf verifyResult IsNot Nothing AndAlso verifyResult.IsTwoFactorChallengeInvalidated Then
                    ResetChallengeState(GetInvalidatedChallengeMessage(verifyResult), True)
                Else
                    ShowError("Two-factor verification failed. Check the code and try again.")
                End If
            Catch ex As Exception
                ShowError("Two-factor verification failed. Check the code and try again.")
            Finally
                ' The code box is cleared after every attempt, so each retry needs a newly entered
                ' code.
                TwoFactorCodeBox.Text = String.Empty
                TwoFactorVerifyButton.IsEnabled = True
                TwoFactorVerifyButton.Content = "Verify"
            End Try
        End Sub

        ''' <summary>
        ''' Checks the first code from the new authenticator against the server's challenge.
        ''' </summary>
        Private Async Sub SetupVerifyButton_Click(sender As Object, e As RoutedEventArgs)
            If Not _challengeId.HasValue Then
                ResetChallengeState("Sign in to continue.")
                Return
            End If

            Dim code = SetupCodeBox.Text.Trim()
            If String.IsNullOrWhiteSpace(code) Then
                ShowError("Authenticator code is required.")
                Return
            End If

            SetupVerifyButton.IsEnabled = False
            SetupVerifyButton.Content = "Verifying..."
            Try
                Dim result = Await SetupCompleteHandler(_challengeId.Value, code)
                If result IsNot Nothing AndAlso result.IsAuthenticated Then
                    ' Not closed yet: the result is kept until the user has seen and confirmed the
                    ' recovery codes.
                    _pendingSetupResult = result
                    ShowSetupRecoveryCodes(result.RecoveryCodes)
                ElseIf result IsNot Nothing AndAlso result.IsTwoFactorChallengeInvalidated Then
                    ResetChallengeState(GetInvalidatedChallengeMessage(result), True)
                Else
                    ShowError("Two-factor setup could not be completed. Check the code and try again.")
                End If
            Catch ex As Exception
                ShowError("Two-factor setup could not be completed. Check the code and try again.")
            Finally
                SetupCodeBox.Text = String.Empty
                SetupVerifyButton.IsEnabled = True
                SetupVerifyButton.Content = "Verify setup"
            End Try
        End Sub

        ''' <summary>
        ''' Requires the saved checkbox, then hands the held setup result to the owner to finish
        ''' sign-in.
        ''' </summary>
        Private Async Sub ContinueAfterRecoveryCodesButton_Click(sender As Object, e As RoutedEventArgs)
            If Not SavedRecoveryCodesCheckBox.IsChecked.GetValueOrDefault(False) Then
                ShowError("Confirm that you have saved the recovery codes before continuing.")
                Return
            End If

            If FinalizeAuthenticatedLoginHandler Is Nothing OrElse _pendingSetupResult Is Nothing Then
                ShowError("Studio could not finish sign-in. Try signing in again.")
                Return
            End If

            ContinueAfterRecoveryCodesButton.IsEnabled = False
            Try
                If Await FinalizeAuthenticatedLoginHandler(_pendingSetupResult) Then
                    HandledAuthenticationSucceeded = True
                    ' The Finally block still re-enables the button before this return leaves the
                    ' method.
                    DialogResult = True
                    Return
                End If
            Catch ex As Exception
            Finally
                ContinueAfterRecoveryCodesButton.IsEnabled = True
            End Try

            ' Reached when the handler returns False or throws.
            ShowError("Studio could not finish sign-in. Try signing in again.")
        End Sub

    End Class
End Namespace
