' Asks the admin server for a remote view session on one device, waits until it is ready, then
' opens a TLS media socket to the device's helper and shows the desktop frames it streams. Once
' remote control is approved, it also forwards local mouse and keyboard input. The start flow runs
' on the UI thread through StartSessionAsync and WaitForSessionReadyAsync, then hands off to
' ReceiveFrames on a thread-pool task, which parses full frames, tile deltas and cursor updates.
' Frames reach the UI through the single _pendingFrame slot, which a 15 ms DispatcherTimer drains;
' each UI-updating helper called off the UI thread re-posts itself to the Dispatcher. Input and
' control messages share the media stream under _mediaWriteLock, and the receive loop's Finally
' picks the ending state from _terminalState and _expectedMediaStop. LoadAsync must resolve the
' target host first, because starting is refused without it.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell

    ''' <summary>
    ''' Owners call DisposeView to tear down the local timer, stream and input, and
    ''' StopIfActiveAsync to also end the session on the server. DisposeView alone does not contact
    ''' the server.
    ''' </summary>
    Public NotInheritable Class DeviceRemoteViewControl
        Inherits UserControl

        ''' <summary>
        ''' These values are written as an Int32 after the message timestamp, so they are the wire
        ''' codes the helper receives. Renumbering them changes the protocol.
        ''' </summary>
        Private Enum KeyboardInputAction As Integer
            KeyDown = 0
            KeyUp = 1
        End Enum

        ''' <summary>
        ''' Written the same way as the keyboard actions. Only MouseWheel uses the final delta
        ''' field; every other action sends 0 there.
        ''' </summary>
        Private Enum MouseInputAction As Integer
            MouseMove = 0
            LeftDown = 1
            LeftUp = 2
            RightDown = 3
            RightUp = 4
            MiddleDown = 5
            MiddleUp = 6
            MouseWheel = 7
        End Enum

        ''' <summary>
        ''' These are the stream settings passed in the session request: 5 frames per second, JPEG
        ''' quality 60 and a 75 percent scale.
        ''' </summary>
        Private Const DefaultFps As Integer = 5
        Private Const DefaultJpegQuality As Integer = 60
        Private Const DefaultScalePercent As Integer = 75
        ''' <summary>
        ''' Port 0 is sent in the session request. The real port comes back as ViewerPort and
        ''' replaces it before any connection is made.
        ''' </summary>
        Private Const DynamicRemoteViewPort As Integer = 0
        ''' <summary>
        ''' ConnectWithRetry keeps trying the helper socket for up to 45 s. The two 75 s limits
        ''' bound the polling loops that wait for session readiness and for control approval.
        ''' </summary>
        Private Const ConnectRetrySeconds As Integer = 45
        Private Const SessionReadyTimeoutSeconds As Integer = 75
        Private Const ControlReadyTimeoutSeconds As Integer = 75

        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _permissions As StudioPermissionService
        Private ReadOnly _deviceId As Guid
        Private ReadOnly _deviceName As String
        Private ReadOnly _parentCancellationToken As CancellationToken
        Private ReadOnly _statusText As New TextBlock()
        Private ReadOnly _targetText As New TextBlock()
        Private ReadOnly _settingsText As New TextBlock()
        Private ReadOnly _stateText As New TextBlock()
        Private ReadOnly _diagnosticsText As New TextBlock()
        Private ReadOnly _startButton As New Button()
        Private ReadOnly _requestControlButton As New Button()
        Private ReadOnly _stopButton As New Button()
        ''' <summary>
        ''' _image, _cursorCanvas and _overlayBorder are added to _viewport in that order, so the
        ''' overlay covers both the frame and the cursor.
        ''' </summary>
        Private ReadOnly _image As New Image()
        Private ReadOnly _viewport As New Grid()
        Private ReadOnly _cursorCanvas As New Canvas()
        Private ReadOnly _cursorShape As New Polygon()
        Private ReadOnly _overlayBorder As New Border()
        Private ReadOnly _overlayText As New TextBlock()
        Private ReadOnly _overlayProgress As New ProgressBar()
        ''' <summary>
        ''' Ticks every 15 ms on the UI thread and drains _pendingFrame. The constructor starts it
        ''' and only DisposeView stops it.
        ''' </summary>
        Private ReadOnly _renderTimer As New DispatcherTimer()

        ''' <summary>
        ''' LoadAsync resolves this from the device's machine name or a non link-local IP. Empty
        ''' means Start stays disabled and StartSessionAsync refuses to run.
        ''' </summary>
        Private _targetHost As String = String.Empty
        ''' <summary>
        ''' Guid.Empty means no session; StartSessionAsync, RequestControlAsync, CanRequestControl
        ''' and both polling loops read it that way. The token travels in the media handshake and in
        ''' the control-enable message.
        ''' </summary>
        Private _sessionId As Guid
        Private _sessionToken As String = String.Empty
        ''' <summary>
        ''' StartSessionAsync sets both when it launches the receive task, and CancelMedia tears
        ''' them down. Closing the client is what unblocks a socket read in progress.
        ''' </summary>
        Private _mediaCancellation As CancellationTokenSource
        Private _mediaClient As TcpClient
        ''' <summary>
        ''' The authenticated TLS stream, shared by the receive thread and by input writers on the
        ''' UI thread. It is assigned and cleared only under _mediaWriteLock, and Nothing means
        ''' input cannot be sent.
        ''' </summary>
        Private _mediaStream As Stream
        Private ReadOnly _mediaWriteLock As New Object()
        ''' <summary>
        ''' Single-slot mailbox between the receive thread and the render timer. The receiver swaps
        ''' in each new frame with Interlocked.Exchange and counts a drop if the previous frame was
        ''' never taken.
        ''' </summary>
        Private _pendingFrame As DecodedFrame
        ''' <summary>
        ''' The receive thread increments these counters with Interlocked, and the diagnostics line
        ''' shows them. ResetStreamState zeroes them at each start.
        ''' </summary>
        Private _framesReceived As Long
        Private _framesDisplayed As Long
        Private _droppedFrames As Long
        Private _fullFramesReceived As Long
        Private _deltaFramesReceived As Long
        Private _tilesReceived As Long
        Private _cursorUpdatesReceived As Long
        Private _bytesReceived As Long
        Private _lastFrameLatencyMs As Double
        Private _lastFrameWidth As Integer
        Private _lastFrameHeight As Integer
        ''' <summary>
        ''' The last cursor position from the helper, in frame pixels. PositionRemoteCursor needs it
        ''' together with _lastFrameWidth and _lastFrameHeight.
        ''' </summary>
        Private _lastCursor As CursorUpdate
        Private _startedUtc As DateTimeOffset = DateTimeOffset.UtcNow
        ''' <summary>
        ''' Re-entry guards for the async start and stop flows, which run on the UI thread from
        ''' button clicks.
        ''' </summary>
        Private _isStarting As Boolean
        Private _isStopping As Boolean
        ''' <summary>
        ''' Set before a deliberate stop so the receive loop's Finally reports Ended instead of
        ''' Interrupted. StartSessionAsync clears it just before launching a new receive task.
        ''' </summary>
        Private _expectedMediaStop As Boolean
        ''' <summary>
        ''' Non-empty once a Transition method has run. The receive loop's Finally then keeps that
        ''' state name and only appends the disconnect reason.
        ''' </summary>
        Private _terminalState As String = String.Empty
        ''' <summary>
        ''' _controlActive gates all input forwarding. _inputPaused suspends forwarding without
        ''' giving up control; F12 toggles it, and a failed write sets it.
        ''' </summary>
        Private _controlActive As Boolean
        Private _inputPaused As Boolean
        ''' <summary>
        ''' Holds 1 while a control request is in flight. It is an Integer so the receive thread can
        ''' read it with Interlocked.CompareExchange and avoid overwriting the ControlRequested
        ''' state with Active.
        ''' </summary>
        Private _controlRequestPending As Integer
        ''' <summary>
        ''' Virtual-key codes sent as KeyDown with no matching KeyUp yet. ReleaseRemotePressedKeys
        ''' sends a KeyUp for each, so the remote side does not keep keys held after control stops.
        ''' </summary>
        Private ReadOnly _remotePressedKeys As New HashSet(Of Integer)()

        ''' <summary>
        ''' Only adminConnection is required. Without a permissions service, CanRequestControl skips
        ''' the remote.control check. The UI is built before handlers are attached, and the render
        ''' timer starts at once but stays idle until a frame is pending.
        ''' </summary>
        Public Sub New(adminConnection As StudioAdminConnection, deviceId As Guid, deviceName As String,
                      parentCancellationToken As CancellationToken, Optional permissions As StudioPermissionService = Nothing)
            If adminConnection Is Nothing Then Throw New ArgumentNullException(NameOf(adminConnection))
            _adminConnection = adminConnection
            _permissions = permissions
            _deviceId = deviceId
            _deviceName = If(deviceName, String.Empty)
            _parentCancellationToken = parentCancellationToken

            BuildUi()

            AddHandler _startButton.Click, AddressOf StartButton_Click
            AddHandler _requestControlButton.Click, AddressOf RequestControlButton_Click
            AddHandler _stopButton.Click, AddressOf StopButton_Click
            AddHandler _renderTimer.Tick, AddressOf RenderLatestFrame
            ' The remote cursor is drawn in viewport coordinates, so a resize must recompute its
            ' position and scale.
            AddHandler _viewport.SizeChanged, Sub() PositionRemoteCursor()
            AddHandler _viewport.MouseDown, AddressOf Viewport_MouseDown
            AddHandler _viewport.MouseMove, AddressOf Viewport_MouseMove
            AddHandler _viewport.MouseLeftButtonDown, AddressOf Viewport_MouseLeftButtonDown
            AddHandler _viewport.MouseLeftButtonUp, AddressOf Viewport_MouseLeftButtonUp
            AddHandler _viewport.MouseRightButtonDown, AddressOf Viewport_MouseRightButtonDown
            AddHandler _viewport.MouseRightButtonUp, AddressOf Viewport_MouseRightButtonUp
            AddHandler _viewport.MouseWheel, AddressOf Viewport_MouseWheel
            AddHandler _viewport.PreviewKeyDown, AddressOf Viewport_PreviewKeyDown
            AddHandler _viewport.PreviewKeyUp, AddressOf Viewport_PreviewKeyUp

            _renderTimer.Interval = TimeSpan.FromMilliseconds(15)
            _renderTimer.Start()
            SetInitialState()
        End Sub

        ''' <summary>
        ''' Tears down only local state and does not tell the server to stop the session. Marking
        ''' the stop as expected before CancelMedia makes the receive loop's Finally end as Ended
        ''' rather than Interrupted.
        ''' </summary>
        Public Sub DisposeView()
            _renderTimer.Stop()
            _expectedMediaStop = True
            DisableLocalControlInput()
            CancelMedia()
            Interlocked.Exchange(_pendingFrame, Nothing)
            _image.Source = Nothing
        End Sub

        ''' <summary>
        ''' Builds three rows: a header with the status text and buttons, the viewport filling the
        ''' remaining height, and a footer with the state, diagnostics and a fixed limitations note.
        ''' </summary>
        Private Sub BuildUi()
            Dim layout As New Grid With {.Margin = New Thickness(18)}
            layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            layout.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
            layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

            Dim header As New Grid With {.Margin = New Thickness(0, 0, 0, 12)}
            header.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            header.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})

            Dim identity As New StackPanel()
            _statusText.Foreground = DynamicBrush("PrimaryTextBrush")
            _statusText.FontWeight = FontWeights.SemiBold
            _statusText.TextWrapping = TextWrapping.Wrap
            _targetText.Foreground = DynamicBrush("SecondaryTextBrush")
            _targetText.TextWrapping = TextWrapping.Wrap
            _settingsText.Foreground = DynamicBrush("SecondaryTextBrush")
            _settingsText.TextWrapping = TextWrapping.Wrap
            identity.Children.Add(_statusText)
            identity.Children.Add(_targetText)
            header.Children.Add(identity)

            Dim actions As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .VerticalAlignment = VerticalAlignment.Top
            }
            _startButton.Content = "Start View"
            _startButton.Width = 92
            _startButton.Margin = New Thickness(0, 0, 8, 0)
            _requestControlButton.Content = "Request Control"
            _requestControlButton.Width = 116
            _requestControlButton.Margin = New Thickness(0, 0, 8, 0)
            _stopButton.Content = "Stop"
            _stopButton.Width = 78
            actions.Children.Add(_startButton)
            actions.Children.Add(_requestControlButton)
            actions.Children.Add(_stopButton)
            Grid.SetColumn(actions, 1)
            header.Children.Add(actions)
            layout.Children.Add(header)

            ' Focusable lets the grid take keyboard focus so the PreviewKey handlers fire.
            ' ClipToBounds keeps the cursor shape from drawing outside the viewport.
            With _viewport
                .Background = Brushes.Black
                .ClipToBounds = True
                .Focusable = True
                _image.Stretch = Stretch.Uniform
                .Children.Add(_image)
                ' Not hit-testable, so mouse events over the drawn cursor still reach the viewport
                ' handlers.
                _cursorCanvas.IsHitTestVisible = False
                ' An arrow polygon with its tip at (0,0), so Canvas.SetLeft and SetTop place the
                ' tip exactly on the mapped cursor point.
                _cursorShape.Points = New PointCollection({
                    New Point(0, 0), New Point(0, 22), New Point(6, 17),
                    New Point(10, 27), New Point(14, 25), New Point(10, 15), New Point(18, 15)
                })
                _cursorShape.Fill = Brushes.White
                _cursorShape.Stroke = Brushes.Black
                _cursorShape.StrokeThickness = 1.25
                _cursorShape.Visibility = Visibility.Collapsed
                _cursorCanvas.Children.Add(_cursorShape)
                .Children.Add(_cursorCanvas)

                ' An alpha of 170 out of 255 darkens the frame behind status messages without
                ' fully hiding it.
                _overlayBorder.Background = New SolidColorBrush(Color.FromArgb(170, 0, 0, 0))
                _overlayText.Foreground = Brushes.White
                _overlayText.FontSize = 18
                _overlayText.FontWeight = FontWeights.SemiBold
                _overlayText.TextAlignment = TextAlignment.Center
                _overlayText.TextWrapping = TextWrapping.Wrap
                _overlayText.HorizontalAlignment = HorizontalAlignment.Center
                _overlayText.VerticalAlignment = VerticalAlignment.Center
                _overlayText.Margin = New Thickness(24)
                _overlayProgress.Width = 320
                _overlayProgress.Height = 10
                _overlayProgress.Minimum = 0
                _overlayProgress.Maximum = 100
                _overlayProgress.Visibility = Visibility.Collapsed
                Dim overlayContent As New StackPanel() With {
                    .HorizontalAlignment = HorizontalAlignment.Center,
                    .VerticalAlignment = VerticalAlignment.Center
                }
                overlayContent.Children.Add(_overlayText)
                overlayContent.Children.Add(_overlayProgress)
                _overlayBorder.Child = overlayContent
                .Children.Add(_overlayBorder)
                Grid.SetRow(_viewport, 1)
            End With
            layout.Children.Add(_viewport)

            Dim footer As New StackPanel() With {.Margin = New Thickness(0, 10, 0, 0)}
            _stateText.Foreground = DynamicBrush("PrimaryTextBrush")
            _stateText.TextWrapping = TextWrapping.Wrap
            _diagnosticsText.Foreground = DynamicBrush("SecondaryTextBrush")
            _diagnosticsText.TextWrapping = TextWrapping.Wrap
            Dim limitationText As New TextBlock With {
                .Text = "Secure desktop, UAC prompts, login screen, Ctrl+Alt+Del, clipboard, file transfer, audio and recording are not supported, but may be added in a future release.",
                .Foreground = DynamicBrush("SecondaryTextBrush"),
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 4, 0, 0)
            }
            footer.Children.Add(_stateText)
            footer.Children.Add(_diagnosticsText)
            footer.Children.Add(limitationText)
            Grid.SetRow(footer, 2)
            layout.Children.Add(footer)

            Content = layout
        End Sub

        ''' <summary>
        ''' All buttons start disabled. LoadAsync enables Start once a target host is known.
        ''' </summary>
        Private Sub SetInitialState()
            _statusText.Text = "Remote View loading..."
            _targetText.Text = String.Format("Target: {0}", If(Not String.IsNullOrWhiteSpace(_deviceName), _deviceName, _deviceId.ToString("D")))
            _stateText.Text = "State: Not started"
            _diagnosticsText.Text = "Diagnostics: waiting for stream."
            _overlayText.Text = "Remote View is not connected."
            _overlayBorder.Visibility = Visibility.Visible
            SetButtons(False, False)
        End Sub

        ''' <summary>
        ''' ControlDenied counts as ready because a denied control request leaves the view stream
        ''' running.
        ''' </summary>
        Private Shared Function IsReadyForViewer(state As RemoteViewSessionState) As Boolean
            Return state = RemoteViewSessionState.Active OrElse
                   state = RemoteViewSessionState.ControlDenied OrElse
                   state = RemoteViewSessionState.ControlActive
        End Function

        ''' <summary>
        ''' Sends the control-enable message on the media stream first, and marks control active
        ''' only if that write succeeds. On failure, input stays off and Request Control is
        ''' re-enabled only if CanRequestControl still passes.
        ''' </summary>
        Private Sub EnableLocalControlInput()
            Try
                WriteControlEnableMessage()
                _controlActive = True
                _inputPaused = False
                _requestControlButton.Content = "Control Active"
                SetButtons(False, True)
                SetState("ActiveControl", "Remote Control Active. Keyboard and mouse are being sent.")
                ' Input is forwarded only while the viewport has keyboard focus, so focus is taken
                ' here.
                _viewport.Focus()
            Catch ex As Exception
                _controlActive = False
                _inputPaused = True
                SetState("Active", String.Format("Remote Control was approved but input could not be enabled: {0}", ex.Message))
                _requestControlButton.Content = "Control Unavailable"
                SetButtons(False, True, CanRequestControl())
            End Try
        End Sub

        ''' <summary>
        ''' Waiting counts as terminal here, so the start flow reports it as a failure instead of
        ''' waiting longer.
        ''' </summary>
        Private Shared Function IsTerminalSessionState(state As RemoteViewSessionState) As Boolean
            Return state = RemoteViewSessionState.Ended OrElse
                   state = RemoteViewSessionState.Interrupted OrElse
                   state = RemoteViewSessionState.Blocked OrElse
                   state = RemoteViewSessionState.Rejected OrElse
                   state = RemoteViewSessionState.Waiting OrElse
                   state = RemoteViewSessionState.Declined OrElse
                   state = RemoteViewSessionState.TimedOut OrElse
                   state = RemoteViewSessionState.UnsupportedSecureDesktop
        End Function

        ''' <summary>
        ''' Uses the server's LastMessage when present, except for Declined and TimedOut, which
        ''' always get fixed short texts. A Nothing status gives a generic failure text.
        ''' </summary>
        Private Shared Function BuildSessionFailureMessage(status As RemoteViewSessionStatus) As String
            If status Is Nothing Then Return "Remote View failed."
            Select Case status.State
                Case RemoteViewSessionState.Declined
                    Return "User declined."
                Case RemoteViewSessionState.TimedOut
                    Return "Timed out."
                Case RemoteViewSessionState.Blocked
                    Return If(String.IsNullOrWhiteSpace(status.LastMessage), "Remote View was blocked by Server policy.", status.LastMessage)
                Case RemoteViewSessionState.Rejected
                    Return If(String.IsNullOrWhiteSpace(status.LastMessage), "You do not have permission to start Remote View.", status.LastMessage)
                Case RemoteViewSessionState.Waiting
                    Return If(String.IsNullOrWhiteSpace(status.LastMessage), "Remote View is waiting for the target Client.", status.LastMessage)
                Case Else
                    Return If(String.IsNullOrWhiteSpace(status.LastMessage), $"Remote View ended with state {status.State}.", status.LastMessage)
            End Select
        End Function

        ''' <summary>
        ''' Runs on the thread-pool task that StartSessionAsync starts. It connects, secures the
        ''' socket with TLS, exchanges the handshake, then reads messages until cancellation or end
        ''' of stream and hands each decoded frame to the render timer. backingBitmap lives across
        ''' loop iterations so tile deltas paint over the previous picture. However the loop ends,
        ''' Finally releases input, clears the shared stream, disposes the bitmap and picks the
        ''' final UI state.
        ''' </summary>
        Private Sub ReceiveFrames(host As String, port As Integer, mediaCertificateFingerprint As String, cancellationToken As CancellationToken)
            Dim failure As String = "viewer stopped"
            Dim backingBitmap As System.Drawing.Bitmap = Nothing
            Try
                UpdateStartupProgress(65, String.Format("Connecting to {0}...", GetTargetLabel()))
                Using client = ConnectWithRetry(host, port, cancellationToken)
                    ' Stored so CancelMedia can close it from the UI thread and break a read that
                    ' is blocked.
                    _mediaClient = client
                    UpdateStartupProgress(75, "Media socket connected. Securing stream...")
                    Using stream = client.GetStream()
                        Using secureStream = AuthenticateMediaStream(stream, host, mediaCertificateFingerprint)
                            ' Published under the write lock, so input writers on the UI thread
                            ' see either the fully authenticated stream or Nothing.
                            SyncLock _mediaWriteLock
                                _mediaStream = secureStream
                            End SyncLock
                            UpdateStartupProgress(78, "Secure media stream established. Sending handshake...")
                            WriteHandshake(secureStream)
                            Dim handshake = ReadHandshakeResponse(secureStream, cancellationToken)
                            ' TransitionFailed sets _terminalState, so the Finally below keeps the
                            ' Failed state and appends the reason.
                            If Not handshake.Accepted Then
                                failure = handshake.Message
                                TransitionFailed(handshake.Message)
                                Return
                            End If

                            SetState("Waiting for viewer", handshake.Message)
                            UpdateStartupProgress(85, "Handshake accepted. Waiting for first frame...")

                            While Not cancellationToken.IsCancellationRequested
                                Dim decoded = ReadFrameMessage(secureStream, backingBitmap, cancellationToken)
                                If decoded Is Nothing Then
                                    failure = "helper closed connection"
                                    Exit While
                                End If
                                ' ReadFrameMessage has already applied cursor messages, and they
                                ' carry no bitmap, so they are not counted as frames.
                                If decoded.IsCursorOnly Then Continue While

                                Dim count = Interlocked.Increment(_framesReceived)
                                If decoded.IsDelta Then
                                    Interlocked.Increment(_deltaFramesReceived)
                                    Interlocked.Add(_tilesReceived, decoded.TileCount)
                                Else
                                    Interlocked.Increment(_fullFramesReceived)
                                End If
                                Interlocked.Add(_bytesReceived, decoded.PayloadLength)
                                ' The frame's wall-clock age, measured from the helper's UTC
                                ' timestamp. It is clamped at zero because the clocks of the two
                                ' machines can differ and give a negative result.
                                _lastFrameLatencyMs = Math.Max(0, (DateTimeOffset.UtcNow - New DateTimeOffset(decoded.Header.UtcTicks, TimeSpan.Zero)).TotalMilliseconds)
                                ' While a control request is pending or control is active, that
                                ' flow owns the state line, so it is not reset to Active on every
                                ' frame.
                                If Not _controlActive AndAlso Interlocked.CompareExchange(_controlRequestPending, 0, 0) = 0 Then
                                    SetState("Active", "Remote View is active.")
                                End If
                                If count = 1 Then
                                    UpdateStartupProgress(95, "First frame received. Rendering...")
                                End If
                                ' If the render timer has not yet taken the previous frame, that
                                ' frame is replaced and counted as dropped, so only the newest
                                ' frame is ever shown.
                                If Interlocked.Exchange(_pendingFrame, decoded) IsNot Nothing Then
                                    Interlocked.Increment(_droppedFrames)
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As OperationCanceledException
                failure = "viewer stopped"
            Catch ex As Exception
                failure = $"{ex.GetType().Name}: {ex.Message}"
            Finally
                ' Runs on the receive thread. DisableLocalControlInput marshals its button change
                ' to the Dispatcher, and held keys are released while the stream may still be
                ' usable.
                DisableLocalControlInput()
                SyncLock _mediaWriteLock
                    _mediaStream = Nothing
                End SyncLock
                backingBitmap?.Dispose()
                ' An explicit Transition state takes priority, then a deliberate stop. Only
                ' otherwise is this an interruption, which also clears the session identity so
                ' Start can be used again.
                If Not String.IsNullOrWhiteSpace(_terminalState) Then
                    SetState(_terminalState, $"Disconnected: {failure}")
                ElseIf _expectedMediaStop Then
                    TransitionEnded("Remote View session ended.")
                Else
                    _sessionId = Guid.Empty
                    _sessionToken = String.Empty
                    TransitionInterrupted($"Remote View connection interrupted. {failure}")
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Pins the helper's certificate: the validation callback accepts the handshake only when
        ''' the presented certificate's fingerprint equals the one the server reported for this
        ''' session. sslPolicyErrors and the chain are not consulted. leaveInnerStreamOpen leaves
        ''' the NetworkStream to its own Using block in ReceiveFrames.
        ''' </summary>
        Private Function AuthenticateMediaStream(stream As NetworkStream, host As String,
                                                 expectedFingerprint As String) As SslStream
            Dim normalizedExpectedFingerprint = CertificateFingerprint.Normalize(expectedFingerprint)
            If String.IsNullOrWhiteSpace(normalizedExpectedFingerprint) Then
                Throw New InvalidOperationException("Remote View media certificate fingerprint is missing.")
            End If
            ' Captured by the callback so a failed handshake can be rethrown with the specific
            ' certificate reason instead of the generic TLS error.
            Dim exactCertificateError = String.Empty
            Dim tlsStream = New SslStream(
                stream,
                leaveInnerStreamOpen:=True,
                userCertificateValidationCallback:=Function(sender, certificate, chain, sslPolicyErrors)
                    If certificate Is Nothing Then
                        exactCertificateError = "Remote View media certificate is missing."
                        Return False
                    End If
                    Dim presentedFingerprint = CertificateFingerprint.FromCertificate(New X509Certificate2(certificate))
                    If CertificateFingerprint.EqualsFingerprint(normalizedExpectedFingerprint, presentedFingerprint) Then Return True
                    exactCertificateError = "Remote View media certificate fingerprint did not match the Server-authorised session fingerprint."
                    Return False
                End Function)
            Try
                ' TargetHost falls back to a fixed name when host is blank. Only TLS 1.2 and 1.3
                ' are offered.
                Dim options As New SslClientAuthenticationOptions With {
                    .TargetHost = If(String.IsNullOrWhiteSpace(host), "AlverixRemoteViewHelper", host),
                    .EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls13,
                    .CertificateRevocationCheckMode = CertificateRevocationPolicy.PinnedEphemeralCertificateRevocationMode
                }
                tlsStream.AuthenticateAsClient(options)
                Return tlsStream
            Catch ex As Exception
                ' Disposed here because the caller never receives the stream when authentication
                ' fails.
                tlsStream.Dispose()
                If Not String.IsNullOrWhiteSpace(exactCertificateError) Then
                    Throw New InvalidOperationException(exactCertificateError, ex)
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Retries the helper listener for up to 45 s, checking cancellation before each attempt.
        ''' Each failed attempt disposes its client and waits 250 ms; the Sleep blocks the receive
        ''' task's thread, not the UI thread. When the deadline passes, the last socket error is
        ''' included in the message.
        ''' </summary>
        Private Function ConnectWithRetry(host As String, port As Integer, cancellationToken As CancellationToken) As TcpClient
            Dim deadline = DateTimeOffset.UtcNow.AddSeconds(ConnectRetrySeconds)
            Dim lastError As Exception = Nothing
            Do While DateTimeOffset.UtcNow < deadline
                cancellationToken.ThrowIfCancellationRequested()
                Dim client As TcpClient = Nothing
                Try
                    client = New TcpClient() With {.NoDelay = True}
                    client.Connect(host, port)
                    Return client
                Catch ex As Exception
                    client?.Dispose()
                    lastError = ex
                    Thread.Sleep(250)
                End Try
            Loop
            Throw New InvalidOperationException(String.Format("Timed out waiting for helper listener at {0}:{1}. Last socket error: {2}", host, port, If(lastError Is Nothing, Nothing, lastError.Message)))
        End Function

        ''' <summary>
        ''' Handshake layout: magic bytes, Int32 version 1, the 16-byte session GUID, Int32 token
        ''' length, then the UTF-8 token, with integers written little-endian by BinaryWriter.
        ''' Tokens over 4096 bytes are refused before anything is sent.
        ''' </summary>
        Private Sub WriteHandshake(stream As Stream)
            Dim tokenBytes = Encoding.UTF8.GetBytes(_sessionToken)
            If tokenBytes.Length > 4096 Then Throw New InvalidOperationException("Remote View token is too large.")
            Using buffer As New MemoryStream(28 + tokenBytes.Length)
                ' leaveOpen is True so buffer.ToArray can run after the writer has been disposed
                ' and flushed.
                Using writer As New BinaryWriter(buffer, Encoding.ASCII, True)
                    writer.Write(RemoteViewMediaProtocol.HandshakeMagic)
                    writer.Write(1)
                    writer.Write(_sessionId.ToByteArray())
                    writer.Write(tokenBytes.Length)
                    writer.Write(tokenBytes)
                End Using
                Dim bytes = buffer.ToArray()
                stream.Write(bytes, 0, bytes.Length)
                stream.Flush()
            End Using
        End Sub

        ''' <summary>
        ''' Reads the fixed 24-byte response: 4 magic bytes, then Int32 version, accepted flag (1
        ''' means yes), frame width, frame height and message length. A short read means the helper
        ''' closed early. The message is capped at 8192 bytes. An accepted handshake with a blank
        ''' message gets a default naming the size, e.g. "Remote View handshake accepted.
        ''' 1920x1080."
        ''' </summary>
        Private Function ReadHandshakeResponse(stream As Stream, cancellationToken As CancellationToken) As HandshakeStatus
            Dim header = ReadExact(stream, 24, cancellationToken)
            If header.Length <> 24 Then Return New HandshakeStatus With {.Accepted = False, .Message = "Helper closed before handshake response."}
            Using buffer As New MemoryStream(header)
                Using reader As New BinaryReader(buffer, Encoding.ASCII)
                    If Not reader.ReadBytes(4).SequenceEqual(RemoteViewMediaProtocol.HandshakeResponseMagic) Then
                        Return New HandshakeStatus With {.Accepted = False, .Message = "Invalid helper handshake response."}
                    End If
                    If reader.ReadInt32() <> 1 Then Return New HandshakeStatus With {.Accepted = False, .Message = "Unsupported helper protocol version."}
                    Dim accepted = reader.ReadInt32() = 1
                    Dim frameWidth = reader.ReadInt32()
                    Dim frameHeight = reader.ReadInt32()
                    Dim messageLength = reader.ReadInt32()
                    If messageLength < 0 OrElse messageLength > 8192 Then Return New HandshakeStatus With {.Accepted = False, .Message = "Invalid helper handshake message length."}
                    Dim messageBytes = ReadExact(stream, messageLength, cancellationToken)
                    Dim message = Encoding.UTF8.GetString(messageBytes)
                    If accepted Then message = If(String.IsNullOrWhiteSpace(message), $"Remote View handshake accepted. {frameWidth}x{frameHeight}.", message)
                    Return New HandshakeStatus With {.Accepted = accepted, .Message = message}
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Reads a 4-byte magic and dispatches to a full frame, a tile delta or a cursor update. An
        ''' empty read at a message boundary means the helper closed cleanly and returns Nothing,
        ''' which ends the receive loop. An unknown magic throws, and the loop reports that as the
        ''' failure.
        ''' </summary>
        Private Function ReadFrameMessage(stream As Stream, ByRef backingBitmap As System.Drawing.Bitmap, cancellationToken As CancellationToken) As DecodedFrame
            Dim magic = ReadExact(stream, 4, cancellationToken)
            If magic.Length = 0 Then Return Nothing
            If magic.SequenceEqual(RemoteViewMediaProtocol.FrameMagic) Then Return ReadFullFrame(stream, magic, cancellationToken)
            If magic.SequenceEqual(RemoteViewMediaProtocol.TileDeltaMagic) Then Return ReadTileDeltaFrame(stream, magic, backingBitmap, cancellationToken)
            If magic.SequenceEqual(RemoteViewMediaProtocol.CursorMagic) Then
                ' A cursor message is 28 bytes in all: the magic plus 24 bytes holding the
                ' version, 8-byte ticks, X, Y and a visible flag. The bytes are reassembled so
                ' ParseCursorUpdate can check the magic again.
                Dim cursorHeader = ReadExact(stream, 24, cancellationToken)
                If cursorHeader.Length <> 24 Then Return Nothing
                Dim bytes(27) As Byte
                Buffer.BlockCopy(magic, 0, bytes, 0, 4)
                Buffer.BlockCopy(cursorHeader, 0, bytes, 4, cursorHeader.Length)
                Dim remoteCursor = ParseCursorUpdate(bytes)
                Interlocked.Increment(_cursorUpdatesReceived)
                Interlocked.Add(_bytesReceived, 28)
                UpdateRemoteCursor(remoteCursor)
                ' A placeholder frame flagged IsCursorOnly, which ReceiveFrames skips.
                Return New DecodedFrame(New FrameHeader(), 0, Nothing, 0, False, 0, True)
            End If
            Throw New InvalidOperationException("Unknown Remote View media message.")
        End Function

        ''' <summary>
        ''' The full frame header is 36 bytes: magic, then Int32 version, Int64 frame number, Int64
        ''' UTC ticks, and Int32 width, height and payload length. The payload is one encoded image,
        ''' decoded whole, and the decode time is measured for diagnostics.
        ''' </summary>
        Private Function ReadFullFrame(stream As Stream, magic As Byte(), cancellationToken As CancellationToken) As DecodedFrame
            Dim tail = ReadExact(stream, 32, cancellationToken)
            If tail.Length <> 32 Then Return Nothing
            Dim bytes(35) As Byte
            Buffer.BlockCopy(magic, 0, bytes, 0, 4)
            Buffer.BlockCopy(tail, 0, bytes, 4, tail.Length)
            Dim header = ParseFrameHeader(bytes)
            ValidateFrameHeader(header)
            ' ValidateFrameHeader has already checked PayloadLength to lie within 1 to 52,428,800
            ' bytes before this buffer is allocated.
            Dim payload = ReadExact(stream, header.PayloadLength, cancellationToken)
            Dim decodeTimer As Stopwatch = Stopwatch.StartNew()
            Dim bitmap = DecodeBitmap(payload)
            decodeTimer.Stop()
            Return New DecodedFrame(header, payload.Length, bitmap, decodeTimer.Elapsed.TotalMilliseconds, False, 0)
        End Function

        ''' <summary>
        ''' The tile delta header is 44 bytes: magic, version, frame number, ticks, width, height,
        ''' tile size, tile count and a payload length. Each tile is a 20-byte record followed by
        ''' its encoded image, drawn into backingBitmap at its position, so regions not sent keep
        ''' their previous pixels. The bitmap is recreated, and so starts blank, whenever the frame
        ''' size changes.
        ''' </summary>
        Private Function ReadTileDeltaFrame(stream As Stream, magic As Byte(), ByRef backingBitmap As System.Drawing.Bitmap, cancellationToken As CancellationToken) As DecodedFrame
            Dim tail = ReadExact(stream, 40, cancellationToken)
            If tail.Length <> 40 Then Return Nothing
            Dim bytes(43) As Byte
            Buffer.BlockCopy(magic, 0, bytes, 0, 4)
            Buffer.BlockCopy(tail, 0, bytes, 4, tail.Length)
            Dim header = ParseTileDeltaHeader(bytes)
            ValidateTileDeltaHeader(header)
            ' backingBitmap is ByRef so a replacement bitmap reaches ReceiveFrames, which owns it
            ' and disposes it in its Finally.
            If backingBitmap Is Nothing OrElse backingBitmap.Width <> header.Width OrElse backingBitmap.Height <> header.Height Then
                backingBitmap?.Dispose()
                backingBitmap = New System.Drawing.Bitmap(header.Width, header.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            End If

            Dim decodeTimer As Stopwatch = Stopwatch.StartNew()
            ' Counts the bytes consumed by this message, starting from the 44 header bytes. For
            ' example, two tiles with 3000- and 5000-byte payloads give 44 + 20 + 3000 + 20 + 5000
            ' = 8084.
            Dim readBytes = 44
            Using tileGraphics = System.Drawing.Graphics.FromImage(backingBitmap)
                For tileIndex = 0 To header.TileCount - 1
                    Dim recordBytes = ReadExact(stream, 20, cancellationToken)
                    readBytes += recordBytes.Length
                    Dim tile = ParseTileRecord(recordBytes)
                    ValidateTileRecord(tile, header.Width, header.Height)
                    Dim tilePayload = ReadExact(stream, tile.PayloadLength, cancellationToken)
                    readBytes += tilePayload.Length
                    Using tileStream As New MemoryStream(tilePayload)
                        Using tileImage = System.Drawing.Image.FromStream(tileStream)
                            ' Drawn with an explicit width and height, so the tile image is scaled
                            ' to the record's rectangle if its own size differs.
                            tileGraphics.DrawImage(tileImage, tile.X, tile.Y, tile.Width, tile.Height)
                        End Using
                    End Using
                Next
            End Using

            ' Converted to a frozen WPF image, so the UI shows a snapshot while the next delta
            ' keeps painting on backingBitmap.
            Dim bitmap = BitmapToSource(backingBitmap)
            decodeTimer.Stop()
            ' Repackaged as a FrameHeader whose PayloadLength is the total bytes read, so
            ' diagnostics treat both frame kinds alike.
            Dim updateHeader = New FrameHeader With {.FrameNumber = header.FrameNumber, .UtcTicks = header.UtcTicks, .Width = header.Width, .Height = header.Height, .PayloadLength = readBytes}
            Return New DecodedFrame(updateHeader, readBytes, bitmap, decodeTimer.Elapsed.TotalMilliseconds, True, header.TileCount)
        End Function

        ''' <summary>
        ''' OnLoad decodes the whole stream during EndInit, so the MemoryStream can be disposed on
        ''' return. Freeze lets a bitmap built on the receive thread be used by the UI thread.
        ''' </summary>
        Private Shared Function DecodeBitmap(payload As Byte()) As BitmapSource
            Using ms As New MemoryStream(payload)
                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = ms
                bitmap.EndInit()
                bitmap.Freeze()
                Return bitmap
            End Using
        End Function

        ''' <summary>
        ''' Round-trips through an in-memory BMP to turn the GDI+ bitmap into an independent, frozen
        ''' WPF image.
        ''' </summary>
        Private Shared Function BitmapToSource(bitmap As System.Drawing.Bitmap) As BitmapSource
            Using stream As New MemoryStream()
                bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp)
                stream.Position = 0
                Dim source As New BitmapImage()
                source.BeginInit()
                source.CacheOption = BitmapCacheOption.OnLoad
                source.StreamSource = stream
                source.EndInit()
                source.Freeze()
                Return source
            End Using
        End Function

        ''' <summary>
        ''' Loops because one stream read may return fewer bytes than asked. Returns an empty array
        ''' if the stream ends before any byte, a shortened array if it ends partway, and otherwise
        ''' exactly count bytes; callers compare the length to detect truncation. The token is
        ''' checked only between reads, so a blocked read ends only when the socket closes.
        ''' </summary>
        Private Shared Function ReadExact(stream As Stream, count As Integer, cancellationToken As CancellationToken) As Byte()
            Dim buffer = New Byte(count - 1) {}
            Dim offset = 0
            While offset < count
                cancellationToken.ThrowIfCancellationRequested()
                Dim read = stream.Read(buffer, offset, count - offset)
                If read = 0 Then
                    If offset = 0 Then Return Array.Empty(Of Byte)()
                    Array.Resize(buffer, offset)
                    Return buffer
                End If
                offset += read
            End While
            Return buffer
        End Function

        ''' <summary>
        ''' Runs on the UI thread every 15 ms and takes and clears the pending frame. The first
        ''' displayed frame finishes the progress, hides the overlay and enables Stop, plus Request
        ''' Control if allowed. Later frames re-enable a disabled Request Control once
        ''' CanRequestControl passes, which covers the start flow's SetButtons call running before
        ''' the receive task has set _mediaStream.
        ''' </summary>
        Private Sub RenderLatestFrame(sender As Object, e As EventArgs)
            Dim frame = Interlocked.Exchange(_pendingFrame, Nothing)
            If frame Is Nothing OrElse frame.Bitmap Is Nothing Then Return
            _image.Source = frame.Bitmap
            _lastFrameWidth = frame.Header.Width
            _lastFrameHeight = frame.Header.Height
            If Interlocked.Increment(_framesDisplayed) = 1 Then
                UpdateStartupProgress(100, "First frame displayed.")
                HideOverlay()
                PositionRemoteCursor()
                SetButtons(False, True, CanRequestControl())
            ElseIf Not _controlActive AndAlso
                   Not _requestControlButton.IsEnabled AndAlso
                   CanRequestControl() Then
                SetButtons(False, True, True)
            End If

            ' The rate is averaged over the whole session since ResetStreamState, and the 0.001 s
            ' floor avoids dividing by zero. For example, 1,280,000 bytes after 10 s gives
            ' 1,280,000 × 8 / 1024 / 10 = 1000 kbps.
            Dim elapsedSeconds = Math.Max(0.001, (DateTimeOffset.UtcNow - _startedUtc).TotalSeconds)
            _diagnosticsText.Text = String.Format(
                "Diagnostics: frame {0:N0}; {1}x{2}; received {3:N0}; displayed {4:N0}; dropped {5:N0}; full {6:N0}; delta {7:N0}; tiles {8:N0}; cursor {9:N0}; {10:N1} kbps; decode {11:N1} ms; latency {12:N0} ms.",
                frame.Header.FrameNumber,
                frame.Header.Width,
                frame.Header.Height,
                _framesReceived,
                _framesDisplayed,
                _droppedFrames,
                _fullFramesReceived,
                _deltaFramesReceived,
                _tilesReceived,
                _cursorUpdatesReceived,
                (_bytesReceived * 8.0 / 1024 / elapsedSeconds),
                frame.DecodeMs,
                _lastFrameLatencyMs)
        End Sub

        ''' <summary>
        ''' Runs on the UI thread at the start of each session, before the server request, so
        ''' counters, rate timing and any leftover frame or cursor state do not carry into the new
        ''' session.
        ''' </summary>
        Private Sub ResetStreamState()
            _startedUtc = DateTimeOffset.UtcNow
            _framesReceived = 0
            _framesDisplayed = 0
            _droppedFrames = 0
            _fullFramesReceived = 0
            _deltaFramesReceived = 0
            _tilesReceived = 0
            _cursorUpdatesReceived = 0
            _bytesReceived = 0
            _lastFrameLatencyMs = 0
            _lastFrameWidth = 0
            _lastFrameHeight = 0
            _lastCursor = Nothing
            _terminalState = String.Empty
            _controlActive = False
            _inputPaused = False
            Interlocked.Exchange(_pendingFrame, Nothing)
            _image.Source = Nothing
            _diagnosticsText.Text = "Diagnostics: waiting for stream."
            _requestControlButton.Content = "Request Control"
            HideRemoteCursor()
            ShowOverlay("Starting Remote View...", True, 0)
        End Sub

        ''' <summary>
        ''' Cancels the receive token and closes the socket; closing is needed because a read
        ''' blocked inside the TLS stream does not observe the token. Errors are swallowed so
        ''' teardown always completes. Finally clears the shared stream under the lock and drops the
        ''' references, so the next start creates fresh ones.
        ''' </summary>
        Private Sub CancelMedia()
            Try
                DisableLocalControlInput()
                _mediaCancellation?.Cancel()
                _mediaClient?.Close()
            Catch ex As Exception
            Finally
                SyncLock _mediaWriteLock
                    _mediaStream = Nothing
                End SyncLock
                _mediaCancellation?.Dispose()
                _mediaCancellation = Nothing
                _mediaClient = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Callable from any thread. Off the UI thread it re-posts itself with BeginInvoke and
        ''' returns at once, so the update happens later, in posting order.
        ''' </summary>
        Private Sub SetState(state As String, message As String)
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() SetState(state, message)))
                Return
            End If
            _stateText.Text = String.Format("State: {0}", If(String.IsNullOrWhiteSpace(state), "Unknown", state))
            _statusText.Text = If(message, String.Empty)
        End Sub

        ''' <summary>
        ''' _terminalState is set before marshalling, so the receive thread's Finally can see it
        ''' immediately. Start is re-enabled only when a target host is known.
        ''' </summary>
        Private Sub TransitionEnded(message As String)
            _terminalState = "Ended"
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() TransitionEnded(message)))
                Return
            End If

            SetState("Ended", message)
            HideRemoteCursor()
            ShowOverlay("Remote View session ended.")
            DisableLocalControlInput()
            SetButtons(Not String.IsNullOrWhiteSpace(_targetHost), False, False)
        End Sub

        ''' <summary>
        ''' Set by the receive loop's Finally for an unplanned drop, which has already cleared the
        ''' session identity.
        ''' </summary>
        Private Sub TransitionInterrupted(message As String)
            _terminalState = "Interrupted"
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() TransitionInterrupted(message)))
                Return
            End If

            SetState("Interrupted", message)
            HideRemoteCursor()
            ShowOverlay("Remote View interrupted.")
            DisableLocalControlInput()
            SetButtons(Not String.IsNullOrWhiteSpace(_targetHost), False, False)
        End Sub

        ''' <summary>
        ''' Also clears the session identity, so the _sessionId guard does not block a later Start.
        ''' </summary>
        Private Sub TransitionFailed(message As String)
            _terminalState = "Failed"
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() TransitionFailed(message)))
                Return
            End If

            ClearSessionIdentity()
            SetState("Failed", If(String.IsNullOrWhiteSpace(message), "Remote View failed.", message))
            HideRemoteCursor()
            ShowOverlay(If(String.IsNullOrWhiteSpace(message), "Remote View failed.", message))
            DisableLocalControlInput()
            SetButtons(Not String.IsNullOrWhiteSpace(_targetHost), False, False)
        End Sub

        Private Sub ClearSessionIdentity()
            _sessionId = Guid.Empty
            _sessionToken = String.Empty
        End Sub

        ''' <summary>
        ''' The progress value is clamped to 0 to 100. The bar shows only when requested, so a plain
        ''' message hides any stale bar.
        ''' </summary>
        Private Sub ShowOverlay(message As String, Optional showProgress As Boolean = False, Optional progressPercent As Integer = 0)
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() ShowOverlay(message, showProgress, progressPercent)))
                Return
            End If
            _overlayText.Text = If(message, String.Empty)
            _overlayProgress.Visibility = If(showProgress, Visibility.Visible, Visibility.Collapsed)
            _overlayProgress.Value = Math.Max(0, Math.Min(100, progressPercent))
            _overlayBorder.Visibility = Visibility.Visible
        End Sub

        Private Sub HideOverlay()
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(AddressOf HideOverlay))
                Return
            End If
            _overlayProgress.Visibility = Visibility.Collapsed
            _overlayBorder.Visibility = Visibility.Collapsed
        End Sub

        Private Sub UpdateStartupProgress(percent As Integer, message As String)
            ShowOverlay(message, True, percent)
        End Sub

        ''' <summary>
        ''' Called from the receive thread. The cursor is stored and positioned on the UI thread.
        ''' </summary>
        Private Sub UpdateRemoteCursor(remoteCursor As CursorUpdate)
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() UpdateRemoteCursor(remoteCursor)))
                Return
            End If
            _lastCursor = remoteCursor
            PositionRemoteCursor()
        End Sub

        ''' <summary>
        ''' Maps the cursor from frame pixels into the viewport, matching the Uniform stretch of
        ''' _image: one scale fits the whole frame, and the leftover space is split evenly as
        ''' letterbox offsets. For example, a 1920x1080 frame in a 1000x500 viewport gives scale
        ''' min(0.521, 0.463) = 0.463 and an 888.9x500 picture offset 55.6 px from the left, so
        ''' cursor (960,540) lands at (500,250). The arrow is scaled by the same factor.
        ''' </summary>
        Private Sub PositionRemoteCursor()
            If _lastCursor Is Nothing OrElse Not _lastCursor.Visible OrElse _lastFrameWidth < 1 OrElse _lastFrameHeight < 1 Then
                _cursorShape.Visibility = Visibility.Collapsed
                Return
            End If
            Dim viewportWidth = _viewport.ActualWidth
            Dim viewportHeight = _viewport.ActualHeight
            If viewportWidth <= 0 OrElse viewportHeight <= 0 Then
                _cursorShape.Visibility = Visibility.Collapsed
                Return
            End If

            Dim scale = Math.Min(viewportWidth / _lastFrameWidth, viewportHeight / _lastFrameHeight)
            Dim renderedWidth = _lastFrameWidth * scale
            Dim renderedHeight = _lastFrameHeight * scale
            Dim offsetX = (viewportWidth - renderedWidth) / 2.0
            Dim offsetY = (viewportHeight - renderedHeight) / 2.0
            Dim x = offsetX + _lastCursor.X * scale
            Dim y = offsetY + _lastCursor.Y * scale
            _cursorShape.RenderTransform = New ScaleTransform(scale, scale)
            Canvas.SetLeft(_cursorShape, x)
            Canvas.SetTop(_cursorShape, y)
            _cursorShape.Visibility = Visibility.Visible
        End Sub

        Private Sub HideRemoteCursor()
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(AddressOf HideRemoteCursor))
                Return
            End If
            _cursorShape.Visibility = Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' Same layout as the handshake but with a different magic: version 1, session GUID, token
        ''' length and token. Here the token must be 1 to 4096 bytes. The write goes through
        ''' WriteMediaInput, so it is serialised with input messages and throws if the stream is
        ''' gone.
        ''' </summary>
        Private Sub WriteControlEnableMessage()
            If _sessionId = Guid.Empty Then Throw New InvalidOperationException("Remote View session is not active.")
            Dim tokenBytes = Encoding.UTF8.GetBytes(_sessionToken)
            If tokenBytes.Length < 1 OrElse tokenBytes.Length > 4096 Then
                Throw New InvalidOperationException("Remote View token is invalid.")
            End If
            Using buffer As New MemoryStream(28 + tokenBytes.Length)
                Using writer As New BinaryWriter(buffer, Encoding.ASCII, True)
                    writer.Write(RemoteViewMediaProtocol.ControlEnableMagic)
                    writer.Write(1)
                    writer.Write(_sessionId.ToByteArray())
                    writer.Write(tokenBytes.Length)
                    writer.Write(tokenBytes)
                End Using
                WriteMediaInput(buffer.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Called from both threads. Releases any held remote keys first, while the stream may
        ''' still be open, then clears the control flags. The button text is left alone while it
        ''' reads "Requesting Control...", so a teardown during a pending request keeps that label.
        ''' </summary>
        Private Sub DisableLocalControlInput()
            ReleaseRemotePressedKeys()
            _controlActive = False
            _inputPaused = False
            If Dispatcher.CheckAccess() Then
                If Not String.Equals(CStr(_requestControlButton.Content), "Requesting Control...", StringComparison.OrdinalIgnoreCase) Then
                    _requestControlButton.Content = "Request Control"
                End If
            Else
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      If Not String.Equals(CStr(_requestControlButton.Content), "Requesting Control...", StringComparison.OrdinalIgnoreCase) Then
                                                          _requestControlButton.Content = "Request Control"
                                                      End If
                                                  End Sub))
            End If
        End Sub

        ''' <summary>
        ''' Takes focus on any button press so later key events reach the PreviewKey handlers.
        ''' </summary>
        Private Sub Viewport_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
            _viewport.Focus()
        End Sub

        Private Sub Viewport_MouseMove(sender As Object, e As Input.MouseEventArgs)
            SendMouseInput(MouseInputAction.MouseMove, e.GetPosition(_viewport), 0)
        End Sub

        ''' <summary>
        ''' Captures the mouse so the matching LeftUp arrives even if the button is released outside
        ''' the viewport. Events are marked handled only while control is active.
        ''' </summary>
        Private Sub Viewport_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            _viewport.Focus()
            _viewport.CaptureMouse()
            SendMouseInput(MouseInputAction.LeftDown, e.GetPosition(_viewport), 0)
            e.Handled = _controlActive
        End Sub

        Private Sub Viewport_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
            SendMouseInput(MouseInputAction.LeftUp, e.GetPosition(_viewport), 0)
            _viewport.ReleaseMouseCapture()
            e.Handled = _controlActive
        End Sub

        Private Sub Viewport_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            _viewport.Focus()
            SendMouseInput(MouseInputAction.RightDown, e.GetPosition(_viewport), 0)
            e.Handled = _controlActive
        End Sub

        Private Sub Viewport_MouseRightButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
            SendMouseInput(MouseInputAction.RightUp, e.GetPosition(_viewport), 0)
            e.Handled = _controlActive
        End Sub

        ''' <summary>
        ''' Passes e.Delta unchanged in the wheel field; other mouse actions send 0 there.
        ''' </summary>
        Private Sub Viewport_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
            SendMouseInput(MouseInputAction.MouseWheel, e.GetPosition(_viewport), e.Delta)
            e.Handled = _controlActive
        End Sub

        ''' <summary>
        ''' F12 is reserved locally and never forwarded. While control is active it toggles pausing
        ''' of input forwarding; without control it is simply swallowed.
        ''' </summary>
        Private Sub Viewport_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
            If e.Key = Input.Key.F12 Then
                If _controlActive Then
                    _inputPaused = Not _inputPaused
                    SetState("ActiveControl", If(_inputPaused, "Remote Control Active. Keyboard and mouse sending paused.", "Remote Control Active. Keyboard and mouse are being sent."))
                End If
                e.Handled = True
                Return
            End If

            SendKeyboardInput(KeyboardInputAction.KeyDown, e)
        End Sub

        ''' <summary>
        ''' The F12 release is swallowed too, so no unmatched KeyUp reaches the remote side.
        ''' </summary>
        Private Sub Viewport_PreviewKeyUp(sender As Object, e As Input.KeyEventArgs)
            If e.Key = Input.Key.F12 Then
                e.Handled = True
                Return
            End If

            SendKeyboardInput(KeyboardInputAction.KeyUp, e)
        End Sub

        ''' <summary>
        ''' Win32 MapVirtualKey. With map type 0 it turns a virtual-key code into a scan code, which
        ''' is sent alongside the virtual-key code.
        ''' </summary>
        <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
        Private Shared Function MapVirtualKey(code As UInteger, mapType As UInteger) As UInteger
        End Function

        ''' <summary>
        ''' Sends one message with 28 bytes after the magic: version 1, UTC ticks, action code,
        ''' frame X, frame Y and wheel delta. Nothing is sent without active, unpaused control,
        ''' keyboard focus and a known frame size, or when the pointer is over the letterbox. A
        ''' failed write pauses input but does not end control.
        ''' </summary>
        Private Sub SendMouseInput(action As MouseInputAction, position As Point, wheelDelta As Integer)
            If Not CanSendInput() OrElse _lastFrameWidth < 1 OrElse _lastFrameHeight < 1 Then Return

            Dim frameX As Integer
            Dim frameY As Integer
            If Not TryMapViewerPointToFrame(position, frameX, frameY) Then Return

            Try
                Using buffer As New MemoryStream(32)
                    Using writer As New BinaryWriter(buffer, Encoding.ASCII, True)
                        writer.Write(RemoteViewMediaProtocol.MouseInputMagic)
                        writer.Write(1)
                        writer.Write(DateTimeOffset.UtcNow.UtcTicks)
                        writer.Write(CInt(action))
                        writer.Write(frameX)
                        writer.Write(frameY)
                        writer.Write(wheelDelta)
                    End Using
                    WriteMediaInput(buffer.ToArray())
                End Using
            Catch ex As Exception
                _inputPaused = True
                SetState("ActiveControl", "Remote Control Active. Mouse sending paused.")
            End Try
        End Sub

        ''' <summary>
        ''' Swallows auto-repeat KeyDowns so the remote side sees one press per key. System and IME
        ''' keys are replaced by the key they stand for. Keys with no virtual-key code are left to
        ''' WPF, and blocked shortcuts are swallowed without being sent.
        ''' </summary>
        Private Sub SendKeyboardInput(action As KeyboardInputAction, e As Input.KeyEventArgs)
            If e Is Nothing OrElse Not CanSendInput() Then Return
            If action = KeyboardInputAction.KeyDown AndAlso e.IsRepeat Then
                e.Handled = True
                Return
            End If

            Dim key = e.Key
            If key = Input.Key.System Then
                key = e.SystemKey
            ElseIf key = Input.Key.ImeProcessed Then
                key = e.ImeProcessedKey
            End If

            Dim vk = Input.KeyInterop.VirtualKeyFromKey(key)
            If vk <= 0 Then Return

            If IsBlockedStudioKey(key) Then
                e.Handled = True
                Return
            End If

            Try
                Using buffer As New MemoryStream(32)
                    Using writer As New BinaryWriter(buffer, Encoding.ASCII, True)
                        writer.Write(RemoteViewMediaProtocol.KeyboardInputMagic)
                        writer.Write(1)
                        writer.Write(DateTimeOffset.UtcNow.UtcTicks)
                        writer.Write(CInt(action))
                        writer.Write(vk)
                        ' The fields after the magic are the version, ticks, action, virtual-key
                        ' code, scan code and a zero Int32.
                        writer.Write(CInt(MapVirtualKey(CUInt(vk), 0)))
                        writer.Write(0)
                    End Using
                    ' The write and the set update share one lock, so a concurrent
                    ' ReleaseRemotePressedKeys sees every key that was actually sent down.
                    SyncLock _remotePressedKeys
                        WriteMediaInput(buffer.ToArray())
                        If action = KeyboardInputAction.KeyDown Then
                            _remotePressedKeys.Add(vk)
                        Else
                            _remotePressedKeys.Remove(vk)
                        End If
                    End SyncLock
                    e.Handled = True
                End Using
            Catch ex As Exception
                _inputPaused = True
                ReleaseRemotePressedKeys()
                SetState("ActiveControl", "Remote Control Active. Keyboard sending paused.")
            End Try
        End Sub

        ''' <summary>
        ''' All four conditions must hold. Losing keyboard focus alone stops forwarding, so typing
        ''' in other windows is not sent.
        ''' </summary>
        Private Function CanSendInput() As Boolean
            Return _controlActive AndAlso
                   Not _inputPaused AndAlso
                   _mediaStream IsNot Nothing AndAlso
                   _viewport.IsKeyboardFocusWithin
        End Function

        ''' <summary>
        ''' The single write path to the media stream. The lock keeps messages from different
        ''' callers from interleaving on the TLS stream. It throws IOException when no stream is
        ''' connected, and input callers turn that into paused input.
        ''' </summary>
        Private Sub WriteMediaInput(bytes As Byte())
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return
            SyncLock _mediaWriteLock
                If _mediaStream Is Nothing Then Throw New IOException("Remote View media socket is not connected.")
                _mediaStream.Write(bytes, 0, bytes.Length)
                _mediaStream.Flush()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reports the Windows keys, Alt+Tab, Ctrl+Alt+Del and Ctrl+Shift+Esc as blocked. Modifiers
        ''' are read from the current keyboard state, not from the event.
        ''' </summary>
        Private Shared Function IsBlockedStudioKey(key As Input.Key) As Boolean
            If key = Input.Key.LWin OrElse key = Input.Key.RWin Then Return True
            If key = Input.Key.Tab AndAlso Input.Keyboard.Modifiers.HasFlag(Input.ModifierKeys.Alt) Then Return True
            If key = Input.Key.Delete AndAlso Input.Keyboard.Modifiers.HasFlag(Input.ModifierKeys.Control) AndAlso
               Input.Keyboard.Modifiers.HasFlag(Input.ModifierKeys.Alt) Then Return True
            If key = Input.Key.Escape AndAlso Input.Keyboard.Modifiers.HasFlag(Input.ModifierKeys.Control) AndAlso
               Input.Keyboard.Modifiers.HasFlag(Input.ModifierKeys.Shift) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Snapshots and clears the set under its lock, then sends a KeyUp for each code outside
        ''' that lock. Send errors are ignored per key because this runs during teardown, when the
        ''' stream may already be closed.
        ''' </summary>
        Private Sub ReleaseRemotePressedKeys()
            Dim keys As List(Of Integer)
            SyncLock _remotePressedKeys
                keys = _remotePressedKeys.ToList()
                _remotePressedKeys.Clear()
            End SyncLock
            If keys.Count = 0 Then Return
            For Each vk In keys
                Try
                    Using buffer As New MemoryStream(32)
                        Using writer As New BinaryWriter(buffer, Encoding.ASCII, True)
                            writer.Write(RemoteViewMediaProtocol.KeyboardInputMagic)
                            writer.Write(1)
                            writer.Write(DateTimeOffset.UtcNow.UtcTicks)
                            writer.Write(CInt(KeyboardInputAction.KeyUp))
                            writer.Write(vk)
                            writer.Write(CInt(MapVirtualKey(CUInt(vk), 0)))
                            writer.Write(0)
                        End Using
                        WriteMediaInput(buffer.ToArray())
                    End Using
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' The inverse of PositionRemoteCursor: it rejects points in the letterbox, then divides by
        ''' the scale and floors. With a 1920x1080 frame in a 1000x500 viewport, a click at
        ''' (500,250) gives ((500 − 55.6) / 0.463, 250 / 0.463) = (960, 540). The viewport size is
        ''' floored at 1 to avoid dividing by zero before layout.
        ''' </summary>
        Private Function TryMapViewerPointToFrame(position As Point, ByRef frameX As Integer, ByRef frameY As Integer) As Boolean
            Dim viewportWidth = Math.Max(1.0, _viewport.ActualWidth)
            Dim viewportHeight = Math.Max(1.0, _viewport.ActualHeight)
            Dim scale = Math.Min(viewportWidth / _lastFrameWidth, viewportHeight / _lastFrameHeight)
            Dim renderedWidth = _lastFrameWidth * scale
            Dim renderedHeight = _lastFrameHeight * scale
            Dim offsetX = (viewportWidth - renderedWidth) / 2.0
            Dim offsetY = (viewportHeight - renderedHeight) / 2.0
            If position.X < offsetX OrElse position.Y < offsetY OrElse position.X >= offsetX + renderedWidth OrElse position.Y >= offsetY + renderedHeight Then
                Return False
            End If
            frameX = CInt(Math.Floor((position.X - offsetX) / scale))
            frameY = CInt(Math.Floor((position.Y - offsetY) / scale))
            ' The final bounds check covers rounding at the right and bottom edges.
            Return frameX >= 0 AndAlso frameY >= 0 AndAlso frameX < _lastFrameWidth AndAlso frameY < _lastFrameHeight
        End Function

        ''' <summary>
        ''' Requires a session, a connected media stream and no active control. Without a
        ''' permissions service the request is allowed; otherwise the remote.control permission
        ''' decides.
        ''' </summary>
        Private Function CanRequestControl() As Boolean
            If _controlActive OrElse _sessionId = Guid.Empty OrElse _mediaStream Is Nothing Then
                Return False
            End If
            If _permissions Is Nothing Then Return True
            Return _permissions.HasPermission("remote.control")
        End Function

        ''' <summary>
        ''' canRequest defaults to False, so callers that omit it disable Request Control. While
        ''' control is active the label is forced to Control Active. Otherwise it is reset only when
        ''' the button is enabled, so failure labels such as Control Denied stay visible while it is
        ''' disabled.
        ''' </summary>
        Private Sub SetButtons(canStart As Boolean, canStop As Boolean, Optional canRequest As Boolean = False)
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() SetButtons(canStart, canStop, canRequest)))
                Return
            End If
            _startButton.IsEnabled = canStart
            _stopButton.IsEnabled = canStop
            _requestControlButton.IsEnabled = canRequest
            If _controlActive Then
                _requestControlButton.Content = "Control Active"
            ElseIf canRequest Then
                _requestControlButton.Content = "Request Control"
            End If
        End Sub

        ''' <summary>
        ''' Looks up the theme brush in application resources when called, falling back to black if
        ''' the key is missing or is not a Brush.
        ''' </summary>
        Private Shared Function DynamicBrush(resourceKey As String) As Brush
            Return If(TryCast(Application.Current.TryFindResource(resourceKey), Brush), Brushes.Black)
        End Function

        ''' <summary>
        ''' Prefers the device name, then the host, then the device GUID.
        ''' </summary>
        Private Function GetTargetLabel() As String
            If Not String.IsNullOrWhiteSpace(_deviceName) Then Return _deviceName
            If Not String.IsNullOrWhiteSpace(_targetHost) Then Return _targetHost
            Return _deviceId.ToString("D")
        End Function

        Private Shared Function GetRemoteViewTarget(device As DeviceDetailsDto) As String
            If device Is Nothing Then Return String.Empty
            If Not String.IsNullOrWhiteSpace(device.MachineName) Then
                Return device.MachineName.Trim()
            End If
            If Not String.IsNullOrWhiteSpace(device.IpAddress) AndAlso Not IsLinkLocalIpv4(device.IpAddress) Then
                Return device.IpAddress.Trim()
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Ignores the IP address, so a device known only by IP shows as Unknown.
        ''' </summary>
        Private Shared Function GetDisplayName(device As DeviceDetailsDto) As String
            If device Is Nothing Then Return "Unknown"
            If Not String.IsNullOrWhiteSpace(device.MachineName) Then
                Return device.MachineName
            End If
            Return "Unknown"
        End Function

        ''' <summary>
        ''' True only for a parseable IPv4 address whose first two bytes are 169 and 254. An IPv6
        ''' address has 16 bytes and returns False.
        ''' </summary>
        Private Shared Function IsLinkLocalIpv4(value As String) As Boolean
            Dim address As IPAddress = Nothing
            If Not IPAddress.TryParse(If(value, String.Empty).Trim(), address) Then Return False
            Dim bytes = address.GetAddressBytes()
            Return bytes.Length = 4 AndAlso
                   bytes(0) = 169 AndAlso
                   bytes(1) = 254
        End Function

        ''' <summary>
        ''' Skips the magic that ReadFrameMessage already matched and reads the fields little-endian
        ''' in header order. Only version 1 is accepted.
        ''' </summary>
        Private Shared Function ParseFrameHeader(bytes As Byte()) As FrameHeader
            Using stream As New MemoryStream(bytes)
                Using reader As New BinaryReader(stream, Encoding.ASCII)
                    reader.ReadBytes(4)
                    If reader.ReadInt32() <> 1 Then Throw New InvalidOperationException("Unsupported frame protocol version.")
                    Return New FrameHeader With {
                        .FrameNumber = reader.ReadInt64(),
                        .UtcTicks = reader.ReadInt64(),
                        .Width = reader.ReadInt32(),
                        .Height = reader.ReadInt32(),
                        .PayloadLength = reader.ReadInt32()
                    }
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Same pattern as ParseFrameHeader, adding tile size and tile count before the payload
        ''' length. Only version 1 is accepted.
        ''' </summary>
        Private Shared Function ParseTileDeltaHeader(bytes As Byte()) As TileDeltaHeader
            Using stream As New MemoryStream(bytes)
                Using reader As New BinaryReader(stream, Encoding.ASCII)
                    reader.ReadBytes(4)
                    If reader.ReadInt32() <> 1 Then Throw New InvalidOperationException("Unsupported tile protocol version.")
                    Return New TileDeltaHeader With {
                        .FrameNumber = reader.ReadInt64(),
                        .UtcTicks = reader.ReadInt64(),
                        .Width = reader.ReadInt32(),
                        .Height = reader.ReadInt32(),
                        .TileSize = reader.ReadInt32(),
                        .TileCount = reader.ReadInt32(),
                        .PayloadLength = reader.ReadInt32()
                    }
                End Using
            End Using
        End Function

        ''' <summary>
        ''' A tile record is 20 bytes: X, Y, width, height and payload length, all Int32.
        ''' </summary>
        Private Shared Function ParseTileRecord(bytes As Byte()) As TileRecord
            Using stream As New MemoryStream(bytes)
                Using reader As New BinaryReader(stream, Encoding.ASCII)
                    Return New TileRecord With {
                        .X = reader.ReadInt32(),
                        .Y = reader.ReadInt32(),
                        .Width = reader.ReadInt32(),
                        .Height = reader.ReadInt32(),
                        .PayloadLength = reader.ReadInt32()
                    }
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Visible is true only when the flag is exactly 1. Coordinates outside 0 to 16384 throw,
        ''' which ends the stream with that error.
        ''' </summary>
        Private Shared Function ParseCursorUpdate(bytes As Byte()) As CursorUpdate
            Using stream As New MemoryStream(bytes)
                Using reader As New BinaryReader(stream, Encoding.ASCII)
                    If Not reader.ReadBytes(4).SequenceEqual(RemoteViewMediaProtocol.CursorMagic) Then
                        Throw New InvalidOperationException("Invalid cursor update magic.")
                    End If
                    If reader.ReadInt32() <> 1 Then Throw New InvalidOperationException("Unsupported cursor protocol version.")
                    Dim parsed As New CursorUpdate With {
                        .UtcTicks = reader.ReadInt64(),
                        .X = reader.ReadInt32(),
                        .Y = reader.ReadInt32(),
                        .Visible = reader.ReadInt32() = 1
                    }
                    If parsed.X < 0 OrElse parsed.X > 16384 OrElse parsed.Y < 0 OrElse parsed.Y > 16384 Then
                        Throw New InvalidOperationException("Invalid cursor coordinates.")
                    End If
                    Return parsed
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Width and height must each be 1 to 16384, and the payload 1 to 52,428,800 bytes. These
        ''' checks run before the payload buffer is allocated.
        ''' </summary>
        Private Shared Sub ValidateFrameHeader(header As FrameHeader)
            If header.Width < 1 OrElse header.Height < 1 OrElse header.Width > 16384 OrElse header.Height > 16384 Then
                Throw New InvalidOperationException("Invalid Remote View frame dimensions.")
            End If
            If header.PayloadLength < 1 OrElse header.PayloadLength > 52428800 Then
                Throw New InvalidOperationException("Invalid Remote View frame payload length.")
            End If
        End Sub

        ''' <summary>
        ''' TileCount may be 0, giving a delta that repaints nothing. Counts above 4096 and tile
        ''' sizes outside 1 to 256 are rejected.
        ''' </summary>
        Private Shared Sub ValidateTileDeltaHeader(header As TileDeltaHeader)
            If header.Width < 1 OrElse header.Height < 1 OrElse header.Width > 16384 OrElse header.Height > 16384 Then
                Throw New InvalidOperationException("Invalid tile frame dimensions.")
            End If
            If header.TileSize < 1 OrElse header.TileSize > 256 Then
                Throw New InvalidOperationException("Invalid tile size.")
            End If
            If header.TileCount < 0 OrElse header.TileCount > 4096 Then
                Throw New InvalidOperationException("Invalid tile count.")
            End If
        End Sub

        ''' <summary>
        ''' Each tile must lie fully inside the frame. For example, X = 1900 and Width = 64 on a
        ''' 1920-wide frame gives 1964 &gt; 1920 and throws.
        ''' </summary>
        Private Shared Sub ValidateTileRecord(record As TileRecord, width As Integer, height As Integer)
            If record.X < 0 OrElse record.Y < 0 OrElse record.Width < 1 OrElse record.Height < 1 OrElse
               record.X + record.Width > width OrElse record.Y + record.Height > height Then
                Throw New InvalidOperationException("Invalid tile bounds.")
            End If
            If record.PayloadLength < 1 OrElse record.PayloadLength > 52428800 Then
                Throw New InvalidOperationException("Invalid tile payload length.")
            End If
        End Sub

        ''' <summary>
        ''' Also reused for tile deltas, where PayloadLength holds the total bytes read rather than
        ''' the header field.
        ''' </summary>
        Private Structure FrameHeader
            Public Property FrameNumber As Long
            Public Property UtcTicks As Long
            Public Property Width As Integer
            Public Property Height As Integer
            Public Property PayloadLength As Integer
        End Structure

        Private Structure TileDeltaHeader
            Public Property FrameNumber As Long
            Public Property UtcTicks As Long
            Public Property Width As Integer
            Public Property Height As Integer
            Public Property TileSize As Integer
            Public Property TileCount As Integer
            Public Property PayloadLength As Integer
        End Structure

        Private Structure TileRecord
            Public Property X As Integer
            Public Property Y As Integer
            Public Property Width As Integer
            Public Property Height As Integer
            Public Property PayloadLength As Integer
        End Structure

        Private NotInheritable Class CursorUpdate
            Public Property UtcTicks As Long
            Public Property X As Integer
            Public Property Y As Integer
            Public Property Visible As Boolean
        End Class

        Private NotInheritable Class HandshakeStatus
            Public Property Accepted As Boolean
            Public Property Message As String = String.Empty
        End Class

        ''' <summary>
        ''' What the receive thread hands to the render timer: the frozen bitmap, header data, bytes
        ''' received and decode time, plus flags for delta and cursor-only messages.
        ''' </summary>
        Private NotInheritable Class DecodedFrame
            Public Sub New(frameHeader As FrameHeader, payloadBytes As Integer, frameBitmap As BitmapSource, decodeMilliseconds As Double, deltaFrame As Boolean, tiles As Integer, Optional cursorOnly As Boolean = False)
                Me.Header = frameHeader
                Me.PayloadLength = payloadBytes
                Me.Bitmap = frameBitmap
                Me.DecodeMs = decodeMilliseconds
                Me.IsDelta = deltaFrame
                Me.TileCount = tiles
                Me.IsCursorOnly = cursorOnly
            End Sub

            Public ReadOnly Property Header As FrameHeader
            Public ReadOnly Property PayloadLength As Integer
            Public ReadOnly Property Bitmap As BitmapSource
            Public ReadOnly Property DecodeMs As Double
            Public ReadOnly Property IsDelta As Boolean
            Public ReadOnly Property TileCount As Integer
            Public ReadOnly Property IsCursorOnly As Boolean
        End Class

        ''' <summary>
        ''' Fetches the device, resolves _targetHost and fills in the target line; it sets controls
        ''' directly, so it must run on the UI thread. The ready text and Start button are set only
        ''' when no session exists, so a reload during a session does not re-enable Start.
        ''' Cancellation is rethrown, and other errors appear in the status text.
        ''' </summary>
        Public Async Function LoadAsync() As Task
            Try
                Dim response = Await _adminConnection.GetDeviceAsync(_deviceId, _parentCancellationToken)
                Dim device = response?.Device
                If device IsNot Nothing Then
                    _targetHost = GetRemoteViewTarget(device)
                    Dim state = If(String.IsNullOrWhiteSpace(device.State), device.Status, device.State)
                    _targetText.Text = String.Format("Target: {0} | State: {1}",
                                                    GetDisplayName(device),
                                                    If(String.IsNullOrWhiteSpace(state), "Unknown", state))
                End If
                If String.IsNullOrWhiteSpace(_targetHost) Then
                    _statusText.Text = "Remote View target is unavailable."
                    _overlayText.Text = "No usable device name or IP address was found for this device."
                    SetButtons(False, False)
                ElseIf _sessionId = Guid.Empty Then
                    _statusText.Text = "Remote View ready."
                    _overlayText.Text = "Click Start View to view the user's visible desktop."
                    SetButtons(True, False)
                End If
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                _statusText.Text = $"Remote View target could not be loaded: {ex.Message}"
                _overlayText.Text = "Remote View target could not be loaded."
                SetButtons(False, False)
            End Try
        End Function

        ''' <summary>
        ''' Does nothing when there is neither a session id nor a receive task. Otherwise it runs
        ''' the full stop, including the server call.
        ''' </summary>
        Public Async Function StopIfActiveAsync(reason As String) As Task
            If _sessionId = Guid.Empty AndAlso _mediaCancellation Is Nothing Then Return
            Await StopSessionAsync(reason)
        End Function

        ''' <summary>
        ''' Async Sub click handlers. StartSessionAsync, StopSessionAsync and RequestControlAsync
        ''' each catch their own exceptions.
        ''' </summary>
        Private Async Sub StartButton_Click(sender As Object, e As RoutedEventArgs)
            Await StartSessionAsync()
        End Sub

        Private Async Sub StopButton_Click(sender As Object, e As RoutedEventArgs)
            Await StopSessionAsync("stopped from Device Window Remote View page")
        End Sub

        Private Async Sub RequestControlButton_Click(sender As Object, e As RoutedEventArgs)
            Await RequestControlAsync()
        End Sub

        ''' <summary>
        ''' UI-thread start flow: a reason prompt, a server session request in view-only tile-delta
        ''' mode, polling until ready, then a hand-off to ReceiveFrames. Each failed check clears
        ''' the session identity and fails the view, so Start can be tried again. Progress goes
        ''' through 10, 25, 35 while polling, and 55; the receive task continues from 65.
        ''' </summary>
        Private Async Function StartSessionAsync() As Task
            ' Refuses a second start while one is running or a session already exists.
            If _isStarting OrElse _sessionId <> Guid.Empty Then Return
            If String.IsNullOrWhiteSpace(_targetHost) Then
                _statusText.Text = "Remote View target is unavailable."
                Return
            End If
            _isStarting = True
            Try
                Dim prompt = Await StudioReasonPromptService.EnsureReasonAsync(
                    Window.GetWindow(Me),
                    _adminConnection,
                    "remote.view.start",
                    "Start Remote View",
                    If(Not String.IsNullOrWhiteSpace(_deviceName), _deviceName, _deviceId.ToString("D")),
                    _parentCancellationToken)
                ' A Nothing prompt is not treated as cancelled; the request proceeds with an empty
                ' reason.
                If prompt IsNot Nothing AndAlso prompt.Cancelled Then
                    SetState("Not started", "Remote View start cancelled.")
                    SetButtons(True, False)
                    Return
                End If

                ResetStreamState()
                SetButtons(False, False)
                SetState("Starting", "Requesting Server-authorised ViewOnly Remote View session...")
                UpdateStartupProgress(10, "Requesting Remote View session...")
                Dim targetPort As Integer = DynamicRemoteViewPort
                Dim sessionResponse = Await _adminConnection.RequestRemoteViewSessionAsync(
                    _deviceId,
                    _deviceName,
                    _targetHost,
                    targetPort,
                    DefaultFps,
                    DefaultJpegQuality,
                    DefaultScalePercent,
                    RemoteViewFrameMode.TileDelta,
                    RemoteViewMode.ViewOnly,
                    False,
                    RemoteViewMonitorMode.P1,
                    CType(Nothing, Integer?),
                    _parentCancellationToken,
                    If(prompt Is Nothing, String.Empty, prompt.Reason))
                ' The session must come back with success, a status and a non-empty id before any
                ' state is kept.
                If sessionResponse Is Nothing OrElse Not sessionResponse.Success OrElse sessionResponse.Status Is Nothing OrElse sessionResponse.Status.SessionId = Guid.Empty Then
                    TransitionFailed(If(String.IsNullOrWhiteSpace(sessionResponse?.Message), "Remote View session request failed.", sessionResponse.Message))
                    Return
                End If
                ' An early ViewerPort is kept here, but the value reported once the session is
                ' ready replaces it and must be positive.
                If sessionResponse.Status.ViewerPort.HasValue Then targetPort = sessionResponse.Status.ViewerPort.Value
                _sessionId = sessionResponse.Status.SessionId
                _sessionToken = If(sessionResponse.SessionToken, String.Empty)
                If String.IsNullOrWhiteSpace(_sessionToken) Then
                    ClearSessionIdentity()
                    TransitionFailed("Server created a Remote View session but did not return a viewer token.")
                    Return
                End If
                UpdateStartupProgress(25, "Waiting for target readiness...")
                ' Returns Nothing only when the session id was cleared during polling, e.g. by a
                ' stop. Reaching the deadline yields a TimedOut status instead.
                Dim status = Await WaitForSessionReadyAsync(sessionResponse.Status, _parentCancellationToken)
                If status Is Nothing Then
                    ClearSessionIdentity()
                    TransitionFailed("Remote View approval was not accepted before the timeout.")
                    Return
                End If
                If IsTerminalSessionState(status.State) Then
                    ClearSessionIdentity()
                    TransitionFailed(BuildSessionFailureMessage(status))
                    Return
                End If
                If status.ViewerPort.HasValue AndAlso status.ViewerPort.Value > 0 Then
                    targetPort = status.ViewerPort.Value
                Else
                    ClearSessionIdentity()
                    TransitionFailed("Remote View helper did not report a media port.")
                    Return
                End If
                ' The fingerprint is required because AuthenticateMediaStream pins the helper
                ' certificate to it.
                Dim targetFingerprint = CertificateFingerprint.Normalize(status.MediaCertificateFingerprint)
                If String.IsNullOrWhiteSpace(targetFingerprint) Then
                    ClearSessionIdentity()
                    TransitionFailed("Remote View helper did not report a media TLS certificate fingerprint.")
                    Return
                End If

                Dim targetLabel = GetTargetLabel()
                SetState(status.State.ToString(), $"Connecting to {targetLabel}.")
                UpdateStartupProgress(55, $"Connecting to {targetLabel}...")
                ' Cleared so an unplanned drop of this new stream reports Interrupted.
                _expectedMediaStop = False
                ' Linked to the parent token so cancelling it also stops the receive task.
                ' CancelMedia cancels it for a local stop.
                _mediaCancellation = CancellationTokenSource.CreateLinkedTokenSource(_parentCancellationToken)
                ' Not awaited: the receive loop runs for the life of the session and reports back
                ' through the Dispatcher-marshalled helpers.
                Task.Run(Sub() ReceiveFrames(_targetHost, targetPort, targetFingerprint, _mediaCancellation.Token))
                SetButtons(False, True, CanRequestControl())
            Catch ex As OperationCanceledException
                ' A cancelled start ends the view instead of failing it.
                TransitionEnded("Remote View start cancelled.")
            Catch ex As Exception
                TransitionFailed($"Remote View start failed: {ex.Message}")
            Finally
                _isStarting = False
            End Try
        End Function

        ''' <summary>
        ''' Polls the server every 500 ms for up to 75 s. It returns a terminal status at once, or a
        ''' ready status with a positive viewer port; until then it shows whether user consent or
        ''' the device itself is being awaited. It returns Nothing if the session id is cleared
        ''' meanwhile, and a synthesised TimedOut status at the deadline. A poll that returns no
        ''' status keeps the previous one.
        ''' </summary>
        Private Async Function WaitForSessionReadyAsync(initialStatus As RemoteViewSessionStatus, cancellationToken As CancellationToken) As Task(Of RemoteViewSessionStatus)
            Dim status = initialStatus
            Dim deadline As DateTimeOffset = DateTimeOffset.UtcNow.AddSeconds(SessionReadyTimeoutSeconds)
            Do While DateTimeOffset.UtcNow < deadline
                cancellationToken.ThrowIfCancellationRequested()
                If status IsNot Nothing Then
                    If IsTerminalSessionState(status.State) Then Return status
                    If IsReadyForViewer(status.State) AndAlso status.ViewerPort.HasValue AndAlso status.ViewerPort.Value > 0 Then Return status
                    If status.ConsentMode = RemoteViewConsentMode.UserRequired Then
                        SetState(status.State.ToString(), "Waiting for the user to approve Remote View on the target device...")
                        UpdateStartupProgress(35, "Waiting for the user to approve Remote View...")
                    Else
                        SetState(status.State.ToString(), "Waiting for the target device to start Remote View...")
                        UpdateStartupProgress(35, "Waiting for the target device to start Remote View...")
                    End If
                End If
                Await Task.Delay(500, cancellationToken)
                ' Checked after each delay so a stop that cleared the id ends the wait instead of
                ' polling a dead session.
                If _sessionId = Guid.Empty Then Return Nothing
                Dim response = Await _adminConnection.GetRemoteViewSessionAsync(_sessionId, cancellationToken)
                If response IsNot Nothing AndAlso response.Status IsNot Nothing Then status = response.Status
            Loop
            Return New RemoteViewSessionStatus() With {
                .SessionId = If(status Is Nothing, _sessionId, status.SessionId),
                .State = RemoteViewSessionState.TimedOut,
                .ConsentMode = If(status Is Nothing, RemoteViewConsentMode.UserRequired, status.ConsentMode),
                .LastMessage = "Remote View approval was not accepted before the timeout."
            }
        End Function

        ''' <summary>
        ''' UI-thread control flow: a permission check, a reason prompt, a server request, polling
        ''' until the request is decided, then either enabling input or showing why not.
        ''' _controlRequestPending is 1 from the server request until polling ends, so the receive
        ''' loop leaves the state text alone. Every path re-evaluates Request Control through
        ''' CanRequestControl.
        ''' </summary>
        Private Async Function RequestControlAsync() As Task
            If _sessionId = Guid.Empty OrElse _controlActive Then Return
            If Not CanRequestControl() Then
                SetState("Active", "Control unavailable. You do not have the remote.control permission.")
                Return
            End If
            Try
                ' Set before SetButtons so the disabled button shows progress and
                ' DisableLocalControlInput leaves the label alone.
                _requestControlButton.Content = "Requesting Control..."
                SetButtons(False, True, False)
                Dim prompt = Await StudioReasonPromptService.EnsureReasonAsync(
                    Window.GetWindow(Me),
                    _adminConnection,
                    "remote.control.requested",
                    "Request Remote Control",
                    GetTargetLabel(),
                    _parentCancellationToken)
                If prompt IsNot Nothing AndAlso prompt.Cancelled Then
                    SetState("Active", "Remote Control request cancelled.")
                    _requestControlButton.Content = "Request Control"
                    SetButtons(False, True, CanRequestControl())
                    Return
                End If

                Interlocked.Exchange(_controlRequestPending, 1)
                SetState("ControlRequested", "Requesting Remote Control...")
                Dim response = Await _adminConnection.RequestRemoteViewControlAsync(_sessionId, If(prompt Is Nothing, String.Empty, prompt.Reason), _parentCancellationToken)
                If response Is Nothing OrElse Not response.Success OrElse response.Status Is Nothing Then
                    Dim message = If(String.IsNullOrWhiteSpace(response?.Message), "Remote Control request failed.", response.Message)
                    Interlocked.Exchange(_controlRequestPending, 0)
                    SetState("Active", message)
                    _requestControlButton.Content = "Control Unavailable"
                    SetButtons(False, True, CanRequestControl())
                    Return
                End If

                ' Nothing here means the session id was cleared while waiting.
                Dim status = Await WaitForControlReadyAsync(response.Status, _parentCancellationToken)
                Interlocked.Exchange(_controlRequestPending, 0)
                If status Is Nothing Then
                    SetState("Active", "Remote Control was not approved before the timeout.")
                    _requestControlButton.Content = "Control Denied"
                    SetButtons(False, True, CanRequestControl())
                    Return
                End If

                ' Only ControlActive turns input on. Every other outcome keeps the view running,
                ' with a state message and button label that match the reason.
                Select Case status.State
                    Case RemoteViewSessionState.ControlActive
                        EnableLocalControlInput()
                    Case RemoteViewSessionState.ControlDenied
                        SetState("Active", If(String.IsNullOrWhiteSpace(status.LastMessage), "Remote Control was not enabled. Remote View remains active.", status.LastMessage))
                        _requestControlButton.Content = "Request Control"
                        SetButtons(False, True, CanRequestControl())
                    Case RemoteViewSessionState.Declined
                        SetState("Active", "Remote Control approval was declined on the target device.")
                        _requestControlButton.Content = "Control Denied"
                        SetButtons(False, True, CanRequestControl())
                    Case RemoteViewSessionState.TimedOut
                        SetState("Active", "Remote Control approval was not accepted before the timeout.")
                        _requestControlButton.Content = "Control Denied"
                        SetButtons(False, True, CanRequestControl())
                    Case RemoteViewSessionState.Rejected, RemoteViewSessionState.Blocked
                        SetState("Active", If(String.IsNullOrWhiteSpace(status.LastMessage), "Remote Control is not available.", status.LastMessage))
                        _requestControlButton.Content = "Control Unavailable"
                        SetButtons(False, True, CanRequestControl())
                    Case Else
                        SetState(status.State.ToString(), If(String.IsNullOrWhiteSpace(status.LastMessage), $"Remote Control ended with state {status.State}.", status.LastMessage))
                        _requestControlButton.Content = "Request Control"
                        SetButtons(False, True, CanRequestControl())
                End Select
            Catch ex As OperationCanceledException
                Interlocked.Exchange(_controlRequestPending, 0)
                SetState("Active", "Remote Control request cancelled.")
            Catch ex As Exception
                Interlocked.Exchange(_controlRequestPending, 0)
                SetState("Active", $"Remote Control request failed: {ex.Message}")
                _requestControlButton.Content = "Control Unavailable"
                SetButtons(False, True, CanRequestControl())
            End Try
        End Function

        ''' <summary>
        ''' Polls every 500 ms for up to 75 s. ControlActive and the listed end states return at
        ''' once. ControlDenied returns only if its message mentions denied, timeout or timed out; a
        ''' ControlDenied status without such a message is treated as still pending and polling
        ''' continues. Reaching the deadline yields a synthesised TimedOut status.
        ''' </summary>
        Private Async Function WaitForControlReadyAsync(initialStatus As RemoteViewSessionStatus, cancellationToken As CancellationToken) As Task(Of RemoteViewSessionStatus)
            Dim status = initialStatus
            Dim deadline As DateTimeOffset = DateTimeOffset.UtcNow.AddSeconds(ControlReadyTimeoutSeconds)
            Do While DateTimeOffset.UtcNow < deadline
                cancellationToken.ThrowIfCancellationRequested()
                If status IsNot Nothing Then
                    If status.State = RemoteViewSessionState.ControlActive OrElse
                       status.State = RemoteViewSessionState.Declined OrElse
                       status.State = RemoteViewSessionState.TimedOut OrElse
                       status.State = RemoteViewSessionState.Blocked OrElse
                       status.State = RemoteViewSessionState.Rejected OrElse
                       status.State = RemoteViewSessionState.Interrupted OrElse
                       status.State = RemoteViewSessionState.UnsupportedSecureDesktop OrElse
                       status.State = RemoteViewSessionState.Ended Then
                        Return status
                    End If
                    If status.State = RemoteViewSessionState.ControlDenied AndAlso
                       Not String.IsNullOrWhiteSpace(status.LastMessage) AndAlso
                       (status.LastMessage.IndexOf("denied", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        status.LastMessage.IndexOf("timeout", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        status.LastMessage.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) >= 0) Then
                        Return status
                    End If
                    SetState(status.State.ToString(), "Waiting for Remote Control approval...")
                End If
                Await Task.Delay(500, cancellationToken)
                If _sessionId = Guid.Empty Then Return Nothing
                Dim response = Await _adminConnection.GetRemoteViewSessionAsync(_sessionId, cancellationToken)
                If response IsNot Nothing AndAlso response.Status IsNot Nothing Then
                    status = response.Status
                End If
            Loop
            Return New RemoteViewSessionStatus() With {
                .SessionId = If(status Is Nothing, _sessionId, status.SessionId),
                .State = RemoteViewSessionState.TimedOut,
                .LastMessage = "Remote Control approval was not accepted before the timeout."
            }
        End Function

        ''' <summary>
        ''' Guarded against re-entry. Marks the stop as expected and tears down the media first, so
        ''' the receive loop ends as Ended, then asks the server to end the session if still
        ''' authenticated. The server call uses CancellationToken.None, so it is not abandoned if
        ''' the parent token is cancelled. Finally clears the session identity whatever the server
        ''' returns and re-enables Start when a target exists.
        ''' </summary>
        Private Async Function StopSessionAsync(reason As String) As Task
            If _isStopping Then Return
            _isStopping = True
            Try
                _expectedMediaStop = True
                DisableLocalControlInput()
                CancelMedia()
                If _sessionId <> Guid.Empty AndAlso _adminConnection.IsAuthenticated Then
                    Await _adminConnection.StopRemoteViewSessionAsync(_sessionId, reason, CancellationToken.None)
                End If
                TransitionEnded("Remote View session ended.")
            Catch ex As Exception
                TransitionEnded($"Remote View stopped. Server stop returned: {ex.Message}")
            Finally
                _sessionId = Guid.Empty
                _sessionToken = String.Empty
                _isStopping = False
                SetButtons(Not String.IsNullOrWhiteSpace(_targetHost), False)
            End Try
        End Function

    End Class
End Namespace
