' Hosts one embedded Remote Desktop ActiveX control on the device page, moves that same control
' between the page's WindowsFormsHost and a borderless maximized owned window for fullscreen, and
' keeps the remote desktop size in device pixels matched to whichever surface currently shows it.
' The control's StatusChanged events and the flags _remoteDesktopConnected,
' _remoteDesktopConnecting and _remoteDesktopLoaded drive the status texts and the Connect,
' Disconnect and Fullscreen buttons. EnsureRemoteDesktopHost must create the control before
' fullscreen, resize or disconnect can do anything. The file also shows the device's RDP port
' override and agent policy override behind permission checks. It builds the services list as a
' full snapshot in _allServiceRows, filtered into _serviceRows by status and search text, and
' keeps the selected service by name across refreshes.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Threading
Imports QRCoder
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Common
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Controls.Admin
Imports Alverix.Studio.ProtocolClient
Imports Alverix.Common
Imports Microsoft.Win32

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Fullscreen needs both a live connection and an existing control. A second request while the
    ''' fullscreen window is open only brings that window forward, so there is never more than one
    ''' fullscreen window.
    ''' </summary>
    Private Sub ShowRemoteDesktopFullscreen()
        If Not _remoteDesktopConnected OrElse _remoteDesktopHost Is Nothing Then
            RemoteDesktopStatusText.Text = "Fullscreen is available after Remote Desktop connects."
            Return
        End If

        If Not _remoteDesktopFullscreenWindow Is Nothing Then
            _remoteDesktopFullscreenWindow.Activate()
            Return
        End If

        Try
            ' The one RDP control instance is reparented rather than recreated, so it is detached
            ' from the page host first and the empty page host is hidden while fullscreen is
            ' shown.
            RemoteDesktopWindowsFormsHost.Child = Nothing
            RemoteDesktopWindowsFormsHost.Visibility = Visibility.Hidden

            ' Two rows: an auto-height toolbar with the title and the exit button, and a star row
            ' where the control fills all remaining space.
            Dim fullscreenPanel As New Grid()
            fullscreenPanel.Background = TryGetBrushResource("PanelBackgroundBrush")
            fullscreenPanel.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            fullscreenPanel.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

            Dim toolbar As New Border() With {
                .Background = TryGetBrushResource("PanelAltBackgroundBrush"),
                .BorderBrush = TryGetBrushResource("BorderBrush"),
                .BorderThickness = New Thickness(0, 0, 0, 1),
                .Padding = New Thickness(10)}

            Dim toolbarGrid As New Grid()
            toolbarGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            toolbarGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

            Dim titleText As New TextBlock() With {
                .Text = $"Remote Desktop: {_remoteDesktopTarget}",
                .Foreground = TryGetBrushResource("PrimaryTextBrush"),
                .FontWeight = FontWeights.SemiBold,
                .VerticalAlignment = VerticalAlignment.Center}
            toolbarGrid.Children.Add(titleText)

            Dim buttonsPanel As New StackPanel() With {.Orientation = Orientation.Horizontal}
            Grid.SetColumn(buttonsPanel, 1)

            Dim exitFullscreenButton As New Button() With {
                .Content = "Exit Fullscreen",
                .MinWidth = 116,
                .Style = TryCast(TryFindResource("DeviceTextButtonStyle"), Style)}
            AddHandler exitFullscreenButton.Click, AddressOf RemoteDesktopFullscreenExit_Click
            buttonsPanel.Children.Add(exitFullscreenButton)
            toolbarGrid.Children.Add(buttonsPanel)
            toolbar.Child = toolbarGrid
            fullscreenPanel.Children.Add(toolbar)

            _remoteDesktopFullscreenHost = New WindowsFormsHost() With {
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .VerticalAlignment = VerticalAlignment.Stretch,
                .Child = _remoteDesktopHost}
            Grid.SetRow(_remoteDesktopFullscreenHost, 1)
            ' Each size change of the fullscreen host queues a resize, so the remote desktop
            ' follows the window once it is maximized.
            AddHandler _remoteDesktopFullscreenHost.SizeChanged, AddressOf RemoteDesktopFullscreenHost_SizeChanged
            fullscreenPanel.Children.Add(_remoteDesktopFullscreenHost)

            ' Owner = Me ties the window to this DeviceWindow, and no window chrome plus Maximized
            ' gives a borderless fullscreen. KeyDown handles Escape, and Closed covers the window
            ' being closed by any other means.
            _remoteDesktopFullscreenWindow = New Window() With {
                .Title = $"{GetDisplayDeviceName()} Remote Desktop",
                .Owner = Me,
                .WindowStyle = WindowStyle.None,
                .WindowState = WindowState.Maximized,
                .ResizeMode = ResizeMode.NoResize,
                .Content = fullscreenPanel,
                .Background = TryGetBrushResource("PanelBackgroundBrush")}
            AddHandler _remoteDesktopFullscreenWindow.KeyDown, AddressOf RemoteDesktopFullscreenWindow_KeyDown
            AddHandler _remoteDesktopFullscreenWindow.Closed, AddressOf RemoteDesktopFullscreenWindow_Closed

            _remoteDesktopFullscreenWindow.Show()
            _remoteDesktopFullscreenWindow.Activate()
            ' The resize is queued after Show because the new host only has a real ActualWidth and
            ' ActualHeight after layout has run.
            QueueRemoteDesktopResize()
        Catch ex As Exception
            ' On any failure the control is put back into the page host, so it is not left
            ' stranded in a half-built window.
            ReturnRemoteDesktopHostToPage()
            RemoteDesktopStatusText.Text = $"Fullscreen could not start: {ex.Message}"
        End Try
    End Sub

    Private Sub RemoteDesktopFullscreenHost_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        QueueRemoteDesktopResize()
    End Sub

    Private Sub RemoteDesktopFullscreenWindow_KeyDown(sender As Object, e As KeyEventArgs)
        ' Escape is marked handled so the key goes no further after it has been used to leave
        ' fullscreen.
        If e.Key = Key.Escape Then
            e.Handled = True
            ExitRemoteDesktopFullscreen()
        End If
    End Sub

    Private Sub RemoteDesktopFullscreenWindow_Closed(sender As Object, e As EventArgs)
        ' ExitRemoteDesktopFullscreen sets this flag and does its own cleanup. This handler only
        ' restores the page when the window was closed some other way, such as by the system close
        ' command.
        If _isReturningRemoteDesktopFromFullscreen Then Return

        ReturnRemoteDesktopHostToPage()
        _remoteDesktopFullscreenWindow = Nothing
        _remoteDesktopFullscreenHost = Nothing
        QueueRemoteDesktopResize()
    End Sub

    Private Sub ExitRemoteDesktopFullscreen()
        If _remoteDesktopFullscreenWindow Is Nothing Then Return

        ' Order matters: the control is returned to the page before Close so it is not torn down
        ' with the window. The Finally clears the fullscreen fields and the flag even if Close
        ' throws.
        _isReturningRemoteDesktopFromFullscreen = True
        Try
            ReturnRemoteDesktopHostToPage()
            _remoteDesktopFullscreenWindow.Close()
        Finally
            _isReturningRemoteDesktopFromFullscreen = False
            _remoteDesktopFullscreenWindow = Nothing
            _remoteDesktopFullscreenHost = Nothing
            QueueRemoteDesktopResize()
        End Try
    End Sub

    ''' <summary>
    ''' Safe to call whether or not fullscreen exists, since every step checks for Nothing. The
    ''' fullscreen host is only cleared when it still holds the RDP control. The window's handlers
    ''' are removed, so a later Close does not re-enter the Closed handler.
    ''' </summary>
    Private Sub ReturnRemoteDesktopHostToPage()
        If Not _remoteDesktopFullscreenHost Is Nothing Then
            RemoveHandler _remoteDesktopFullscreenHost.SizeChanged, AddressOf RemoteDesktopFullscreenHost_SizeChanged
            If Object.ReferenceEquals(_remoteDesktopFullscreenHost.Child, _remoteDesktopHost) Then
                _remoteDesktopFullscreenHost.Child = Nothing
            End If
        End If

        If Not _remoteDesktopFullscreenWindow Is Nothing Then
            RemoveHandler _remoteDesktopFullscreenWindow.KeyDown, AddressOf RemoteDesktopFullscreenWindow_KeyDown
            RemoveHandler _remoteDesktopFullscreenWindow.Closed, AddressOf RemoteDesktopFullscreenWindow_Closed
        End If

        If Not _remoteDesktopHost Is Nothing AndAlso Not RemoteDesktopWindowsFormsHost Is Nothing Then
            RemoteDesktopWindowsFormsHost.Child = _remoteDesktopHost
            ' The page host is visible while connected or connecting, and the placeholder text
            ' shows only when neither is true.
            RemoteDesktopWindowsFormsHost.Visibility = If(_remoteDesktopConnected OrElse _remoteDesktopConnecting, Visibility.Visible, Visibility.Hidden)
            RemoteDesktopEmptyText.Visibility = If(_remoteDesktopConnected OrElse _remoteDesktopConnecting, Visibility.Collapsed, Visibility.Visible)
        End If
    End Sub

    ''' <summary>
    ''' The control is created lazily and only once, so StatusChanged is subscribed a single time.
    ''' Later calls only queue a resize.
    ''' </summary>
    Private Sub EnsureRemoteDesktopHost()
        If Not _remoteDesktopHost Is Nothing Then
            QueueRemoteDesktopResize()
            Return
        End If

        _remoteDesktopHost = New Controls.RemoteDesktop.RemoteDesktopActiveXHost()

        AddHandler _remoteDesktopHost.StatusChanged, AddressOf RemoteDesktopHost_StatusChanged

        RemoteDesktopWindowsFormsHost.Child = _remoteDesktopHost
        QueueRemoteDesktopResize()
    End Sub

    Private Sub QueueRemoteDesktopResize()
        If Not _remoteDesktopHost Is Nothing AndAlso Not Dispatcher Is Nothing Then
            ' Loaded priority defers the resize until after the pending layout pass, so
            ' ActualWidth and ActualHeight are current. Each call queues its own resize, and the
            ' last one to run wins.
            Dispatcher.BeginInvoke(New Action(AddressOf ResizeRemoteDesktopHost), DispatcherPriority.Loaded)
        End If
    End Sub

    Private Sub ResizeRemoteDesktopHost()
        Dim resizeSurface As FrameworkElement = GetRemoteDesktopResizeSurface()

        ' A surface that is not laid out or is collapsed reports zero size, and the resize is
        ' skipped rather than sending a zero desktop size.
        If _remoteDesktopHost Is Nothing OrElse resizeSurface Is Nothing Then Return

        Dim surfaceWidth = Math.Max(0, resizeSurface.ActualWidth)
        Dim surfaceHeight = Math.Max(0, resizeSurface.ActualHeight)
        If surfaceWidth <= 0 OrElse surfaceHeight <= 0 Then Return

        ' Only in page mode is the WinForms host pinned to the viewport grid's size. It is
        ' rewritten only when unset (NaN, meaning Auto) or off by more than half a
        ' device-independent unit.
        If _remoteDesktopFullscreenHost Is Nothing AndAlso
           Not RemoteDesktopWindowsFormsHost Is Nothing AndAlso
           (Double.IsNaN(RemoteDesktopWindowsFormsHost.Width) OrElse Math.Abs(RemoteDesktopWindowsFormsHost.Width - surfaceWidth) > 0.5) Then
            RemoteDesktopWindowsFormsHost.Width = surfaceWidth
        End If

        If _remoteDesktopFullscreenHost Is Nothing AndAlso
           Not RemoteDesktopWindowsFormsHost Is Nothing AndAlso
           (Double.IsNaN(RemoteDesktopWindowsFormsHost.Height) OrElse Math.Abs(RemoteDesktopWindowsFormsHost.Height - surfaceHeight) > 0.5) Then
            RemoteDesktopWindowsFormsHost.Height = surfaceHeight
        End If

        ' These are device-independent units, at least 1. The fallback values are used only when
        ' no presentation source is available.
        Dim pixelWidth = CInt(Math.Max(1, Math.Round(surfaceWidth)))
        Dim pixelHeight = CInt(Math.Max(1, Math.Round(surfaceHeight)))

        Dim source = PresentationSource.FromVisual(resizeSurface)
        If Not source Is Nothing AndAlso Not source.CompositionTarget Is Nothing Then
            ' TransformToDevice converts device-independent units to physical pixels. For example,
            ' an 800 by 600 surface at 150% scaling (M11 = M22 = 1.5) becomes a 1200 by 900
            ' desktop.
            Dim transform = source.CompositionTarget.TransformToDevice
            pixelWidth = CInt(Math.Max(1, Math.Round(surfaceWidth * transform.M11)))
            pixelHeight = CInt(Math.Max(1, Math.Round(surfaceHeight * transform.M22)))
        End If

        _remoteDesktopHost.ResizeDesktop(pixelWidth, pixelHeight)
    End Sub

    Private Function GetRemoteDesktopResizeSurface() As FrameworkElement
        ' The fullscreen host is the sizing surface only while its window is visible. Otherwise
        ' the viewport grid is measured, not the WinForms host whose size is set from it.
        If Not _remoteDesktopFullscreenHost Is Nothing AndAlso
           Not _remoteDesktopFullscreenWindow Is Nothing AndAlso
           _remoteDesktopFullscreenWindow.IsVisible Then
            Return _remoteDesktopFullscreenHost
        End If

        Return RemoteDesktopViewportGrid
    End Function

    Private Sub RemoteDesktopHost_StatusChanged(sender As Object, e As Controls.RemoteDesktop.RemoteDesktopStatusChangedEventArgs)
        ' Invoke runs the update synchronously on this window's dispatcher, so the handler works
        ' whichever thread raises the event.
        Dispatcher.Invoke(New Action(
            Sub()
                ' Every status reported here ends the connecting phase, and every listed status
                ' also marks the session as loaded.
                _remoteDesktopConnecting = False

                Select Case e.Status
                    Case Controls.RemoteDesktop.RemoteDesktopConnectionStatus.Connected
                        _remoteDesktopConnected = True
                        _remoteDesktopLoaded = True
                        RemoteDesktopWindowsFormsHost.Visibility = Visibility.Visible
                        RemoteDesktopEmptyText.Visibility = Visibility.Collapsed
                        RemoteDesktopStatusText.Text = $"Connected to {_remoteDesktopTarget}:{_remoteDesktopPort}."
                        QueueRemoteDesktopResize()

                    Case Controls.RemoteDesktop.RemoteDesktopConnectionStatus.Failed
                        _remoteDesktopConnected = False
                        _remoteDesktopLoaded = True
                        RemoteDesktopWindowsFormsHost.Visibility = Visibility.Collapsed
                        RemoteDesktopEmptyText.Visibility = Visibility.Visible
                        ' Failed shows the control's own message when it has one, and copies that
                        ' same text into the placeholder.
                        RemoteDesktopStatusText.Text = If(String.IsNullOrWhiteSpace(e.Message), "Remote Desktop connection failed.", e.Message)
                        RemoteDesktopEmptyText.Text = RemoteDesktopStatusText.Text
                        RemoteDesktopFullscreenButton.IsEnabled = False

                    ' Disconnected and Ready are handled identically and return the page to its
                    ' ready-to-connect state.
                    Case Controls.RemoteDesktop.RemoteDesktopConnectionStatus.Disconnected,
                         Controls.RemoteDesktop.RemoteDesktopConnectionStatus.Ready
                        _remoteDesktopConnected = False
                        _remoteDesktopLoaded = True
                        RemoteDesktopWindowsFormsHost.Visibility = Visibility.Collapsed
                        RemoteDesktopEmptyText.Visibility = Visibility.Visible
                        RemoteDesktopStatusText.Text = $"Remote Desktop ready for {GetRemoteConsoleDeviceName()}."
                        RemoteDesktopEmptyText.Text = "Click Connect to start an embedded RDP session."
                        RemoteDesktopFullscreenButton.IsEnabled = False
                End Select

                UpdateRemoteAccessReasonVisibility()
                ' Connect needs a target, no live session and a reason where one is required.
                ' Disconnect and Fullscreen both need a live session.
                SetRemoteDesktopButtonsEnabled(Not String.IsNullOrWhiteSpace(_remoteDesktopTarget) AndAlso
                                               Not _remoteDesktopConnected AndAlso
                                               HasRemoteDesktopReason(),
                                               _remoteDesktopConnected,
                                               _remoteDesktopConnected)
            End Sub))
    End Sub

    ''' <summary>
    ''' Fullscreen is exited first so the control is back on the page before it disconnects. The
    ''' Finally resets the flags and the UI even if Disconnect throws, leaving the error message in
    ''' the status text.
    ''' </summary>
    Private Sub DisconnectRemoteDesktop()
        Try
            If Not _remoteDesktopFullscreenWindow Is Nothing Then
                ExitRemoteDesktopFullscreen()
            End If

            If Not _remoteDesktopHost Is Nothing Then
                _remoteDesktopHost.Disconnect()
            End If
        Catch ex As Exception
            RemoteDesktopStatusText.Text = $"Remote Desktop disconnect failed: {ex.Message}"
        Finally
            _remoteDesktopConnecting = False
            _remoteDesktopConnected = False
            If Not RemoteDesktopWindowsFormsHost Is Nothing Then
                RemoteDesktopWindowsFormsHost.Visibility = Visibility.Hidden
            End If
            If Not RemoteDesktopEmptyText Is Nothing Then
                RemoteDesktopEmptyText.Visibility = Visibility.Visible
                RemoteDesktopEmptyText.Text = "Remote Desktop is disconnected."
            End If
            ' Passing two arguments leaves the Fullscreen button disabled.
            SetRemoteDesktopButtonsEnabled(Not String.IsNullOrWhiteSpace(_remoteDesktopTarget) AndAlso HasRemoteDesktopReason(), False)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in priority order: missing required reason, not yet loaded, no target,
    ''' connected, connecting, then ready. A required but empty reason therefore disables all
    ''' buttons even during a live session.
    ''' </summary>
    Private Sub UpdateRemoteDesktopState()
        Dim targetText = If(String.IsNullOrWhiteSpace(_remoteDesktopTarget), "unavailable", $"{_remoteDesktopTarget}:{_remoteDesktopPort}")
        ' The port source is appended in parentheses only when it is known, e.g. "Target:
        ' host01:3389" with no source suffix.
        Dim sourceText = If(String.IsNullOrWhiteSpace(_remoteDesktopPortSource), String.Empty, $" ({_remoteDesktopPortSource})")
        RemoteDesktopTargetText.Text = $"Target: {targetText}{sourceText}"

        If _remoteAccessReasonRequired AndAlso String.IsNullOrWhiteSpace(_remoteDesktopReason) Then
            RemoteDesktopStatusText.Text = $"Remote Desktop reason required for {GetRemoteConsoleDeviceName()}."
            SetRemoteDesktopButtonsEnabled(False, False)
        ElseIf Not _remoteDesktopLoaded Then
            RemoteDesktopStatusText.Text = "Remote Desktop loading..."
            SetRemoteDesktopButtonsEnabled(False, False)
        ElseIf String.IsNullOrWhiteSpace(_remoteDesktopTarget) Then
            RemoteDesktopStatusText.Text = "Remote Desktop target is unavailable."
            RemoteDesktopEmptyText.Text = "No usable device name or IP address was found for this device."
            SetRemoteDesktopButtonsEnabled(False, False)
        ElseIf _remoteDesktopConnected Then
            RemoteDesktopStatusText.Text = $"Connected to {_remoteDesktopTarget}:{_remoteDesktopPort}."
            SetRemoteDesktopButtonsEnabled(False, True, True)
        ElseIf _remoteDesktopConnecting Then
            RemoteDesktopStatusText.Text = $"Connecting to {_remoteDesktopTarget}:{_remoteDesktopPort}..."
            SetRemoteDesktopButtonsEnabled(False, True)
        Else
            RemoteDesktopStatusText.Text = $"Remote Desktop ready for {GetRemoteConsoleDeviceName()}."
            RemoteDesktopEmptyText.Text = "Click Connect to start an embedded RDP session."
            SetRemoteDesktopButtonsEnabled(True, False)
        End If

        UpdateRemoteAccessReasonVisibility()
    End Sub

    Private Sub ApplyRemoteDesktopPortSettings(device As DeviceDetailsDto)
        If Not RemoteDesktopPortOverrideTextBox Is Nothing Then
            ' The text box shows the saved override as an invariant-culture number, or stays blank
            ' when the device has no override.
            RemoteDesktopPortOverrideTextBox.Text = If(device IsNot Nothing AndAlso device.RdpPortOverride.HasValue,
                                                       device.RdpPortOverride.Value.ToString(CultureInfo.InvariantCulture),
                                                       String.Empty)
            ' Editing the port is gated by the "devices.rename" permission, through
            ' CanManageDeviceRemoteDesktopSettings.
            RemoteDesktopPortOverrideTextBox.IsEnabled = CanManageDeviceRemoteDesktopSettings()
        End If

        If Not RemoteDesktopPortSaveButton Is Nothing Then
            RemoteDesktopPortSaveButton.IsEnabled = CanManageDeviceRemoteDesktopSettings()
        End If

        If Not RemoteDesktopPortSettingsStatusText Is Nothing AndAlso Not device Is Nothing Then
            ' The effective port is shown normalized, so an out-of-range value displays as 3389.
            ' The source's display name is preferred over its raw value.
            RemoteDesktopPortSettingsStatusText.Text = $"Effective port: {NormalizeRemoteDesktopPort(device.EffectiveRdpPort)} ({If(String.IsNullOrWhiteSpace(device.EffectiveRdpPortSourceDisplayName), device.EffectiveRdpPortSource, device.EffectiveRdpPortSourceDisplayName)})"
        End If
    End Sub

    Private Function CanManageDeviceRemoteDesktopSettings() As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("devices.rename")
    End Function

    Private Sub ApplyDeviceAgentPolicySettings(device As DeviceDetailsDto)
        If device Is Nothing Then Return

        ' A device with no effective policy falls back to the default policy, so
        ' _currentAgentPolicy is never Nothing after this runs.
        _currentAgentPolicy = If(device.EffectiveAgentPolicy, AgentPolicy.CreateDefault())

        ' The combo boxes show the device's own override, while the text below shows the effective
        ' result and where it came from.
        AgentPolicyComboBoxHelper.ApplyOverride(GetDeviceAgentPolicyComboBoxes(), device.AgentPolicyOverride)

        If Not DeviceAgentPolicyEffectiveText Is Nothing Then
            DeviceAgentPolicyEffectiveText.Text = AgentPolicyComboBoxHelper.FormatEffectiveText(
                device.EffectiveAgentPolicy,
                device.EffectiveAgentPolicySourceDisplayName,
                device.EffectiveAgentPolicySource)
        End If

        If Not DeviceAgentPolicySaveButton Is Nothing Then
            DeviceAgentPolicySaveButton.IsEnabled = CanManageDeviceAgentPolicy()
        End If

        If Not DeviceAgentPolicyStatusText Is Nothing Then
            DeviceAgentPolicyStatusText.Text = If(CanManageDeviceAgentPolicy(), String.Empty, "You do not have permission to change this policy.")
        End If
    End Sub

    Private Function CanManageDeviceAgentPolicy() As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("agent.policy.manage")
    End Function

    ''' <summary>
    ''' Returns a fixed set of nine combo boxes, handed to AgentPolicyComboBoxHelper as one
    ''' sequence.
    ''' </summary>
    Private Function GetDeviceAgentPolicyComboBoxes() As IEnumerable(Of ComboBox)
        Return New ComboBox() {
            DeviceAgentPolicyShowTrayIconComboBox,
            DeviceAgentPolicyAllowTrayExitComboBox,
            DeviceAgentPolicyAllowAgentOpenComboBox,
            DeviceAgentPolicyAllowRemoteViewComboBox,
            DeviceAgentPolicyAllowRemoteControlComboBox,
            DeviceAgentPolicyShowRemoteViewNotificationComboBox,
            DeviceAgentPolicyShowRemoteControlNotificationComboBox,
            DeviceAgentPolicyAllowUserRemoteViewDeclineComboBox,
            DeviceAgentPolicyAllowUserRemoteControlDeclineComboBox
        }
    End Function

    ''' <summary>
    ''' Fullscreen defaults to disabled, so only callers that pass True for the third argument,
    ''' meaning a live session, enable it.
    ''' </summary>
    Private Sub SetRemoteDesktopButtonsEnabled(canConnect As Boolean, canDisconnect As Boolean, Optional canSessionActions As Boolean = False)
        If Not RemoteDesktopConnectButton Is Nothing Then
            RemoteDesktopConnectButton.IsEnabled = canConnect
        End If

        If Not RemoteDesktopDisconnectButton Is Nothing Then
            RemoteDesktopDisconnectButton.IsEnabled = canDisconnect
        End If

        If Not RemoteDesktopFullscreenButton Is Nothing Then
            RemoteDesktopFullscreenButton.IsEnabled = canSessionActions
        End If
    End Sub

    ''' <summary>
    ''' The machine name is preferred, trimmed. Otherwise a non-link-local IPv4 address is used. An
    ''' empty result is what UpdateRemoteDesktopState reports as "target is unavailable".
    ''' </summary>
    Private Shared Function GetRemoteDesktopTarget(device As DeviceDetailsDto) As String
        If device Is Nothing Then Return String.Empty

        If Not String.IsNullOrWhiteSpace(device.MachineName) Then
            Return device.MachineName.Trim()
        End If

        If Not String.IsNullOrWhiteSpace(device.IpAddress) AndAlso Not IsLinkLocalIpv4(device.IpAddress) Then
            Return device.IpAddress.Trim()
        End If

        Return String.Empty
    End Function

    Private Shared Function NormalizeRemoteDesktopPort(port As Integer) As Integer
        ' Any port outside 1 to 65535, including 0 or a negative number, becomes 3389, the
        ' standard RDP port. For example, 3390 stays 3390 and 70000 becomes 3389.
        If port >= 1 AndAlso port <= 65535 Then Return port
        Return 3389
    End Function

    Private Shared Function GetRemoteConsoleAvailableShells(device As DeviceDetailsDto) As List(Of String)
        Dim result As New List(Of String)

        ' Cmd and WindowsPowerShell are always offered first, even when the device reports no
        ' shells.
        result.Add("Cmd")
        result.Add("WindowsPowerShell")

        If device Is Nothing OrElse device.AvailableRemoteConsoleShells Is Nothing Then Return result

        For Each shellKind In device.AvailableRemoteConsoleShells
            Dim normalized = NormalizeRemoteConsoleShellKind(shellKind)
            ' Shells reported by the device are normalized and compared case-insensitively, so one
            ' that normalizes to an entry already in the list is not added again.
            If result.Any(Function(x) x.Equals(normalized, StringComparison.OrdinalIgnoreCase)) Then Continue For

            result.Add(normalized)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Filtering re-runs on every text change or status selection and keeps the current selection
    ''' when that row still passes the filters.
    ''' </summary>
    Private Sub TaskListSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ApplyTaskListFilter()
    End Sub

    Private Sub ServicesSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ApplyServicesFilter()
    End Sub

    Private Sub ServicesStatusFilterComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ApplyServicesFilter()
    End Sub

    Private Sub ApplyServicesResponse(response As DeviceServicesQueryResponseDto, preferredServiceName As String)
        ' Both collections and the selection are cleared up front, so stale rows never survive a
        ' null, unavailable or failed response.
        _allServiceRows.Clear()
        _serviceRows.Clear()
        ServicesGrid.SelectedItem = Nothing

        If response Is Nothing Then
            ServicesStatusText.Text = "No service snapshot was returned."
            ServicesEmptyText.Text = "No service snapshot was returned."
            ServicesEmptyText.Visibility = Visibility.Visible
            ServicesDetailsText.Text = "No service selected."
            Return
        End If

        If Not String.IsNullOrWhiteSpace(response.UnavailableReason) Then
            ServicesStatusText.Text = response.UnavailableReason
            ServicesEmptyText.Text = response.UnavailableReason
            ServicesEmptyText.Visibility = Visibility.Visible
            ServicesDetailsText.Text = response.UnavailableReason
            Return
        End If

        If Not response.Success Then
            ' The failure text prefers ErrorMessage, then StatusMessage, then a fixed message.
            Dim failureMessage = If(String.IsNullOrWhiteSpace(response.ErrorMessage), response.StatusMessage, response.ErrorMessage)
            ServicesStatusText.Text = If(String.IsNullOrWhiteSpace(failureMessage), "Service snapshot failed.", failureMessage)
            ServicesEmptyText.Text = "Service snapshot failed."
            ServicesEmptyText.Visibility = Visibility.Visible
            ServicesDetailsText.Text = ServicesStatusText.Text
            Return
        End If

        ' A missing Services list is treated as empty, which leads to the "No services were
        ' returned." text.
        For Each item In If(response.Services, New List(Of DeviceServiceRecordDto))
            _allServiceRows.Add(CreateServiceRow(item))
        Next

        ' The preferred name is passed through so a refresh can reselect the same service. A blank
        ' name falls back to the first row.
        ApplyServicesFilter(preferredServiceName)
        ApplyDefaultGridSortIndicators()

        ' MinValue is treated as "not set", so the current time is shown instead of a meaningless
        ' date.
        Dim collectedAt = If(response.CollectedAtUtc = DateTimeOffset.MinValue, DateTimeOffset.Now, response.CollectedAtUtc)
        collectedAt = collectedAt.ToLocalTime()

        Dim collectedLocal As String = collectedAt.ToString("g", CultureInfo.CurrentCulture)
        ' The counts compare the filtered view with the full snapshot, e.g. "Showing 12 of 180
        ' service(s)".
        ServicesStatusText.Text = $"Service snapshot loaded for {GetRemoteConsoleDeviceName()}. Showing {_serviceRows.Count} of {_allServiceRows.Count} service(s). Collected {collectedLocal}."
    End Sub

    Private Sub ApplyServicesFilter(Optional preferredServiceName As String = Nothing)
        ' Only Nothing means "keep the current selection". That name is read here, before the
        ' bound rows are cleared.
        If preferredServiceName Is Nothing Then
            preferredServiceName = GetSelectedServiceName()
        End If

        Dim searchText = If(ServicesSearchTextBox?.Text, String.Empty).Trim()
        Dim selectedStatus = GetSelectedServicesStatusFilter()

        _serviceRows.Clear()

        For Each item In _allServiceRows
            If Not MatchesServiceStatusFilter(item, selectedStatus) Then Continue For
            ' The status filter is applied first, and a blank or whitespace-only search does not
            ' filter at all.
            If Not String.IsNullOrWhiteSpace(searchText) AndAlso Not ContainsServiceSearchText(item, searchText) Then Continue For

            _serviceRows.Add(item)
        Next

        If Not ServicesEmptyText Is Nothing Then
            ServicesEmptyText.Visibility = If(_serviceRows.Count = 0, Visibility.Visible, Visibility.Collapsed)
            ' Distinguishes an empty snapshot from a snapshot where every row was filtered out.
            ServicesEmptyText.Text = If(_allServiceRows.Count = 0,
                                        "No services were returned.",
                                        "No services match the current filters.")
        End If

        ' If the preferred service is no longer shown, the first visible row is selected. With no
        ' rows left, the selection and details are cleared.
        If Not SelectServiceRow(preferredServiceName) Then
            If _serviceRows.Count > 0 Then
                If Not ServicesGrid Is Nothing Then
                    ServicesGrid.SelectedIndex = 0
                End If
            Else
                If Not ServicesGrid Is Nothing Then
                    ServicesGrid.SelectedItem = Nothing
                End If

                If Not ServicesDetailsText Is Nothing Then
                    ServicesDetailsText.Text = "No service selected."
                End If
            End If
        End If

        UpdateServiceActionMenuState()
    End Sub

    Private Function GetSelectedServiceName() As String
        Dim selectedItem = TryCast(ServicesGrid?.SelectedItem, DeviceServiceRow)
        ' Returns an empty string rather than Nothing when nothing is selected, so
        ' SelectServiceRow fails and the first row is chosen.
        Return If(selectedItem?.ServiceName, String.Empty)
    End Function

    ''' <summary>
    ''' Selects the first row whose service name matches case-insensitively and scrolls it into
    ''' view. It returns False for a blank name or no match.
    ''' </summary>
    Private Function SelectServiceRow(serviceName As String) As Boolean
        If ServicesGrid Is Nothing OrElse String.IsNullOrWhiteSpace(serviceName) Then Return False

        For Each item In _serviceRows
            If item Is Nothing Then Continue For

            If String.Equals(item.ServiceName, serviceName, StringComparison.OrdinalIgnoreCase) Then
                ServicesGrid.SelectedItem = item
                ServicesGrid.ScrollIntoView(item)
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Function CreateServiceRow(item As DeviceServiceRecordDto) As DeviceServiceRow
        ' A null record is tolerated through the null-conditional reads. The description is
        ' trimmed once and reused for both the full text and the preview.
        Dim description As String = (If(item?.Description, String.Empty)).Trim()
        Dim statusText As String = FormatValue(item?.Status)

        Return New DeviceServiceRow() With {
            .DisplayName = FormatValue(item?.DisplayName),
            .ServiceName = FormatValue(item?.ServiceName),
            .Status = statusText,
            .StatusKey = NormalizeServiceStatusKey(statusText),
            .StartupType = FormatServiceStartupTypeForDisplay(item?.StartupType),
            .ServiceAccount = FormatValue(item?.ServiceAccount),
            .Description = If(String.IsNullOrWhiteSpace(description), "-", description),
            .DescriptionPreview = BuildServiceDescriptionPreview(description),
            .ExecutablePath = FormatValue(item?.ExecutablePath),
            .ServiceType = FormatValue(item?.ServiceType),
            .CanStop = FormatBoolean(item?.CanStop),
            .CanPause = FormatBoolean(item?.CanPauseAndContinue),
            .Dependencies = FormatStringList(item?.Dependencies),
            .Dependents = FormatStringList(item?.Dependents)
        }
    End Function

    Private Function GetSelectedServicesStatusFilter() As String
        ' The filter key comes from the selected item's Tag, not its visible text. With no
        ' selection or no Tag it is "All".
        Dim selectedItem As ComboBoxItem = TryCast(ServicesStatusFilterComboBox?.SelectedItem, ComboBoxItem)
        Dim value As String = selectedItem?.Tag?.ToString()
        Return If(value, "All")
    End Function

    Private Shared Function MatchesServiceStatusFilter(row As DeviceServiceRow, statusFilter As String) As Boolean
        If row Is Nothing Then Return False
        ' A null row never matches. A blank filter or "All" in any casing matches every row.
        If String.IsNullOrWhiteSpace(statusFilter) OrElse String.Equals(statusFilter, "All", StringComparison.OrdinalIgnoreCase) Then Return True

        ' The filter is normalized the same way as each row's StatusKey, so a tag of "Stop
        ' Pending" matches a key of "StopPending".
        Dim normalizedFilter = NormalizeServiceStatusKey(statusFilter)
        Return String.Equals(row.StatusKey, normalizedFilter, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeServiceStatusKey(status As String) As String
        ' Only space characters are removed, after trimming. For example, " Start Pending "
        ' becomes "StartPending".
        Dim normalized As String = (If(status, String.Empty)).Trim().Replace(" ", String.Empty)
        ' Blank input and the "-" placeholder both become an empty key, so such rows match no
        ' specific status filter.
        If String.IsNullOrWhiteSpace(normalized) OrElse String.Equals(normalized, "-", StringComparison.OrdinalIgnoreCase) Then Return String.Empty
        Return normalized
    End Function

    Private Shared Function FormatServiceStartupTypeForDisplay(startupType As String) As String
        ' Only the delayed-start value gets a friendlier display text; every other startup type
        ' goes through FormatValue unchanged.
        If String.Equals(startupType, "AutomaticDelayedStart", StringComparison.OrdinalIgnoreCase) Then Return "Automatic delayed start"
        Return FormatValue(startupType)
    End Function

End Class
End Namespace
