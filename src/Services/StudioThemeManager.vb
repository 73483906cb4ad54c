Imports System.Windows
Imports Microsoft.Win32
Imports NLog

Namespace Services

''' <summary>
''' Studio theme manager.
'''
''' Owns the runtime theme loading policy. It merges exactly one complete
''' color-theme dictionary into <c>Application.Current.Resources</c>:
''' <c>Themes/DarkTheme.xaml</c> or <c>Themes/LightTheme.xaml</c>.
'''
''' System mode resolves through the current user's AppsUseLightTheme registry
''' value and then loads the concrete dark or light theme.
''' </summary>
Public NotInheritable Class StudioThemeManager

    Public Const DarkMode As String = "Dark"
    Public Const SystemMode As String = "System"
    Public Const LightMode As String = "Light"

    Private Const PersonalizeRegistryPath As String = "Software\Microsoft\Windows\CurrentVersion\Themes\Personalize"
    Private Const AppsUseLightThemeValueName As String = "AppsUseLightTheme"

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any casing of "Dark" or "Light" returns the canonical constant. Null, empty or unknown
    ''' values become "System".
    ''' </summary>
    Public Shared Function NormalizeThemeMode(themeMode As String) As String
        If String.Equals(themeMode, DarkMode, StringComparison.OrdinalIgnoreCase) Then
            Return DarkMode
        End If

        If String.Equals(themeMode, LightMode, StringComparison.OrdinalIgnoreCase) Then
            Return LightMode
        End If

        Return SystemMode
    End Function
    ''' <summary>
    ''' Loads the complete theme dictionary for the given theme mode into
    ''' Application.Current.Resources.MergedDictionaries.
    ''' Returns True when the dark theme is active after the call.
    ''' </summary>
    Public Shared Function ApplyTheme(themeMode As String) As Boolean
        Dim useDarkTheme = ResolveUseDarkTheme(themeMode)
        Dim themePath = If(useDarkTheme, "Themes/DarkTheme.xaml", "Themes/LightTheme.xaml")

        ' Remove all old dictionaries first so no stale definitions remain.
        Application.Current.Resources.MergedDictionaries.Clear()
        Application.Current.Resources.MergedDictionaries.Add(
            New ResourceDictionary() With {
                .Source = New Uri(themePath, UriKind.Relative)
            })

        ' Set before ThemeApplied is raised, so handlers that read CurrentUseDarkTheme see the new
        ' value.
        _currentUseDarkTheme = useDarkTheme
        RaiseEvent ThemeApplied(useDarkTheme)
        Return useDarkTheme
    End Function

    Public Shared ReadOnly Property CurrentUseDarkTheme As Boolean
        Get
            Return _currentUseDarkTheme
        End Get
    End Property

    ''' <summary>
    ''' False until ApplyTheme first runs.
    ''' </summary>
    Private Shared _currentUseDarkTheme As Boolean

    Public Shared Event ThemeApplied(useDarkTheme As Boolean)

    Public Shared Function ResolveUseDarkTheme(themeMode As String) As Boolean
        Select Case NormalizeThemeMode(themeMode)
            Case DarkMode
                Return True
            Case LightMode
                Return False
            Case Else
                Return IsWindowsAppThemeDark()
        End Select
    End Function

    ''' <summary>
    ''' An AppsUseLightTheme value of 0 means dark. A missing key, a non-integer value or a read
    ''' failure returns False, which selects the light theme.
    ''' </summary>
    Private Shared Function IsWindowsAppThemeDark() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey(PersonalizeRegistryPath)
                Dim value = key?.GetValue(AppsUseLightThemeValueName)
                If TypeOf value Is Integer Then
                    Return CInt(value) = 0
                End If
            End Using
        Catch ex As Exception
            Logger.Debug(ex, "Windows app theme registry value could not be read. RegistryPath={0}; ValueName={1}",
                         PersonalizeRegistryPath, AppsUseLightThemeValueName)
        End Try

        Return False
    End Function

End Class

End Namespace
