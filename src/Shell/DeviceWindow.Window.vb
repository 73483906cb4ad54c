Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

#Region "Section scrolling"

    ''' <summary>
    ''' Queued by ScrollToSection, so the scroll-driven navigation sync resumes only after the
    ''' programmatic scroll has been laid out.
    ''' </summary>
    Private Sub FinishSectionScroll()
        _isScrollingToSection = False
    End Sub

    ''' <summary>
    ''' Scrolls to a sub-section of the page shown, for example "Network" on the summary or "Cpu"
    ''' in the hardware inventory.
    ''' </summary>
    Private Sub ScrollDeviceSectionIntoView(subSection As String)
        If String.IsNullOrWhiteSpace(subSection) Then
            Return
        End If

        Dim page = If(String.Equals(_selectedSection, "Hardware Inventory", StringComparison.OrdinalIgnoreCase), "Hardware", "Summary")
        ScrollToSection($"{page}:{subSection}")
    End Sub

#End Region

    Private Sub RemoteDesktopFullscreenExit_Click(sender As Object, e As RoutedEventArgs)
        ExitRemoteDesktopFullscreen()
    End Sub

    ''' <summary>
    ''' Closing the window ends what it started: Remote View is stopped on the server, the Remote
    ''' Desktop session is disconnected, requests still running are cancelled, and the static theme
    ''' handler is removed so the closed window can be collected.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        RemoveHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
        If _hwndSource IsNot Nothing Then
            _hwndSource.RemoveHook(AddressOf DeviceWindow_WndProc)
        End If

        ' Not awaited: the server stop runs on after the window has closed, without the window's
        ' token.
        StopRemoteViewIfActiveAsync("Device Window closed")
        _remoteViewControl?.DisposeView()
        If _remoteDesktopHost IsNot Nothing Then
            DisconnectRemoteDesktop()
            _remoteDesktopHost.Dispose()
        End If

        _cancellation.Cancel()
        MyBase.OnClosed(e)
    End Sub

End Class
End Namespace
