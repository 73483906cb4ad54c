' Standalone window that hosts a console pane, with its chrome theme attached at construction.
Imports System.Windows
Imports Alverix.Studio.Services

Namespace Controls.Console

    Public Partial Class ConsoleFloatingWindow

        Public Sub New()

            InitializeComponent()
            NativeWindowChromeThemeService.Attach(Me)

        End Sub

        Public Sub SetConsole(content As ConsolePaneControl)
            ConsoleHost.Content = content
        End Sub

        Public Sub ClearConsole()
            ' Releasing the pane lets it be hosted elsewhere.
            ConsoleHost.Content = Nothing
        End Sub

    End Class

End Namespace
