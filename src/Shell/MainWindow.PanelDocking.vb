' Manages where the console, the Active Tasks panel and the notifications pane appear in the main
' window: docked in the bottom dock grid, floated in an owned window, or collapsed to a rail or
' restore strip. This code also drives the theme toggle. To move a panel between hosts, the code
' first detaches it from its current parent, because a WPF element can have only one parent, then
' attaches it to the new host. It then calls UpdateLowerDockVisibility and
' UpdatePanelControlStates, which recompute row heights, splitters, restore buttons and enabled
' states from the shared fields. Floating window bounds are saved to the settings store when a
' window is closed or detached, and reapplied, clamped to the screens, when one is created.
' Closing handlers are removed before a window is closed in code, so only a close by the user
' re-docks the panel.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.ViewModels
Imports QRCoder

Namespace Shell
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Releases the console pane from both hosts. The Closing handler is removed before Close so
    ''' that closing the floating window here does not run FloatingConsoleWindow_Closing, which
    ''' would dock the console back at the bottom. Placement is saved and the console is cleared
    ''' from the window before it closes, so the pane is free to be hosted elsewhere.
    ''' </summary>
    Private Sub DetachConsoleFromHosts()
        BottomConsoleHost.Content = Nothing

        If _floatingConsoleWindow IsNot Nothing Then
            RemoveHandler _floatingConsoleWindow.Closing, AddressOf FloatingConsoleWindow_Closing
            SaveConsoleFloatingWindowPlacement(_floatingConsoleWindow)
            _floatingConsoleWindow.ClearConsole()
            _floatingConsoleWindow.Close()
            _floatingConsoleWindow = Nothing
        End If
    End Sub

    Private Sub ShowFloatingConsole()
        ' Manual startup location makes WPF use the Left and Top set by
        ' ApplyFloatingWindowPlacement, which sizes the window from saved settings or the
        ' defaults. The Closing handler is attached before Show so that a close by the user
        ' returns the console to the bottom dock.
        _floatingConsoleWindow = New ConsoleFloatingWindow() With {
            .Owner = Me,
            .Width = DefaultFloatingConsoleWidth,
            .Height = DefaultFloatingConsoleHeight,
            .WindowStartupLocation = WindowStartupLocation.Manual
        }
        NativeWindowChromeThemeService.Attach(_floatingConsoleWindow)
        ApplyFloatingWindowPlacement(_floatingConsoleWindow, _settingsStore.Load().ConsoleFloatingWindow, DefaultFloatingConsoleWidth, DefaultFloatingConsoleHeight)
        AddHandler _floatingConsoleWindow.Closing, AddressOf FloatingConsoleWindow_Closing
        _floatingConsoleWindow.SetConsole(_consolePane)
        _floatingConsoleWindow.Show()
    End Sub

    ''' <summary>
    ''' Runs when the user closes the floating console; code paths remove this handler before
    ''' closing. It saves the bounds, takes the console back out of the window and clears the field,
    ''' then requests the docked-bottom console state.
    ''' </summary>
    Private Sub FloatingConsoleWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim window = TryCast(sender, ConsoleFloatingWindow)
        If window IsNot Nothing Then
            RemoveHandler window.Closing, AddressOf FloatingConsoleWindow_Closing
            SaveConsoleFloatingWindowPlacement(window)
            window.ClearConsole()
        End If

        _floatingConsoleWindow = Nothing
        ApplyConsoleState(ConsoleDockState.DockedBottom)
    End Sub

    Private Sub ActiveTasksDockBottomButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DockActiveTasksPanel()
    End Sub

    Private Sub ActiveTasksFloatButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        FloatActiveTasksPanel()
    End Sub

    Private Sub ActiveTasksCollapseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CollapseActiveTasksPanel()
    End Sub

    Private Sub RestoreActiveTasksButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DockActiveTasksPanel()
    End Sub

    Private Sub NotificationsCollapseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CollapseNotificationsPane()
    End Sub

    Private Sub NotificationsExpandButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ExpandNotificationsPane()
    End Sub

    Private Sub NotificationsSplitter_DragStarted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragStartedEventArgs)
        _notificationsSplitterDragInProgress = True
        ' Remembers the expanded width at the start of a drag so that a drag ending in a collapse
        ' can restore it. Widths at or below the collapsed rail width are not recorded.
        If _isNotificationsExpanded AndAlso NotificationsPaneColumn.ActualWidth > NotificationsCollapsedWidth Then _previousNotificationsWidth = NotificationsPaneColumn.ActualWidth
    End Sub

    ''' <summary>
    ''' Decides the pane state from where the drag ended, with a dead band between 46 and 52.
    ''' Dragging a collapsed pane wider than 52 expands it, and Expand raises the width to at least
    ''' 240, so a drop at 100 expands to 240. Dragging an expanded pane to 46 or less collapses it.
    ''' Otherwise the dropped width, floored at 240, becomes the width to restore later.
    ''' </summary>
    Private Sub NotificationsSplitter_DragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs)
        _notificationsSplitterDragInProgress = False
        If Not _isNotificationsExpanded AndAlso NotificationsPaneColumn.ActualWidth > 52 Then
            _previousNotificationsWidth = NotificationsPaneColumn.ActualWidth
            ExpandNotificationsPane()
        ElseIf _isNotificationsExpanded AndAlso NotificationsPaneColumn.ActualWidth <= 46 Then
            ' CollapseNotificationsPane overwrites the remembered width with the current, already
            ' tiny, width floored at 240. The pre-drag width is therefore saved here and put back
            ' afterwards: a pane that was 320 before being dragged to 40 re-expands to 320, not
            ' 240.
            Dim widthBeforeDrag = _previousNotificationsWidth
            CollapseNotificationsPane()
            _previousNotificationsWidth = widthBeforeDrag
        ElseIf _isNotificationsExpanded Then
            _previousNotificationsWidth = Math.Max(240, NotificationsPaneColumn.ActualWidth)
        End If
    End Sub

    Private Sub NotificationsSplitter_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If _isNotificationsExpanded Then CollapseNotificationsPane() Else ExpandNotificationsPane()
    End Sub

    ''' <summary>
    ''' Keeps the pane visible but swaps its content for the narrow rail. The splitter stays visible
    ''' so it can still be dragged or double-clicked to expand again.
    ''' </summary>
    Private Sub CollapseNotificationsPane()
        ' The current width is remembered, floored at 240, only while the column has a positive
        ' width, so re-expanding returns to about the last visible size.
        If NotificationsPaneColumn.Width.Value > 0 Then _previousNotificationsWidth = Math.Max(240, NotificationsPaneColumn.ActualWidth)
        _isNotificationsExpanded = False
        NotificationsPaneColumn.Width = New GridLength(NotificationsCollapsedWidth)
        NotificationsSplitterColumn.Width = New GridLength(SectionGapSize)
        NotificationsPane.Visibility = Visibility.Visible
        NotificationsExpandedContent.Visibility = Visibility.Collapsed
        NotificationsCollapsedRail.Visibility = Visibility.Visible
        NotificationsSplitter.Visibility = Visibility.Visible
        NotificationsSplitter.ToolTip = "Drag or double-click to expand notifications."
        UpdateNotificationsEmptyState()
    End Sub

    Private Sub ExpandNotificationsPane()
        _isNotificationsExpanded = True
        ' Restores the remembered width, never less than 240.
        NotificationsPaneColumn.Width = New GridLength(Math.Max(240, _previousNotificationsWidth))
        NotificationsSplitterColumn.Width = New GridLength(SectionGapSize)
        NotificationsPane.Visibility = Visibility.Visible
        NotificationsCollapsedRail.Visibility = Visibility.Collapsed
        NotificationsExpandedContent.Visibility = Visibility.Visible
        NotificationsSplitter.Visibility = Visibility.Visible
        NotificationsSplitter.ToolTip = "Drag to resize notifications. Double-click to collapse."
        UpdateNotificationsEmptyState()
    End Sub

    ''' <summary>
    ''' Puts Active Tasks back in the bottom dock. Any floating window is closed first, which
    ''' releases the panel as its content, so AttachActiveTasksToDockHost can add it to
    ''' BottomDockHost once it has no other parent.
    ''' </summary>
    Private Sub DockActiveTasksPanel()
        _activeTasksCollapsed = False
        DetachActiveTasksFloatingWindow()
        AttachActiveTasksToDockHost()
        ActiveTasksDockPanel.Visibility = Visibility.Visible
        StatusText.Text = "Active Tasks docked bottom."
        UpdateLowerDockVisibility()
        UpdatePanelControlStates()
    End Sub

    ''' <summary>
    ''' Moves Active Tasks into a new owned window. An existing floating window is closed and the
    ''' panel is removed from its current parent before it becomes the new window's Content, since
    ''' the panel can have only one parent.
    ''' </summary>
    Private Sub FloatActiveTasksPanel()
        _activeTasksCollapsed = False
        DetachActiveTasksFloatingWindow()
        DetachActiveTasksPanelFromParent()
        _floatingActiveTasksWindow = New Window() With {
            .Owner = Me,
            .Title = "Active Tasks",
            .Width = DefaultFloatingActiveTasksWidth,
            .Height = DefaultFloatingActiveTasksHeight,
            .MinWidth = 520,
            .MinHeight = DefaultConsoleHeight,
            .WindowStartupLocation = WindowStartupLocation.Manual,
            .Content = ActiveTasksDockPanel
        }
        ' A resource reference, rather than a fixed brush, lets the background follow theme
        ' changes while the window is open.
        _floatingActiveTasksWindow.SetResourceReference(Control.BackgroundProperty, "WindowBackgroundBrush")
        NativeWindowChromeThemeService.Attach(_floatingActiveTasksWindow)
        ' Placement is applied after MinWidth and MinHeight are set, because
        ' ApplyFloatingWindowPlacement floors the saved size at those minimums.
        ApplyFloatingWindowPlacement(_floatingActiveTasksWindow, _settingsStore.Load().ActiveTasksFloatingWindow, DefaultFloatingActiveTasksWidth, DefaultFloatingActiveTasksHeight)
        AddHandler _floatingActiveTasksWindow.Closing, AddressOf FloatingActiveTasksWindow_Closing
        _floatingActiveTasksWindow.Show()
        StatusText.Text = "Active Tasks floating in an owned WPF window."
        UpdateLowerDockVisibility()
        UpdatePanelControlStates()
    End Sub

    ''' <summary>
    ''' Hides the panel and shows its restore button. If the panel was floating, closing the window
    ''' leaves it without a parent; if it was docked, it stays in BottomDockHost, hidden.
    ''' </summary>
    Private Sub CollapseActiveTasksPanel()
        _activeTasksCollapsed = True
        DetachActiveTasksFloatingWindow()
        ActiveTasksDockPanel.Visibility = Visibility.Collapsed
        StatusText.Text = "Active Tasks collapsed."
        UpdateLowerDockVisibility()
        UpdatePanelControlStates()
    End Sub

    ''' <summary>
    ''' Collapses Active Tasks while the Tasks module is shown and records the prior state for
    ''' restoring. It does nothing if the panel is already minimized for the module or already
    ''' collapsed, so a panel the user collapsed is not marked for restore.
    ''' </summary>
    Private Sub MinimizeActiveTasksPanelForTasksModule()
        If Not _activeTasksTemporarilyMinimizedForTasks AndAlso Not _activeTasksCollapsed Then
            _activeTasksStateBeforeTasksModule = GetActiveTasksDockStateName()
            _activeTasksTemporarilyMinimizedForTasks = True
            CollapseActiveTasksPanel()
        End If
    End Sub

    ''' <summary>
    ''' Undoes MinimizeActiveTasksPanelForTasksModule once, then clears the flag. A floating state
    ''' is restored only if the saved window bounds still intersect a monitor's working area;
    ''' otherwise the panel is docked. Any other unrecognised state name also docks it.
    ''' </summary>
    Private Sub RestoreActiveTasksPanelAfterTasksModule()
        If Not _activeTasksTemporarilyMinimizedForTasks Then Return

        _activeTasksTemporarilyMinimizedForTasks = False

        Dim dockStateName = NormalizeDockStateName(_activeTasksStateBeforeTasksModule)
        If String.Equals(dockStateName, "Floating", StringComparison.OrdinalIgnoreCase) Then
            If IsSavedPlacementReachable(_settingsStore.Load().ActiveTasksFloatingWindow, DefaultFloatingActiveTasksWidth, DefaultFloatingActiveTasksHeight) Then
                FloatActiveTasksPanel()
            Else
                DockActiveTasksPanel()
            End If
        ElseIf String.Equals(dockStateName, "Collapsed", StringComparison.OrdinalIgnoreCase) Then
            CollapseActiveTasksPanel()
        Else
            DockActiveTasksPanel()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the user closes the floating Active Tasks window. The field is cleared before
    ''' DockActiveTasksPanel is called, so that its call to DetachActiveTasksFloatingWindow finds no
    ''' window and does not try to close the one already closing.
    ''' </summary>
    Private Sub FloatingActiveTasksWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim window = TryCast(sender, Window)
        If window IsNot Nothing Then
            RemoveHandler window.Closing, AddressOf FloatingActiveTasksWindow_Closing
            SaveActiveTasksFloatingWindowPlacement(window)
            window.Content = Nothing
        End If

        _floatingActiveTasksWindow = Nothing
        DockActiveTasksPanel()
    End Sub

    ''' <summary>
    ''' Closes the floating window from code. Removing the Closing handler first stops
    ''' FloatingActiveTasksWindow_Closing from re-docking the panel while the caller is moving it
    ''' elsewhere. Clearing Content frees the panel for its next host.
    ''' </summary>
    Private Sub DetachActiveTasksFloatingWindow()
        If _floatingActiveTasksWindow IsNot Nothing Then
            RemoveHandler _floatingActiveTasksWindow.Closing, AddressOf FloatingActiveTasksWindow_Closing
            SaveActiveTasksFloatingWindowPlacement(_floatingActiveTasksWindow)
            _floatingActiveTasksWindow.Content = Nothing
            _floatingActiveTasksWindow.Close()
            _floatingActiveTasksWindow = Nothing
        End If
    End Sub

    Private Sub SaveConsoleFloatingWindowPlacement(ByVal window As Window)
        SaveFloatingWindowPlacement(window, Sub(settings, placement) settings.ConsoleFloatingWindow = placement)
    End Sub

    Private Sub SaveActiveTasksFloatingWindowPlacement(ByVal window As Window)
        SaveFloatingWindowPlacement(window, Sub(settings, placement) settings.ActiveTasksFloatingWindow = placement)
    End Sub

    ''' <summary>
    ''' Stores a window's normal-state bounds under the settings property chosen by setPlacement.
    ''' The settings are loaded first so that all other values are kept when saving.
    ''' </summary>
    Private Sub SaveFloatingWindowPlacement(ByVal window As Window, ByVal setPlacement As Action(Of StudioSettings, StudioWindowPlacement))
        If window Is Nothing Then
            Return
        End If

        ' A maximized or minimized window reports its normal-size bounds through RestoreBounds, so
        ' a window closed while maximized reopens at its normal size.
        Dim bounds = If(window.WindowState = WindowState.Normal, New Rect(window.Left, window.Top, window.Width, window.Height), window.RestoreBounds)
        ' Non-positive sizes, such as those of an empty RestoreBounds, are not saved, so the
        ' earlier stored placement stays in place.
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then
            Return
        End If

        Dim settings = _settingsStore.Load()
        setPlacement(settings, New StudioWindowPlacement With {
            .Left = bounds.Left,
            .Top = bounds.Top,
            .Width = bounds.Width,
            .Height = bounds.Height
        })
        _settingsStore.Save(settings)
    End Sub

    ''' <summary>
    ''' Sizes and positions a floating window from the saved placement or from defaults. Each
    ''' dimension is floored at the window's minimum and capped at the virtual screen size, but not
    ''' below the minimum. For example, a saved width of 3000 on a 1920-wide virtual screen with
    ''' MinWidth 520 becomes 1920.
    ''' </summary>
    Private Sub ApplyFloatingWindowPlacement(ByVal window As Window, ByVal placement As StudioWindowPlacement, ByVal defaultWidth As Double, ByVal defaultHeight As Double)
        If window Is Nothing Then
            Return
        End If

        Dim width = Math.Max(window.MinWidth, If(placement?.Width, defaultWidth))
        Dim height = Math.Max(window.MinHeight, If(placement?.Height, defaultHeight))
        Dim maxWidth = Math.Max(window.MinWidth, SystemParameters.VirtualScreenWidth)
        Dim maxHeight = Math.Max(window.MinHeight, SystemParameters.VirtualScreenHeight)
        width = Math.Min(width, maxWidth)
        height = Math.Min(height, maxHeight)

        ' The saved position is used only when both Left and Top exist and the resized rectangle
        ' fits inside the virtual screen. Otherwise the window is centered over the main window.
        If placement IsNot Nothing AndAlso placement.Left.HasValue AndAlso placement.Top.HasValue Then
            Dim bounds = New Rect(placement.Left.Value, placement.Top.Value, width, height)
            If IsWithinVirtualScreen(bounds) Then
                window.Width = width
                window.Height = height
                window.Left = bounds.Left
                window.Top = bounds.Top
                Return
            End If
        End If

        Dim centeredBounds = CenterBoundsOverMainWindow(width, height)
        window.Width = centeredBounds.Width
        window.Height = centeredBounds.Height
        window.Left = centeredBounds.Left
        window.Top = centeredBounds.Top
    End Sub

    ''' <summary>
    ''' Tests only the top-left and bottom-right corners against the bounding rectangle that spans
    ''' all monitors.
    ''' </summary>
    Private Shared Function IsWithinVirtualScreen(ByVal bounds As Rect) As Boolean
        Dim virtualScreen = New Rect(SystemParameters.VirtualScreenLeft,
                                     SystemParameters.VirtualScreenTop,
                                     SystemParameters.VirtualScreenWidth,
                                     SystemParameters.VirtualScreenHeight)
        Return virtualScreen.Contains(bounds.TopLeft) AndAlso virtualScreen.Contains(bounds.BottomRight)
    End Function

    ''' <summary>
    ''' Decides whether a saved floating placement would appear on a monitor. A missing Left or Top
    ''' means not reachable. Size is floored at 120 by 80, and the rectangle only has to intersect
    ''' one screen's working area, so a partly visible window counts as reachable.
    ''' </summary>
    Private Shared Function IsSavedPlacementReachable(ByVal placement As StudioWindowPlacement,
                                                      ByVal defaultWidth As Double,
                                                      ByVal defaultHeight As Double) As Boolean
        If placement Is Nothing OrElse Not placement.Left.HasValue OrElse Not placement.Top.HasValue Then
            Return False
        End If

        Dim width = Math.Max(120, placement.Width.GetValueOrDefault(defaultWidth))
        Dim height = Math.Max(80, placement.Height.GetValueOrDefault(defaultHeight))
        Dim bounds = New Rect(placement.Left.Value,
                              placement.Top.Value,
                              width,
                              height)
        Dim drawingBounds = ToDrawingRectangle(bounds)

        Return Forms.Screen.AllScreens.Any(Function(screen) screen.WorkingArea.IntersectsWith(drawingBounds))
    End Function

    ''' <summary>
    ''' Chooses the rectangle to center over: the main window's current bounds when it is in normal
    ''' state with a positive size, else its RestoreBounds, else the primary work area. With a
    ''' parent at Left 100 and Width 1200, an 800-wide window gets Left 100 + (1200 - 800) / 2 =
    ''' 300, before clamping to the virtual screen.
    ''' </summary>
    Private Function CenterBoundsOverMainWindow(ByVal width As Double, ByVal height As Double) As Rect
        Dim parentBounds As Rect
        If WindowState = WindowState.Normal AndAlso Me.Width > 0 AndAlso Me.Height > 0 Then
            parentBounds = New Rect(Left, Top, Me.Width, Me.Height)
        ElseIf RestoreBounds.Width > 0 AndAlso RestoreBounds.Height > 0 Then
            parentBounds = RestoreBounds
        Else
            parentBounds = New Rect(SystemParameters.WorkArea.Left,
                                    SystemParameters.WorkArea.Top,
                                    SystemParameters.WorkArea.Width,
                                    SystemParameters.WorkArea.Height)
        End If

        Dim centeredLeft = parentBounds.Left + (parentBounds.Width - width) / 2
        Dim centeredTop = parentBounds.Top + (parentBounds.Height - height) / 2
        Return KeepBoundsWithinVirtualScreen(New Rect(centeredLeft, centeredTop, width, height))
    End Function

    ''' <summary>
    ''' Shrinks the rectangle to the virtual screen size, then slides it inside. On a virtual screen
    ''' from 0 to 1920, an 800-wide rectangle at Left 1500 becomes Min(1500, 1120) = 1120, and one
    ''' at Left -50 becomes 0.
    ''' </summary>
    Private Shared Function KeepBoundsWithinVirtualScreen(ByVal bounds As Rect) As Rect
        Dim virtualLeft = SystemParameters.VirtualScreenLeft
        Dim virtualTop = SystemParameters.VirtualScreenTop
        Dim virtualRight = virtualLeft + SystemParameters.VirtualScreenWidth
        Dim virtualBottom = virtualTop + SystemParameters.VirtualScreenHeight
        Dim width = Math.Min(bounds.Width, SystemParameters.VirtualScreenWidth)
        Dim height = Math.Min(bounds.Height, SystemParameters.VirtualScreenHeight)
        Dim left = Math.Max(virtualLeft, Math.Min(bounds.Left, virtualRight - width))
        Dim top = Math.Max(virtualTop, Math.Min(bounds.Top, virtualBottom - height))
        Return New Rect(left, top, width, height)
    End Function

    Private Sub AttachActiveTasksToDockHost()
        ' Removing the panel from its parent first, even when that parent is BottomDockHost, means
        ' it is added exactly once before Grid.SetRow places it in row 0.
        DetachActiveTasksPanelFromParent()
        If Not BottomDockHost.Children.Contains(ActiveTasksDockPanel) Then BottomDockHost.Children.Add(ActiveTasksDockPanel)
        Grid.SetRow(ActiveTasksDockPanel, 0)
    End Sub

    ''' <summary>
    ''' Handles the two kinds of parent the panel is placed in: a Panel such as BottomDockHost, or a
    ''' ContentControl such as the floating Window. Any other parent type is left unchanged.
    ''' </summary>
    Private Sub DetachActiveTasksPanelFromParent()
        Dim parentPanel = TryCast(ActiveTasksDockPanel.Parent, Panel)
        If parentPanel IsNot Nothing Then
            parentPanel.Children.Remove(ActiveTasksDockPanel)
            Return
        End If

        Dim parentContentControl = TryCast(ActiveTasksDockPanel.Parent, ContentControl)
        If parentContentControl IsNot Nothing Then parentContentControl.Content = Nothing
    End Sub

    ''' <summary>
    ''' Recomputes the whole bottom dock from the current state, so it can be called after any move.
    ''' Active Tasks counts as docked only when it is not collapsed and BottomDockHost is actually
    ''' its parent. The dock row and its splitter appear when either panel is docked, and the lower
    ''' splitter only when both are; each docked panel's row gets an equal star share.
    ''' </summary>
    Private Sub UpdateLowerDockVisibility()
        Dim consoleVisible = _consoleState = ConsoleDockState.DockedBottom
        Dim activeTasksDockedBottom = Not _activeTasksCollapsed AndAlso Object.ReferenceEquals(ActiveTasksDockPanel.Parent, BottomDockHost)
        Dim activeTasksFloating = _floatingActiveTasksWindow IsNot Nothing
        Dim showLowerDock = consoleVisible OrElse activeTasksDockedBottom

        BottomSplitterRow.Height = If(showLowerDock, New GridLength(SectionGapSize), New GridLength(0))
        If showLowerDock Then
            ' When both panels share the dock, the floating Active Tasks default height is used as
            ' the starting height; otherwise the console default is used. Either applies only if
            ' the row is currently shorter than 120 or zero, so a height the user dragged is kept.
            Dim defaultLowerDockHeight = If(consoleVisible AndAlso activeTasksDockedBottom, DefaultFloatingActiveTasksHeight, DefaultConsoleHeight)
            PreserveOrInitializeDockRowHeight(BottomDockRow, defaultLowerDockHeight, 120)
        Else
            BottomDockRow.Height = New GridLength(0)
        End If
        BottomSplitter.Visibility = If(showLowerDock, Visibility.Visible, Visibility.Collapsed)
        BottomDockHost.Visibility = If(showLowerDock, Visibility.Visible, Visibility.Collapsed)

        If consoleVisible Then
            PreserveOrInitializeDockRowHeight(ConsoleDockPanelRow, 1, 80, GridUnitType.Star)
        Else
            ConsoleDockPanelRow.Height = New GridLength(0)
        End If
        BottomConsoleHost.Visibility = If(consoleVisible, Visibility.Visible, Visibility.Collapsed)
        ' The console pane is put back into the bottom host only when the console is docked and
        ' the host is empty, since DetachConsoleFromHosts clears it.
        If consoleVisible AndAlso BottomConsoleHost.Content Is Nothing Then BottomConsoleHost.Content = _consolePane

        If activeTasksDockedBottom Then
            PreserveOrInitializeDockRowHeight(ActiveTasksDockPanelRow, 1, 80, GridUnitType.Star)
        Else
            ActiveTasksDockPanelRow.Height = New GridLength(0)
        End If
        ActiveTasksDockPanel.Visibility = If(activeTasksDockedBottom OrElse activeTasksFloating, Visibility.Visible, Visibility.Collapsed)

        LowerPanelSplitterRow.Height = If(consoleVisible AndAlso activeTasksDockedBottom, New GridLength(SectionGapSize), New GridLength(0))
        LowerPanelSplitter.Visibility = If(consoleVisible AndAlso activeTasksDockedBottom, Visibility.Visible, Visibility.Collapsed)

        ' A console restore button is offered when the console is collapsed, or when its state
        ' says floating but no floating window exists, so the console can still be brought back.
        Dim showConsoleRestore = CanUseConsole() AndAlso
            (_consoleState = ConsoleDockState.Collapsed OrElse
             (_consoleState = ConsoleDockState.Floating AndAlso _floatingConsoleWindow Is Nothing))
        Dim showActiveTasksRestore = _activeTasksCollapsed

        RestoreConsoleButton.Visibility = If(showConsoleRestore, Visibility.Visible, Visibility.Collapsed)
        RestoreActiveTasksButton.Visibility = If(showActiveTasksRestore, Visibility.Visible, Visibility.Collapsed)
        ' The restore strip takes a 38-pixel row only while at least one restore button is
        ' visible.
        RestoreStripRow.Height = If(showConsoleRestore OrElse showActiveTasksRestore, New GridLength(38), New GridLength(0))
        RestoreStrip.Visibility = If(showConsoleRestore OrElse showActiveTasksRestore, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Resets a row to its default only when it looks unset: a Height of 0, or an ActualHeight
    ''' below the minimum. ActualHeight comes from the last layout pass, so a row that was hidden at
    ''' height 0 gets the default when shown again. A row the user resized to 300 keeps that height.
    ''' </summary>
    Private Shared Sub PreserveOrInitializeDockRowHeight(ByVal row As RowDefinition,
                                                         ByVal defaultValue As Double,
                                                         ByVal minimumActualHeight As Double,
                                                         Optional ByVal defaultUnit As GridUnitType = GridUnitType.Pixel)
        If row Is Nothing Then
            Return
        End If

        If row.ActualHeight < minimumActualHeight OrElse row.Height.Value <= 0 Then
            row.Height = New GridLength(defaultValue, defaultUnit)
        End If
    End Sub

    ''' <summary>
    ''' Syncs the panel buttons with where each panel is. Dock is disabled once docked and Float
    ''' once floating. Collapse is enabled only while Active Tasks is docked at the bottom.
    ''' </summary>
    Private Sub UpdatePanelControlStates()
        Dim consoleDocked = _consoleState = ConsoleDockState.DockedBottom
        _consolePane.SetPanelState(consoleDocked, _consoleState = ConsoleDockState.Floating)

        Dim activeTasksDockedBottom = Not _activeTasksCollapsed AndAlso Object.ReferenceEquals(ActiveTasksDockPanel.Parent, BottomDockHost)
        Dim activeTasksFloating = _floatingActiveTasksWindow IsNot Nothing
        ActiveTasksDockBottomButton.IsEnabled = Not activeTasksDockedBottom
        ActiveTasksFloatButton.IsEnabled = Not activeTasksFloating
        ActiveTasksCollapseButton.IsEnabled = activeTasksDockedBottom
    End Sub

    ''' <summary>
    ''' Handles a click on the theme toggle. The re-entry flag ignores the Checked events raised
    ''' when UpdateThemeModeButtons sets IsChecked in code. While a network scan runs, the change is
    ''' refused and the buttons are reset to the current mode. An unchanged mode is ignored; a new
    ''' one is saved, applied and mirrored to the settings page if that page is visible.
    ''' </summary>
    Private Sub ThemeModeButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _isUpdatingThemeModeButtons Then Return
        If IsNetworkScanRunning() Then
            UpdateThemeModeButtons()
            Return
        End If

        Dim selectedThemeMode = GetSelectedThemeMode()
        If String.Equals(selectedThemeMode, _themeMode, StringComparison.Ordinal) Then Return
        _themeMode = selectedThemeMode

        Dim settings = _settingsStore.Load()
        settings.ThemeMode = _themeMode
        _settingsStore.Save(settings)
        StudioThemeManager.ApplyTheme(_themeMode)
        UpdateThemeModeButtons()
        If SettingsStudioPage IsNot Nothing AndAlso SettingsStudioPage.Visibility = Visibility.Visible Then
            ' The loading flag is raised only around the selector update and is lowered in Finally
            ' even if the selection throws.
            _isLoadingStudioSettingsControls = True
            Try
                SelectStudioThemeMode(_themeMode)
            Finally
                _isLoadingStudioSettingsControls = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Dark and Light are checked in that order; when neither is checked, System is returned.
    ''' </summary>
    Private Function GetSelectedThemeMode() As String
        If ThemeDarkButton.IsChecked.GetValueOrDefault(False) Then Return "Dark"
        If ThemeLightButton.IsChecked.GetValueOrDefault(False) Then Return "Light"
        Return "System"
    End Function

    ''' <summary>
    ''' Sets all three toggles and moves the thumb to column 0, 1 or 2 for Dark, System or Light.
    ''' The flag stays set throughout so ThemeModeButton_Checked ignores these changes, and it is
    ''' cleared in Finally.
    ''' </summary>
    Private Sub UpdateThemeModeButtons()
        _isUpdatingThemeModeButtons = True
        Try
            Dim normalizedThemeMode = StudioThemeManager.NormalizeThemeMode(_themeMode)
            ThemeDarkButton.IsChecked = String.Equals(normalizedThemeMode, "Dark", StringComparison.Ordinal)
            ThemeSystemButton.IsChecked = String.Equals(normalizedThemeMode, "System", StringComparison.Ordinal)
            ThemeLightButton.IsChecked = String.Equals(normalizedThemeMode, "Light", StringComparison.Ordinal)
            Grid.SetColumn(ThemeModeThumb, GetThemeModeColumn(normalizedThemeMode))
            UpdateThemeControlsAvailability()
        Finally
            _isUpdatingThemeModeButtons = False
        End Try
    End Sub

    Private Function IsNetworkScanRunning() As Boolean
        ' Counts a scan as running while a start is in progress or a cancellation source is held.
        Return _scanStartInProgress OrElse _scanCancellation IsNot Nothing
    End Function

    ''' <summary>
    ''' Disables every theme control during a scan and shows the scan tooltip on each. When no scan
    ''' is running, the buttons get their normal tooltips and the combo box gets none. Each control
    ''' is null-checked before use.
    ''' </summary>
    Private Sub UpdateThemeControlsAvailability()
        Dim disabled = IsNetworkScanRunning()
        Dim disabledToolTip As Object = If(disabled, ThemeDisabledDuringScanToolTip, Nothing)

        If ThemeDarkButton IsNot Nothing Then
            ThemeDarkButton.IsEnabled = Not disabled
            ThemeDarkButton.ToolTip = If(disabled, disabledToolTip, "Dark mode")
        End If

        If ThemeSystemButton IsNot Nothing Then
            ThemeSystemButton.IsEnabled = Not disabled
            ThemeSystemButton.ToolTip = If(disabled, disabledToolTip, "Follow Windows theme")
        End If

        If ThemeLightButton IsNot Nothing Then
            ThemeLightButton.IsEnabled = Not disabled
            ThemeLightButton.ToolTip = If(disabled, disabledToolTip, "Light mode")
        End If

        If StudioThemeModeComboBox IsNot Nothing Then
            StudioThemeModeComboBox.IsEnabled = Not disabled
            StudioThemeModeComboBox.ToolTip = If(disabled, disabledToolTip, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Any mode other than Dark or Light, including System, maps to the middle column.
    ''' </summary>
    Private Shared Function GetThemeModeColumn(ByVal themeMode As String) As Integer
        If String.Equals(themeMode, "Dark", StringComparison.Ordinal) Then Return 0
        If String.Equals(themeMode, "Light", StringComparison.Ordinal) Then Return 2
        Return 1
    End Function

    ''' <summary>
    ''' Reapplies the theme when the Windows general or visual-style preferences change, but only in
    ''' System mode. The work is queued on this window's dispatcher at Background priority. The
    ''' lambda reads _themeMode when it runs, so it applies whatever mode is current at that moment.
    ''' </summary>
    Private Sub SystemEvents_UserPreferenceChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.UserPreferenceChangedEventArgs)
        If e.Category = Microsoft.Win32.UserPreferenceCategory.General OrElse
           e.Category = Microsoft.Win32.UserPreferenceCategory.VisualStyle Then
            If String.Equals(StudioThemeManager.NormalizeThemeMode(_themeMode), "System", StringComparison.Ordinal) Then
                Dispatcher.BeginInvoke(New Action(Sub()
                                                        StudioThemeManager.ApplyTheme(_themeMode)
                                                    End Sub), DispatcherPriority.Background)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the shell to its default layout: Devices rail, default group, and an expanded scope
    ''' pane at its default width. Both bottom panels are docked and notifications are expanded,
    ''' then the layout is persisted. The bottom dock row is set before docking so that the preserve
    ''' check in UpdateLowerDockVisibility finds a positive height. Notifications expand to their
    ''' last remembered width, floored at 240, rather than to a fixed default.
    ''' </summary>
    Private Sub ResetLayoutButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SearchBox.Text = String.Empty
        SelectRailItem("Devices")
        SelectDefaultGroupsPaneItem()
        SetScopeExpanded(True)
        _previousScopeWidth = DefaultScopeWidth
        ScopePaneColumn.Width = New GridLength(DefaultScopeWidth)
        BottomDockRow.Height = New GridLength(DefaultConsoleHeight)
        _previousDockedState = ConsoleDockState.DockedBottom
        DockActiveTasksPanel()
        ApplyConsoleState(ConsoleDockState.DockedBottom)
        ExpandNotificationsPane()
        PersistDockLayout()
        UpdateStatus()
    End Sub
End Class
End Namespace
