' Keeps the native chrome of WPF windows in line with the Studio light or dark theme. Attach hooks
' a window's lifecycle events, and Initialize subscribes once to StudioThemeManager.ThemeApplied
' so every open window is refreshed on each theme change. ApplyTheme sets the WPF background from
' the WindowBackgroundBrush resource. On Windows 11 builds it also sets the DWM dark-mode flag and
' the caption, text and border colours. From handle creation until the first render, windows other
' than the main one also get a message hook that paints the erase-background message in the theme
' colour, tracked in a shared dictionary of hooked sources.
Imports System
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Media

Namespace Services
    ''' <summary>
    ''' Applies operating-system window chrome settings that match the active Studio theme.
    ''' Covers the native frame and client erase paint on Windows builds that support the APIs.
    ''' </summary>
    Public NotInheritable Class NativeWindowChromeThemeService
        ''' <summary>
        ''' WM_ERASEBKGND, the only message Window_WndProc acts on.
        ''' </summary>
        Private Const WmEraseBackground As Integer = &H14
        ''' <summary>
        ''' Builds at or above this number count as Windows 11, where the DWM dark-mode and colour
        ''' attributes are applied.
        ''' </summary>
        Private Const Windows11MinimumBuild As Integer = 22000
        Private Const DwmwaUseImmersiveDarkMode = 20
        Private Const DwmwaBorderColor = 34
        Private Const DwmwaCaptionColor = 35
        Private Const DwmwaTextColor = 36
        ''' <summary>
        ''' DWMWA_COLOR_DEFAULT. Passing it resets a colour attribute to the system's own choice.
        ''' </summary>
        Private Const DwmColorDefault As UInteger = &HFFFFFFFFUI
        Private Const WindowBackgroundResourceKey As String = "WindowBackgroundBrush"
        ''' <summary>
        ''' Set by Initialize so the ThemeApplied handler is added only once.
        ''' </summary>
        Private Shared _isInitialized As Boolean

        ''' <summary>
        ''' RECT layout filled in by GetClientRect.
        ''' </summary>
        Private Structure NativeRect
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        ''' <summary>
        ''' This and the next import bind the same function, so the value can be passed by reference
        ''' either as a signed flag or as an unsigned colour.
        ''' </summary>
        <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
        Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
        End Function

        <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
        Private Shared Function DwmSetWindowAttributeUInt(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As UInteger, cbAttribute As Integer) As Integer
        End Function

        <DllImport("user32.dll")>
        Private Shared Function GetClientRect(hwnd As IntPtr, ByRef rect As NativeRect) As Boolean
        End Function

        <DllImport("user32.dll")>
        Private Shared Function FillRect(hdc As IntPtr, ByRef rect As NativeRect, hBrush As IntPtr) As Integer
        End Function

        <DllImport("gdi32.dll")>
        Private Shared Function CreateSolidBrush(colorRef As UInteger) As IntPtr
        End Function

        <DllImport("gdi32.dll")>
        Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
        End Function

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Maps each hooked window to the HwndSource that received Window_WndProc, so the same
        ''' source is unhooked later. Entries are removed on ContentRendered or Closed.
        ''' </summary>
        Private Shared ReadOnly HookedSourcesByWindow As New Dictionary(Of Window, HwndSource)

        ''' <summary>
        '''     Subscribes once to Studio theme changes and applies the initial native chrome.
        ''' </summary>
        Public Shared Sub Initialize()
            If _isInitialized Then Return

            _isInitialized = True
            AddHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
        End Sub

        ''' <summary>
        '''     Subscribes a window to native theme updates after the handle is available.
        ''' </summary>
        Public Shared Sub Attach(window As Window)
            ' Attach may run before the window has a handle. ApplyTheme then only sets the WPF
            ' background and returns, and the native attributes follow in
            ' Window_SourceInitialized.
            If window Is Nothing Then Return

            AddHandler window.SourceInitialized, AddressOf Window_SourceInitialized
            AddHandler window.ContentRendered, AddressOf Window_ContentRendered
            AddHandler window.Closed, AddressOf Window_Closed

            ApplyWindowBackground(window, StudioThemeManager.CurrentUseDarkTheme)
            ApplyTheme(window, StudioThemeManager.CurrentUseDarkTheme)
        End Sub

        ''' <summary>
        ''' The handle exists once SourceInitialized fires, so this is the first point where the
        ''' erase hook and the DWM attributes can take effect.
        ''' </summary>
        Private Shared Sub Window_SourceInitialized(sender As Object, e As EventArgs)
            Dim window = TryCast(sender, Window)
            AddEraseBackgroundHook(window)
            ApplyTheme(window, StudioThemeManager.CurrentUseDarkTheme)
        End Sub

        ''' <summary>
        ''' The erase hook lives only from SourceInitialized to the first ContentRendered. After
        ''' that the erase message gets default handling again.
        ''' </summary>
        Private Shared Sub Window_ContentRendered(sender As Object, e As EventArgs)
            RemoveEraseBackgroundHook(TryCast(sender, Window))
        End Sub

        ''' <summary>
        ''' Unsubscribing and dropping the dictionary entry stops the static handlers and dictionary
        ''' from keeping a closed window referenced.
        ''' </summary>
        Private Shared Sub Window_Closed(sender As Object, e As EventArgs)
            Dim window = TryCast(sender, Window)

            If window Is Nothing Then Return

            RemoveHandler window.SourceInitialized, AddressOf Window_SourceInitialized
            RemoveHandler window.ContentRendered, AddressOf Window_ContentRendered
            RemoveHandler window.Closed, AddressOf Window_Closed
            RemoveEraseBackgroundHook(window)
        End Sub

        ''' <summary>
        ''' Passes False for updateClientBackground, so on a theme switch the composition-target
        ''' colour of existing windows keeps its earlier value. Only the WPF background and the DWM
        ''' attributes change.
        ''' </summary>
        Private Shared Sub StudioThemeManager_ThemeApplied(useDarkTheme As Boolean)
            Dim app = Application.Current

            If app Is Nothing Then Return

            For Each window As Window In app.Windows
                ApplyWindowBackground(window, useDarkTheme)
                ApplyTheme(window, useDarkTheme, False)
            Next
        End Sub

        ''' <summary>
        '''     Applies native title-bar theme attributes to a window handle when the operating system supports them.
        ''' </summary>
        Public Shared Sub ApplyTheme(window As Window, useDarkTheme As Boolean)
            ApplyTheme(window, useDarkTheme, True)
        End Sub

        ''' <summary>
        ''' Order matters: the WPF background is set first because it applies even to borderless
        ''' windows and older builds. Then comes the optional composition-target colour. DWM
        ''' attributes follow only for framed windows on Windows 11 that have a handle.
        ''' </summary>
        Private Shared Sub ApplyTheme(window As Window, useDarkTheme As Boolean, updateClientBackground As Boolean)
            If window Is Nothing Then Return

            ApplyWindowBackground(window, useDarkTheme)

            If updateClientBackground Then
                ApplyHwndSourceBackground(window, useDarkTheme)
            End If

            If window.WindowStyle = WindowStyle.None OrElse Not IsWindows11OrLater() Then
                Return
            End If

            Dim handle = New WindowInteropHelper(window).Handle

            If handle = IntPtr.Zero Then Return

            ' Interop failures, such as a missing dwmapi export, are caught and ignored so theming
            ' never stops a window from opening. DWM return codes are not checked.
            Try
                Dim immersiveDarkMode = If(useDarkTheme, 1, 0)

                SetWindowAttribute(handle, DwmwaUseImmersiveDarkMode, immersiveDarkMode)

                ' The dark theme sets explicit colours; for example, caption RGB 32,34,37 packs
                ' through ToColorRef to &H252220. The light theme resets all three to the default.
                If useDarkTheme Then
                    SetWindowAttribute(handle, DwmwaCaptionColor, ToColorRef(32, 34, 37))
                    SetWindowAttribute(handle, DwmwaTextColor, ToColorRef(242, 244, 247))
                    SetWindowAttribute(handle, DwmwaBorderColor, ToColorRef(159, 197, 248))
                Else
                    SetWindowAttribute(handle, DwmwaCaptionColor, DwmColorDefault)
                    SetWindowAttribute(handle, DwmwaTextColor, DwmColorDefault)
                    SetWindowAttribute(handle, DwmwaBorderColor, DwmColorDefault)
                End If
            Catch ex As DllNotFoundException
            Catch ex As EntryPointNotFoundException
            Catch ex As SEHException
            Catch ex As ExternalException
            End Try
        End Sub

        ''' <summary>
        ''' Skips windows that are already hooked and the application's main window. A handle and an
        ''' HwndSource must both exist before the hook is added and recorded.
        ''' </summary>
        Private Shared Sub AddEraseBackgroundHook(window As Window)

            If window Is Nothing OrElse
               HookedSourcesByWindow.ContainsKey(window) OrElse
               IsMainApplicationWindow(window) Then Return

            Dim handle = New WindowInteropHelper(window).Handle

            If handle = IntPtr.Zero Then Return

            Dim source = HwndSource.FromHwnd(handle)

            If source Is Nothing Then Return

            source.AddHook(AddressOf Window_WndProc)
            HookedSourcesByWindow(window) = source
        End Sub

        Private Shared Function IsMainApplicationWindow(window As Window) As Boolean
            Dim app = Application.Current
            Return app IsNot Nothing AndAlso ReferenceEquals(app.MainWindow, window)
        End Function

        Private Shared Sub RemoveEraseBackgroundHook(window As Window)
            If window Is Nothing Then Return

            Dim source As HwndSource = Nothing

            If HookedSourcesByWindow.TryGetValue(window, source) Then
                source.RemoveHook(AddressOf Window_WndProc)
                HookedSourcesByWindow.Remove(window)
            End If
        End Sub

        ''' <summary>
        ''' For WM_ERASEBKGND, wParam carries the device context to paint. The method fills the
        ''' client area, marks the message handled and returns 1, a non-zero value meaning the
        ''' background was erased. Every other message returns zero with handled left False, so WPF
        ''' processes it as usual.
        ''' </summary>
        Private Shared Function Window_WndProc(
            hwnd As IntPtr,
            msg As Integer,
            wParam As IntPtr,
            lParam As IntPtr,
            ByRef handled As Boolean
        ) As IntPtr
            If msg <> WmEraseBackground Then Return IntPtr.Zero

            FillNativeBackground(hwnd, wParam, StudioThemeManager.CurrentUseDarkTheme)
            handled = True

            Return New IntPtr(1)
        End Function

        ''' <summary>
        ''' Uses the colour of WindowBackgroundBrush when it is a SolidColorBrush, and otherwise a
        ''' fixed dark or light fallback. A GDI brush is created for each message and deleted in
        ''' Finally, so it is released even if FillRect throws.
        ''' </summary>
        Private Shared Sub FillNativeBackground(hwnd As IntPtr, hdc As IntPtr, useDarkTheme As Boolean)
            If hwnd = IntPtr.Zero OrElse
               hdc = IntPtr.Zero Then Return

            Dim rect As New NativeRect

            If Not GetClientRect(hwnd, rect) Then Return

            Dim themeColor = TryGetThemeColor(
                WindowBackgroundResourceKey,
                If(useDarkTheme, Color.FromRgb(32, 34, 37), Color.FromRgb(244, 246, 248))
            )
            Dim brushHandle = CreateSolidBrush(ToColorRef(themeColor.R, themeColor.G, themeColor.B))

            If brushHandle = IntPtr.Zero Then Return

            Try
                FillRect(hdc, rect, brushHandle)
            Finally
                DeleteObject(brushHandle)
            End Try
        End Sub

        ''' <summary>
        ''' Replaces Window.Background only when the resource resolves to a Brush, so otherwise the
        ''' existing background stays.
        ''' </summary>
        Private Shared Sub ApplyWindowBackground(window As Window, useDarkTheme As Boolean)
            If window Is Nothing Then Return

            Dim background = TryGetThemeBrush(WindowBackgroundResourceKey)

            If background IsNot Nothing Then
                window.Background = background
            End If
        End Sub

        ''' <summary>
        ''' Sets the colour the composition target clears to, so areas without WPF content show the
        ''' theme colour. Windows with no handle or no composition target are skipped without error.
        ''' </summary>
        Private Shared Sub ApplyHwndSourceBackground(window As Window, useDarkTheme As Boolean)
            Dim handle = New WindowInteropHelper(window).Handle

            If handle = IntPtr.Zero Then Return

            Dim source = HwndSource.FromHwnd(handle)

            If source Is Nothing OrElse source.CompositionTarget Is Nothing Then Return

            source.CompositionTarget.BackgroundColor = TryGetThemeColor(
                WindowBackgroundResourceKey,
                If(useDarkTheme, Color.FromRgb(32, 34, 37), Color.FromRgb(244, 246, 248))
            )
        End Sub

        ''' <summary>
        ''' Looks the key up through Application.TryFindResource. Returns Nothing when there is no
        ''' application, no such resource, or a resource that is not a Brush.
        ''' </summary>
        Private Shared Function TryGetThemeBrush(resourceKey As String) As Brush
            Dim app = Application.Current
            Dim themeBrush = TryCast(app?.TryFindResource(resourceKey), Brush)

            If themeBrush IsNot Nothing Then Return themeBrush

            Return Nothing
        End Function

        ''' <summary>
        ''' Only a SolidColorBrush yields a single colour. Gradients and other brush types use the
        ''' fallback.
        ''' </summary>
        Private Shared Function TryGetThemeColor(resourceKey As String, fallback As Color) As Color
            Dim solidBrush = TryCast(TryGetThemeBrush(resourceKey), SolidColorBrush)

            If solidBrush Is Nothing Then Return fallback

            Return solidBrush.Color
        End Function

        ''' <summary>
        ''' Compares only the build number of the reported OS version.
        ''' </summary>
        Private Shared Function IsWindows11OrLater() As Boolean
            Return Environment.OSVersion.Version.Build >= Windows11MinimumBuild
        End Function

        ''' <summary>
        ''' Packs a COLORREF with red in the low byte and blue in the third; for example,
        ''' (159,197,248) gives &amp;HF8C59F.
        ''' </summary>
        Private Shared Function ToColorRef(red As Byte, green As Byte, blue As Byte) As UInteger
            Return CUInt(CUInt(red) Or (CUInt(green) << 8) Or (CUInt(blue) << 16))
        End Function

        ''' <summary>
        ''' The size passed is that of Integer, four bytes, which matches the value passed by
        ''' reference.
        ''' </summary>
        Private Shared Sub SetWindowAttribute(handle As IntPtr, attribute As Integer, value As Integer)
            DwmSetWindowAttribute(handle, attribute, value, Marshal.SizeOf(GetType(Integer)))
        End Sub

        Private Shared Sub SetWindowAttribute(handle As IntPtr, attribute As Integer, value As UInteger)
            DwmSetWindowAttributeUInt(handle, attribute, value, Marshal.SizeOf(GetType(UInteger)))
        End Sub
    End Class
End Namespace
