Imports System.Windows.Interop
Imports Screen = System.Windows.Forms.Screen

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Runs once, when the window is first shown: the saved dock layout is applied, then the
        ''' sign-in gate opens and tries the saved credentials.
        ''' </summary>
        Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
            If Not _savedDockLayoutApplied Then
                _savedDockLayoutApplied = True
                ApplySavedDockLayout(_settingsStore.Load())
            End If

            If _autoLoginAttempted Then Return
            _autoLoginAttempted = True
            Await ShowAuthenticationGateAsync(True, String.Empty)
        End Sub

        ''' <summary>
        ''' The window handle exists from here on: the horizontal-wheel hook is attached, and a
        ''' maximize asked for by RestoreWindowPlacement is applied now that Left and Top have
        ''' chosen the screen.
        ''' </summary>
        Private Sub MainWindow_SourceInitialized(sender As Object, e As EventArgs)
            _mainWindowHwndSource = HwndSource.FromHwnd(New WindowInteropHelper(Me).Handle)
            _mainWindowHwndSource?.AddHook(AddressOf MainWindow_WndProc)

            If _maximizeMainWindowAfterRestore Then
                _maximizeMainWindowAfterRestore = False
                WindowState = WindowState.Maximized
            End If
        End Sub

        Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            ' A taller or shorter window changes how much of the rail fits.
            UpdateRailOverflowIndicators()
        End Sub

        ''' <summary>
        ''' Nothing until the window has a handle; SaveMainWindowScreen then finds the screen from
        ''' the bounds.
        ''' </summary>
        Private Function GetCurrentMainWindowScreen() As Screen
            Dim handle = New WindowInteropHelper(Me).Handle
            If handle = IntPtr.Zero Then Return Nothing
            Return Screen.FromHandle(handle)
        End Function

        Private Sub PlacePackagesPanelInWorkspaceArea()
            PlacePanelInWorkspaceArea(PackagesPanel)
        End Sub

        Private Sub PlaceSecurityPosturePanelInWorkspaceArea()
            PlacePanelInWorkspaceArea(_securityPosturePanel)
        End Sub

        Private Sub PlaceScriptsPanelInWorkspaceArea()
            PlacePanelInWorkspaceArea(_scriptsPanel)
        End Sub

        ''' <summary>
        ''' The same placement as PlaceInventoryPanelInWorkspaceArea: both workspace columns of the
        ''' row below the search box, collapsed until its module is shown.
        ''' </summary>
        Private Sub PlacePanelInWorkspaceArea(panel As FrameworkElement)
            If panel Is Nothing OrElse WorkspaceContentGrid Is Nothing Then Return

            Dim parent = TryCast(panel.Parent, Panel)
            If parent IsNot Nothing Then
                parent.Children.Remove(panel)
            End If

            Grid.SetColumn(panel, 0)
            Grid.SetColumnSpan(panel, 2)
            Grid.SetRow(panel, 1)
            Grid.SetRowSpan(panel, 1)
            panel.Visibility = Visibility.Collapsed
            WorkspaceContentGrid.Children.Add(panel)
        End Sub

    End Class

End Namespace
