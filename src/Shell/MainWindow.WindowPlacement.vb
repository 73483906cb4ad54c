' Restores and saves the main window's layout through the settings store: the dock states of the
' console and active-tasks panels, docked row sizes, the notifications pane, floating panel
' placements, and the main window's bounds and screen. At startup, ApplySavedDockLayout and
' RestoreWindowPlacement read the stored settings. OnClosing writes them back in a fixed order
' through PersistDockLayout and SaveWindowPlacement, each of which loads the current settings,
' changes only its own fields and saves. Closing while uploads are active first asks the user to
' confirm. Shared fields such as _preferredConsoleState and _previousNotificationsWidth link
' restore and save, and the login and connection helpers fill in the state that follows
' authentication.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Screen = System.Windows.Forms.Screen

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Applies the state first and the sizes last: the console and active-tasks state calls run
        ''' before RestoreDockedPanelSizes, because that method checks visibility, parent and
        ''' console state, which those calls decide.
        ''' </summary>
        Private Sub ApplySavedDockLayout(settings As StudioSettings)
            ' A Nothing argument is treated as a default StudioSettings, so no member access below
            ' needs a null check.
            Dim stored = If(settings, New StudioSettings())

            If stored.NotificationsPaneWidth.HasValue Then
                ' Saved widths are floored at 240, so a stored 180 becomes 240 and a stored 300
                ' stays 300. The width is set before the expand or collapse call below runs.
                _previousNotificationsWidth = Math.Max(240R, stored.NotificationsPaneWidth.Value)
            End If
            If stored.NotificationsPaneExpanded Then
                ExpandNotificationsPane()
            Else
                CollapseNotificationsPane()
            End If

            Dim consoleState = ParseConsoleDockState(stored.ConsoleDockState)
            ' A floating console whose saved placement fails the reachability check is docked at
            ' the bottom instead, so it does not open in a spot the user cannot reach.
            If consoleState = ConsoleDockState.Floating AndAlso Not IsSavedPlacementReachable(stored.ConsoleFloatingWindow, DefaultFloatingConsoleWidth, DefaultFloatingConsoleHeight) Then
                consoleState = ConsoleDockState.DockedBottom
            End If
            ' The possibly downgraded choice is kept as the preference that
            ' RestoreConsoleDockStateForCurrentUser and PersistDockLayout read later.
            _preferredConsoleState = consoleState

            ' The name is normalized to one of three exact spellings because the Select Case below
            ' compares the strings exactly. For example, "floating" becomes "Floating".
            Dim activeTasksState = NormalizeDockStateName(stored.ActiveTasksDockState)
            If String.Equals(activeTasksState, "Floating", StringComparison.OrdinalIgnoreCase) AndAlso
               Not IsSavedPlacementReachable(stored.ActiveTasksFloatingWindow, DefaultFloatingActiveTasksWidth, DefaultFloatingActiveTasksHeight) Then
                activeTasksState = "DockedBottom"
            End If

            ApplyConsoleState(consoleState)
            Select Case activeTasksState
                Case "Floating"
                    FloatActiveTasksPanel()
                Case "Collapsed"
                    CollapseActiveTasksPanel()
                Case Else
                    DockActiveTasksPanel()
            End Select
            ' Runs after the panels have been placed, so only rows that are actually visible and
            ' docked get their saved heights.
            RestoreDockedPanelSizes(stored)
        End Sub

        ''' <summary>
        ''' Called after authentication. A user who cannot use the console gets it collapsed, but
        ''' _preferredConsoleState is left untouched, so a later user who can use the console still
        ''' gets the saved choice.
        ''' </summary>
        Private Sub RestoreConsoleDockStateForCurrentUser()
            If Not CanUseConsole() Then
                ApplyConsoleState(ConsoleDockState.Collapsed)
                Return
            End If

            ' Settings are reloaded so the floating placement is checked against what is currently
            ' stored, not against the startup copy.
            Dim settings = _settingsStore.Load()
            Dim consoleState = _preferredConsoleState
            If consoleState = ConsoleDockState.Floating AndAlso Not IsSavedPlacementReachable(settings.ConsoleFloatingWindow, DefaultFloatingConsoleWidth, DefaultFloatingConsoleHeight) Then
                consoleState = ConsoleDockState.DockedBottom
            End If
            ApplyConsoleState(consoleState)
        End Sub

        ''' <summary>
        ''' Matches the enum names without regard to case. Anything else, including Nothing, an
        ''' empty string or "Docked", falls back to DockedBottom.
        ''' </summary>
        Private Shared Function ParseConsoleDockState(value As String) As ConsoleDockState
            If String.Equals(value, ConsoleDockState.Floating.ToString(), StringComparison.OrdinalIgnoreCase) Then
                Return ConsoleDockState.Floating
            End If
            If String.Equals(value, ConsoleDockState.Collapsed.ToString(), StringComparison.OrdinalIgnoreCase) Then
                Return ConsoleDockState.Collapsed
            End If
            Return ConsoleDockState.DockedBottom
        End Function

        ''' <summary>
        ''' Uses the same mapping as ParseConsoleDockState but returns the canonical string, for the
        ''' active-tasks panel, which is stored as a plain name.
        ''' </summary>
        Private Shared Function NormalizeDockStateName(value As String) As String
            If String.Equals(value, "Floating", StringComparison.OrdinalIgnoreCase) Then
                Return "Floating"
            End If
            If String.Equals(value, "Collapsed", StringComparison.OrdinalIgnoreCase) Then
                Return "Collapsed"
            End If
            Return "DockedBottom"
        End Function

        ''' <summary>
        ''' The bottom dock row gets an absolute height of at least 120. The two inner rows get star
        ''' weights of at least 80, so their saved heights act as proportions: saved values of 200
        ''' and 100 split the dock 2:1.
        ''' </summary>
        Private Sub RestoreDockedPanelSizes(settings As StudioSettings)
            If settings Is Nothing Then Return

            If settings.BottomDockHeight.HasValue AndAlso BottomDockHost.Visibility = Visibility.Visible Then
                BottomDockRow.Height = New GridLength(Math.Max(120R, settings.BottomDockHeight.Value))
            End If
            ' Only applies when the active-tasks panel is hosted inside the bottom dock, not when
            ' it has been moved into a floating window.
            If settings.ActiveTasksDockHeight.HasValue AndAlso
               ActiveTasksDockPanel.Visibility = Visibility.Visible AndAlso
               ReferenceEquals(ActiveTasksDockPanel.Parent, BottomDockHost) Then
                ActiveTasksDockPanelRow.Height = New GridLength(Math.Max(80R, settings.ActiveTasksDockHeight.Value), GridUnitType.Star)
            End If
            If settings.ConsoleDockHeight.HasValue AndAlso
               _consoleState = ConsoleDockState.DockedBottom Then
                ConsoleDockPanelRow.Height = New GridLength(Math.Max(80R, settings.ConsoleDockHeight.Value), GridUnitType.Star)
            End If
        End Sub

        ''' <summary>
        ''' Starts from freshly loaded settings so that fields this method does not own, such as the
        ''' window bounds and credentials, are kept. The console state is written only when the
        ''' current user can use the console, so a user without access does not overwrite the stored
        ''' preference.
        ''' </summary>
        Private Sub PersistDockLayout()
            Dim settings = _settingsStore.Load()

            If CanUseConsole() Then
                ' Writes the preferred state rather than the applied one, so a collapse forced by
                ' permissions or by reachability is not saved as the user's choice.
                settings.ConsoleDockState = _preferredConsoleState.ToString()
            End If

            settings.ActiveTasksDockState = GetActiveTasksDockStateName()
            ' A hidden or not yet measured row (ActualHeight 0) stores Nothing, which makes
            ' RestoreDockedPanelSizes skip that row next time.
            settings.BottomDockHeight = If(BottomDockHost.Visibility = Visibility.Visible AndAlso BottomDockRow.ActualHeight > 0R, BottomDockRow.ActualHeight, CType(Nothing, Double?))
            settings.ActiveTasksDockHeight = If(ReferenceEquals(ActiveTasksDockPanel.Parent, BottomDockHost) AndAlso ActiveTasksDockPanelRow.ActualHeight > 0R, ActiveTasksDockPanelRow.ActualHeight, CType(Nothing, Double?))
            settings.ConsoleDockHeight = If(_consoleState = ConsoleDockState.DockedBottom AndAlso ConsoleDockPanelRow.ActualHeight > 0R, ConsoleDockPanelRow.ActualHeight, CType(Nothing, Double?))

            settings.NotificationsPaneExpanded = _isNotificationsExpanded
            ' When the pane is collapsed its column has no useful width, so the last remembered
            ' expanded width is saved instead.
            settings.NotificationsPaneWidth = If(_isNotificationsExpanded AndAlso NotificationsPaneColumn.ActualWidth > 0R, NotificationsPaneColumn.ActualWidth, _previousNotificationsWidth)

            ' Placements are captured only for floating windows that currently exist. Otherwise
            ' the previously saved placement stays in the settings.
            If _floatingConsoleWindow IsNot Nothing Then
                settings.ConsoleFloatingWindow = CaptureWindowPlacement(_floatingConsoleWindow)
            End If
            If _floatingActiveTasksWindow IsNot Nothing Then
                settings.ActiveTasksFloatingWindow = CaptureWindowPlacement(_floatingActiveTasksWindow)
            End If

            _settingsStore.Save(settings)
        End Sub

        ''' <summary>
        ''' Checks in priority order: a temporary minimize caused by the tasks module reports the
        ''' state from before it, so that minimize is never saved. Next a live floating window means
        ''' "Floating", and last the collapsed flag decides.
        ''' </summary>
        Private Function GetActiveTasksDockStateName() As String
            If _activeTasksTemporarilyMinimizedForTasks Then
                Return NormalizeDockStateName(_activeTasksStateBeforeTasksModule)
            End If
            If _floatingActiveTasksWindow IsNot Nothing Then
                Return "Floating"
            End If
            Return If(_activeTasksCollapsed, "Collapsed", "DockedBottom")
        End Function

        Private Shared Function CaptureWindowPlacement(window As Window) As StudioWindowPlacement
            If window Is Nothing Then Return Nothing

            ' A maximized or minimized window reports its normal-state size through RestoreBounds,
            ' so the saved placement is always the normal one.
            Dim bounds = If(window.WindowState = WindowState.Normal,
                            New Rect(window.Left, window.Top, window.Width, window.Height),
                            window.RestoreBounds)
            ' Empty or negative bounds produce Nothing rather than a placement that could not be
            ' shown.
            If bounds.Width <= 0R OrElse bounds.Height <= 0R Then Return Nothing

            Return New StudioWindowPlacement() With {
                .Left = bounds.Left,
                .Top = bounds.Top,
                .Width = bounds.Width,
                .Height = bounds.Height
            }
        End Function

        ''' <summary>
        ''' Centers the window when any of the four saved values is missing. Width and height are
        ''' capped at the virtual screen size and then raised to MinWidth and MinHeight. With
        ''' MinWidth 800 and a 3840-wide virtual screen, a saved width of 5000 becomes 3840.
        ''' </summary>
        Public Sub RestoreWindowPlacement()
            Dim settings = _settingsStore.Load()
            If Not settings.MainWindowLeft.HasValue OrElse
               Not settings.MainWindowTop.HasValue OrElse
               Not settings.MainWindowWidth.HasValue OrElse
               Not settings.MainWindowHeight.HasValue Then
                WindowStartupLocation = WindowStartupLocation.CenterScreen
                Return
            End If

            WindowStartupLocation = WindowStartupLocation.Manual
            Dim restoredWidth = Math.Max(MinWidth, Math.Min(settings.MainWindowWidth.Value, SystemParameters.VirtualScreenWidth))
            Dim restoredHeight = Math.Max(MinHeight, Math.Min(settings.MainWindowHeight.Value, SystemParameters.VirtualScreenHeight))
            Dim bounds = New Rect(settings.MainWindowLeft.Value, settings.MainWindowTop.Value, restoredWidth, restoredHeight)
            Dim shouldMaximize = String.Equals(settings.MainWindowState, "Maximized", StringComparison.OrdinalIgnoreCase)

            ' There are three cases. A maximized window whose saved screen still exists stays on
            ' that screen, and is centered there if the saved bounds fall outside it. Bounds that
            ' still touch some screen are nudged into view. Anything else is centered on the saved
            ' screen or the primary screen.
            Dim targetScreen = FindSavedMainWindowScreen(settings)
            If shouldMaximize AndAlso targetScreen IsNot Nothing Then
                bounds = If(targetScreen.WorkingArea.IntersectsWith(ToDrawingRectangle(bounds)),
                            KeepMainWindowBoundsVisible(bounds, targetScreen),
                            CenterMainWindowBoundsOnScreen(targetScreen, restoredWidth, restoredHeight))
            ElseIf IsMainWindowBoundsVisible(bounds) Then
                bounds = KeepMainWindowBoundsVisible(bounds, FindBestScreenForMainWindowBounds(bounds, settings))
            Else
                bounds = CenterMainWindowBounds(settings, restoredWidth, restoredHeight)
            End If

            Width = bounds.Width
            Height = bounds.Height
            Left = bounds.Left
            Top = bounds.Top
            ' The window is always placed in the normal state with the restored bounds, and the
            ' maximize request is only recorded in _maximizeMainWindowAfterRestore.
            WindowState = WindowState.Normal
            _maximizeMainWindowAfterRestore = shouldMaximize
        End Sub

        ''' <summary>
        ''' Does nothing once _isClosing is set. When the window is maximized or minimized, its
        ''' normal bounds come from RestoreBounds. The window state is saved even if the bounds were
        ''' empty.
        ''' </summary>
        Private Sub SaveWindowPlacement()
            If _isClosing Then
                Return
            End If
            Dim settings = _settingsStore.Load()
            Dim bounds = If(WindowState = WindowState.Normal,
                            New Rect(Left, Top, Width, Height),
                            RestoreBounds)
            If bounds.Width > 0R AndAlso bounds.Height > 0R Then
                settings.MainWindowLeft = bounds.Left
                settings.MainWindowTop = bounds.Top
                settings.MainWindowWidth = bounds.Width
                settings.MainWindowHeight = bounds.Height

                ' Records the screen as well as the bounds, so the restore step can find the same
                ' monitor by device name or by working area.
                SaveMainWindowScreen(settings, bounds, GetCurrentMainWindowScreen())
            End If
            settings.MainWindowState = If(WindowState = System.Windows.WindowState.Maximized, "Maximized", "Normal")
            _settingsStore.Save(settings)
        End Sub

        ''' <summary>
        ''' True when the rectangle overlaps the working area of any connected screen. Empty sizes
        ''' are rejected first.
        ''' </summary>
        Private Shared Function IsMainWindowBoundsVisible(bounds As Rect) As Boolean
            If bounds.Width <= 0R OrElse bounds.Height <= 0R Then Return False
            Dim drawingBounds = ToDrawingRectangle(bounds)
            Return Screen.AllScreens.Any(Function(screen) screen.WorkingArea.IntersectsWith(drawingBounds))
        End Function

        Private Shared Function CenterMainWindowBounds(settings As StudioSettings, width As Double, height As Double) As Rect
            Dim targetScreen = FindSavedMainWindowScreen(settings)
            If targetScreen Is Nothing Then
                targetScreen = Screen.PrimaryScreen
            End If

            Return CenterMainWindowBoundsOnScreen(targetScreen, width, height)
        End Function

        ''' <summary>
        ''' Shrinks the window to fit the working area and centers it there. For a working area of
        ''' 0,0,1920,1040 and a 1000×2000 window, the height becomes 1040 and the result is
        ''' 460,0,1000,1040.
        ''' </summary>
        Private Shared Function CenterMainWindowBoundsOnScreen(targetScreen As Screen, width As Double, height As Double) As Rect
            Dim workingArea = targetScreen.WorkingArea
            Dim clampedWidth = Math.Min(width, workingArea.Width)
            Dim clampedHeight = Math.Min(height, workingArea.Height)
            Dim windowLeft As Double = workingArea.Left + ((workingArea.Width - clampedWidth) / 2.0R)
            Dim windowTop As Double = workingArea.Top + ((workingArea.Height - clampedHeight) / 2.0R)
            Return New Rect(windowLeft, windowTop, clampedWidth, clampedHeight)
        End Function

        ''' <summary>
        ''' Keeps at least 120 of the width and 80 of the height inside the working area, and never
        ''' lets the top edge rise above the working area top. Example on 0,0,1920x1040 with bounds
        ''' 1900,1000,1000x700: the left becomes min(1900,1800)=1800 and the top becomes
        ''' min(1000,960)=960.
        ''' </summary>
        Private Shared Function KeepMainWindowBoundsVisible(bounds As Rect, targetScreen As Screen) As Rect
            ' When no screen is given, the screen that contains most of the bounds is used.
            Dim workingArea = (If(targetScreen, Screen.FromRectangle(ToDrawingRectangle(bounds)))).WorkingArea
            Dim clampedWidth = Math.Min(bounds.Width, workingArea.Width)
            Dim clampedHeight = Math.Min(bounds.Height, workingArea.Height)
            Dim visiblePaddingX = Math.Min(120R, clampedWidth)
            Dim visiblePaddingY = Math.Min(80R, clampedHeight)
            Dim windowLeft = Math.Max(workingArea.Left - clampedWidth + visiblePaddingX, Math.Min(bounds.Left, workingArea.Right - visiblePaddingX))
            Dim windowTop = Math.Max(workingArea.Top, Math.Min(bounds.Top, workingArea.Bottom - visiblePaddingY))
            Return New Rect(windowLeft, windowTop, clampedWidth, clampedHeight)
        End Function

        ''' <summary>
        ''' Prefers the saved screen only if the bounds still overlap it. Otherwise it uses the
        ''' screen the bounds mostly fall on.
        ''' </summary>
        Private Shared Function FindBestScreenForMainWindowBounds(bounds As Rect, settings As StudioSettings) As Screen
            Dim savedScreen = FindSavedMainWindowScreen(settings)
            If savedScreen IsNot Nothing AndAlso savedScreen.WorkingArea.IntersectsWith(ToDrawingRectangle(bounds)) Then
                Return savedScreen
            End If

            Return Screen.FromRectangle(ToDrawingRectangle(bounds))
        End Function

        ''' <summary>
        ''' Looks up the saved screen by device name first, then by an exact match on the saved
        ''' working area, which helps when device names change. Returns Nothing if neither matches
        ''' or no settings are given.
        ''' </summary>
        Private Shared Function FindSavedMainWindowScreen(settings As StudioSettings) As Screen
            If settings Is Nothing Then Return Nothing

            If Not String.IsNullOrWhiteSpace(settings.MainWindowScreenDeviceName) Then
                Dim byDevice = Screen.AllScreens.FirstOrDefault(Function(screen) String.Equals(screen.DeviceName, settings.MainWindowScreenDeviceName, StringComparison.OrdinalIgnoreCase))
                If byDevice IsNot Nothing Then Return byDevice
            End If

            If settings.MainWindowScreenWorkingAreaLeft.HasValue AndAlso settings.MainWindowScreenWorkingAreaTop.HasValue AndAlso settings.MainWindowScreenWorkingAreaWidth.HasValue AndAlso settings.MainWindowScreenWorkingAreaHeight.HasValue Then
                Dim savedWorkingArea = New System.Drawing.Rectangle(settings.MainWindowScreenWorkingAreaLeft.Value, settings.MainWindowScreenWorkingAreaTop.Value, settings.MainWindowScreenWorkingAreaWidth.Value, settings.MainWindowScreenWorkingAreaHeight.Value)
                Dim byWorkingArea = Screen.AllScreens.FirstOrDefault(Function(screen) screen.WorkingArea = savedWorkingArea)
                If byWorkingArea IsNot Nothing Then Return byWorkingArea
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Falls back to the screen that contains the bounds when no current screen is given. If no
        ''' screen is found, the device name is stored as empty and all working-area fields are
        ''' cleared, so a stale match cannot survive.
        ''' </summary>
        Private Shared Sub SaveMainWindowScreen(settings As StudioSettings, bounds As Rect, currentScreen As Screen)
            Dim targetScreen = If(currentScreen, Screen.FromRectangle(ToDrawingRectangle(bounds)))
            settings.MainWindowScreenDeviceName = If(targetScreen?.DeviceName, String.Empty)

            If targetScreen Is Nothing Then
                settings.MainWindowScreenWorkingAreaLeft = New Integer?()
                settings.MainWindowScreenWorkingAreaTop = New Integer?()
                settings.MainWindowScreenWorkingAreaWidth = New Integer?()
                settings.MainWindowScreenWorkingAreaHeight = New Integer?()
                Return
            End If

            settings.MainWindowScreenWorkingAreaLeft = targetScreen.WorkingArea.Left
            settings.MainWindowScreenWorkingAreaTop = targetScreen.WorkingArea.Top
            settings.MainWindowScreenWorkingAreaWidth = targetScreen.WorkingArea.Width
            settings.MainWindowScreenWorkingAreaHeight = targetScreen.WorkingArea.Height
        End Sub

        ''' <summary>
        ''' Converts WPF bounds to a drawing rectangle using CInt, which rounds. Width and height
        ''' are at least 1, so a 0.4-wide rectangle still becomes 1 wide and can take part in
        ''' intersection tests.
        ''' </summary>
        Private Shared Function ToDrawingRectangle(bounds As Rect) As System.Drawing.Rectangle
            Return New System.Drawing.Rectangle(CInt(bounds.Left), CInt(bounds.Top), Math.Max(1, CInt(bounds.Width)), Math.Max(1, CInt(bounds.Height)))
        End Function

        ''' <summary>
        ''' Asks about active uploads only once: after "Close Anyway", _closeAnywayWithActiveUploads
        ''' stops any later prompt. Cancelling returns before anything is saved. Otherwise the grid
        ''' columns, dock layout and window placement are saved, in that order, before the base
        ''' handler runs.
        ''' </summary>
        Protected Overrides Sub OnClosing(e As CancelEventArgs)
            If Not _isClosing AndAlso Not _closeAnywayWithActiveUploads AndAlso HasActiveStudioOwnedUploads() Then
                If Not ConfirmCloseWithActiveUploads() Then
                    e.Cancel = True
                    Return
                End If

                _closeAnywayWithActiveUploads = True
                CancelStudioOwnedUploadsForClose()
            End If

            SaveDeviceGridColumnLayout()
            PersistDockLayout()
            SaveWindowPlacement()
            MyBase.OnClosing(e)
        End Sub

        Private Function HasActiveStudioOwnedUploads() As Boolean
            Return _uploadService IsNot Nothing AndAlso _uploadService.ActiveUploadCount > 0
        End Function

        Private Function ConfirmCloseWithActiveUploads() As Boolean
            ' Floors the count at 1, so the message never reads "0 uploads" if the count changes
            ' between the check and the dialog.
            Dim activeCount = Math.Max(1, _uploadService.ActiveUploadCount)
            Dim dialog As New Window() With {
                .Title = "Uploads in progress",
                .Owner = Me,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .ResizeMode = ResizeMode.NoResize,
                .SizeToContent = SizeToContent.WidthAndHeight,
                .ShowInTaskbar = False
            }
            dialog.SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")

            Dim contentPanel As New StackPanel() With {
                .Margin = New Thickness(SectionGapSize),
                .MinWidth = 420R,
                .MaxWidth = 520R
            }
            contentPanel.SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")

            contentPanel.Children.Add(New TextBlock() With {
                .Text = If(activeCount = 1, "A Studio-owned upload is still in progress.", $"{activeCount} Studio-owned uploads are still in progress."),
                .FontWeight = FontWeights.SemiBold,
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0R, 0R, 0R, 8R)
            })

            contentPanel.Children.Add(New TextBlock() With {
                .Text = "Closing Alverix Studio will cancel or interrupt unfinished uploads because their source files are on this admin workstation. Server-side tasks that have already started may continue on Alverix Server.",
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0R, 0R, 0R, ScopeSplitterWidth)
            })

            Dim buttonPanel As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right
            }

            ' Stay Open is both the default and the cancel button, so Enter, Escape and closing
            ' the dialog all keep the main window open.
            Dim stayOpenButton As New Button() With {
                .Content = "Stay Open",
                .MinWidth = 92R,
                .Margin = New Thickness(0R, 0R, 8R, 0R),
                .IsDefault = True,
                .IsCancel = True
            }
            AddHandler stayOpenButton.Click, Sub()
                                                 dialog.DialogResult = False
                                             End Sub

            Dim closeAnywayButton As New Button() With {
                .Content = "Close Anyway",
                .MinWidth = 104R
            }
            AddHandler closeAnywayButton.Click, Sub()
                                                    dialog.DialogResult = True
                                                End Sub

            buttonPanel.Children.Add(stayOpenButton)
            buttonPanel.Children.Add(closeAnywayButton)
            contentPanel.Children.Add(buttonPanel)

            dialog.Content = contentPanel
            NativeWindowChromeThemeService.Attach(dialog)
            Dim result = dialog.ShowDialog()
            ' Only an explicit True from "Close Anyway" allows closing. False or Nothing cancels
            ' the close.
            Return result.HasValue AndAlso result.Value
        End Function

        ''' <summary>
        ''' Cancels the shared connection cancellation source. If that source has already been
        ''' disposed, the exception is ignored so closing can continue.
        ''' </summary>
        Private Sub CancelStudioOwnedUploadsForClose()
            Try
                _connectionCancellation.Cancel()
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        ''' <summary>
        ''' Shows or hides the login overlay. A blank title or message leaves the current text in
        ''' place. Opacity is reset to fully visible in both cases.
        ''' </summary>
        Private Sub ApplyLoginGateVisualState(isOpen As Boolean, Optional title As String = "", Optional message As String = "")
            If LoginGateOverlay IsNot Nothing Then
                LoginGateOverlay.Visibility = If(isOpen, Visibility.Visible, Visibility.Collapsed)
            End If

            If isOpen Then
                If LoginGateTitleText IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(title) Then
                    LoginGateTitleText.Text = title
                End If
                If LoginGateMessageText IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(message) Then
                    LoginGateMessageText.Text = message
                End If
            End If

            Opacity = 1R
        End Sub

        ''' <summary>
        ''' Every handler except SetupBeginHandler captures the same settings and password, so each
        ''' step of the two-factor flow, from password to TOTP, recovery code, setup and finalize,
        ''' works with one consistent login. A Nothing password becomes empty.
        ''' </summary>
        Private Sub ConfigureTwoFactorLoginDialog(dialog As LoginDialog, initialSettings As StudioSettings, initialPassword As String)
            Dim normalizedPassword = If(initialPassword, String.Empty)

            dialog.PasswordLoginHandler =
                Function(currentDialog As LoginDialog) As Task(Of AdminConnectionResult)
                    Return HandleLoginDialogPasswordLoginAsync(currentDialog, initialSettings, normalizedPassword)
                End Function

            dialog.TotpVerifyHandler =
                Function(challengeId As Guid, totpCode As String, trustDevice As Boolean) As Task(Of AdminConnectionResult)
                    Return HandleLoginDialogTotpVerifyAsync(challengeId, totpCode, trustDevice, initialSettings, normalizedPassword)
                End Function

            dialog.RecoveryCodeVerifyHandler =
                Function(challengeId As Guid, recoveryCode As String, trustDevice As Boolean) As Task(Of AdminConnectionResult)
                    Return HandleLoginDialogRecoveryCodeVerifyAsync(challengeId, recoveryCode, trustDevice, initialSettings, normalizedPassword)
                End Function

            dialog.SetupBeginHandler =
                Function(challengeId As Guid) As Task(Of AdminTwoFactorSetupBeginResponseDto)
                    Return HandleLoginDialogTwoFactorSetupBeginAsync(challengeId)
                End Function

            dialog.SetupCompleteHandler =
                Function(challengeId As Guid, code As String) As Task(Of AdminConnectionResult)
                    Return HandleLoginDialogTwoFactorSetupCompleteAsync(challengeId, code, initialSettings, normalizedPassword)
                End Function

            dialog.FinalizeAuthenticatedLoginHandler =
                Function(result As AdminConnectionResult) As Task(Of Boolean)
                    Return HandleLoginDialogAuthenticatedResultAsync(result, initialSettings, normalizedPassword)
                End Function
        End Sub

        ''' <summary>
        ''' Saves a trusted device only when the id, the token and the expiry are all present. The
        ''' record is keyed by host, port, username and server thumbprint.
        ''' </summary>
        Private Sub SaveTrustedDeviceResultIfPresent(result As AdminConnectionResult, settings As StudioSettings)
            If result Is Nothing OrElse settings Is Nothing Then Return
            If String.IsNullOrWhiteSpace(result.TrustedDeviceId) OrElse String.IsNullOrWhiteSpace(result.TrustedDeviceToken) Then Return
            If Not result.TrustedDeviceExpiresUtc.HasValue Then Return

            _twoFactorTrustedDeviceStore.Save(settings.ServerHost, settings.AdminPort, settings.LastUsername, result.ServerIdentityThumbprint, result.TrustedDeviceId, result.TrustedDeviceToken, result.TrustedDeviceExpiresUtc.Value, "Alverix Studio")
        End Sub

        Private Shared Function GetCurrentWindowsUserName() As String
            Dim domain = If(Environment.UserDomainName, String.Empty).Trim()
            Dim userName = If(Environment.UserName, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(domain) Then Return userName
            If String.IsNullOrWhiteSpace(userName) Then Return domain
            Return $"{domain}\{userName}"
        End Function

        ''' <summary>
        ''' Turning off RememberCredentials deletes any password saved earlier for this host, port
        ''' and user, rather than just skipping the save.
        ''' </summary>
        Private Sub UpdateSavedCredential(settings As StudioSettings, password As String)
            Dim target = WindowsCredentialStore.BuildAdminCredentialTarget(settings.ServerHost, settings.AdminPort, settings.LastUsername)
            If settings.RememberCredentials Then
                WindowsCredentialStore.SavePassword(target, settings.LastUsername, password)
            Else
                WindowsCredentialStore.DeletePassword(target)
            End If
        End Sub

        ''' <summary>
        ''' After login, a settings area the user is not allowed to view is replaced: the area
        ''' resets to "Server" and the rail moves to Dashboard.
        ''' </summary>
        Private Sub EnsurePostLoginLandingPage()
            If IsSettingsRailSelected() AndAlso Not CanViewSettingsArea(_selectedSettingsArea) Then
                _selectedSettingsArea = "Server"
                SelectRailItem("Dashboard")
            End If
        End Sub

        Private Sub SetServerConnected(status As ServerStatusResponseDto)
            ' Read before the state is overwritten, so work that should happen once per connection
            ' (loading settings data, the banner and the connected line) runs only when entering
            ' the authenticated state.
            Dim wasAlreadyConnected = _connectionState = StudioAdminConnectionState.Authenticated
            _connectionState = StudioAdminConnectionState.Authenticated
            _latestServerStatus = status
            _consoleConnectionLossShown = False
            LogoutButton.IsEnabled = True
            UpdateTrayIdentityText()
            ConnectionStatusText.Text = $"Connected to {_serverEndpointText}"
            StatusText.Text = $"Authenticated. Clients: {status.ConnectedClientCount}; Known devices: {status.KnownDeviceCount}; Uptime: {FormatUptime(status.UptimeSeconds)}."
            ' Re-applies the console dock state for the newly authenticated user.
            RestoreConsoleDockStateForCurrentUser()
            If IsDeviceRailSelected() Then
                UpdateDeviceWorkspaceText()
            End If
            If IsDashboardRailSelected() Then
                LoadDashboardAsync(False)
                StartDashboardAutoRefresh()
            End If
            If IsSettingsRailSelected() Then
                UpdateSettingsAreaVisibility()
                UpdateServerFileCacheManagementVisibility()
                If SettingsMyAccountPage IsNot Nothing AndAlso SettingsMyAccountPage.Visibility = Visibility.Visible Then
                    UpdateMyAccountSettings()
                End If
                ApplySettingsReadOnlyStates()
                If Not wasAlreadyConnected Then
                    If CanViewSettingsArea("Server") Then LoadServerStartupConfigAsync()
                    If CanViewSettingsArea("ExternalTools") Then LoadExternalToolsAsync(Guid.Empty)
                    If CanViewSettingsArea("HardwareSupportLinks") Then LoadHardwareSupportLinksAsync(Guid.Empty)
                    If CanViewSettingsArea("Agent") Then LoadGlobalAgentPolicyAsync()
                End If
            Else
                ' When the settings rail is not selected, external tools are loaded on every call,
                ' not only on a new connection.
                LoadExternalToolsAsync(Guid.Empty)
            End If
            If IsPackagesRailSelected() Then
                LoadPackagesAsync("", "")
            End If
            If IsSecurityPostureRailSelected() AndAlso _securityPosturePanel IsNot Nothing Then
                _securityPosturePanel.LoadAsync()
            End If
            If IsDeploymentsRailSelected() AndAlso _deploymentsOverviewControl IsNot Nothing Then
                _deploymentsOverviewControl.LoadAsync(False)
            End If
            If IsScriptsRailSelected() AndAlso _scriptsPanel IsNot Nothing Then
                _scriptsPanel.LoadAsync(False)
            End If
            If IsSecurityRailSelected() Then
                LoadSecurityManagementAsync()
            End If
            If IsSecurityAccessSettingsSelected() Then
                ShowSettingsSecurityAccess()
            End If
            If IsMonitorRailSelected() Then
                LoadMonitorAsync(False)
            Else
                UpdateMonitorActionStates()
            End If
            UpdateConsoleIntellisenseAvailability()
            StartActiveTasksLiveRefresh()
            UpdateNotificationsEmptyState()
            ' The server banner is shown at most once for the window's lifetime, while the
            ' "Connected to" line is added on each new connection.
            If Not wasAlreadyConnected Then
                If Not _consoleBannerShown Then
                    _consolePane.AppendServerBanner(status.Version)
                    _consoleBannerShown = True
                End If
                _consolePane.AppendStatus($"Connected to Alverix Server {status.MachineName}.")
            End If
        End Sub

    End Class

End Namespace
