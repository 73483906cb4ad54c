' Wraps the console surface defined in XAML. Calls for output, status, banner, error and clearing
' are forwarded to the surface, and its autocomplete and hint settings are exposed as pass-through
' properties. A command submitted in the surface is raised again as this control's
' CommandSubmitted event. The dock, float and collapse buttons only raise request events and leave
' the actual move to whoever listens.
Imports System.Threading
Imports Alverix.Protocol.Admin
Imports System.Windows

Namespace Controls.Console

    Partial Public Class ConsolePaneControl

        Public Event DockBottomRequested As EventHandler
        Public Event FloatRequested As EventHandler
        Public Event CollapseRequested As EventHandler
        Public Event CommandSubmitted As EventHandler(Of String)

        ''' <summary>
        ''' The value is stored on the surface, not here, so reading it returns whatever the surface
        ''' currently holds.
        ''' </summary>
        Public Property CommandIntellisenseProvider As Func(Of String, Integer, CancellationToken, Task(Of ConsoleIntellisenseGetResponseDto))
            Get
                Return ConsoleSurface.CommandIntellisenseProvider
            End Get
            Set(value As Func(Of String, Integer, CancellationToken, Task(Of ConsoleIntellisenseGetResponseDto)))
                ConsoleSurface.CommandIntellisenseProvider = value
            End Set
        End Property

        ''' <summary>
        ''' Turning autocomplete off also hides any suggestions already showing, so none stay
        ''' visible.
        ''' </summary>
        Public Property CommandAutocompleteEnabled As Boolean
            Get
                Return ConsoleSurface.CommandAutocompleteEnabled
            End Get
            Set(value As Boolean)
                ConsoleSurface.CommandAutocompleteEnabled = value
                If Not value Then
                    ConsoleSurface.HideCommandAutocomplete()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Disabling hints makes the same HideCommandAutocomplete call as disabling autocomplete,
        ''' so either switch closes what is shown.
        ''' </summary>
        Public Property CommandHelpHintsEnabled As Boolean
            Get
                Return ConsoleSurface.CommandHelpHintsEnabled
            End Get
            Set(value As Boolean)
                ConsoleSurface.CommandHelpHintsEnabled = value
                If Not value Then
                    ConsoleSurface.HideCommandAutocomplete()
                End If
            End Set
        End Property

        Public Property CommandHelpHintDelayMs As Integer
            Get
                Return ConsoleSurface.CommandHelpHintDelayMs
            End Get
            Set(value As Integer)
                ConsoleSurface.CommandHelpHintDelayMs = value
            End Set
        End Property

        Public Sub New()

            InitializeComponent()
            ' The handler raises the event again with Me as sender, so listeners see this pane
            ' rather than the inner surface.
            AddHandler ConsoleSurface.CommandSubmitted, AddressOf ConsoleSurface_CommandSubmitted

        End Sub

        Public Sub AppendConsoleOutput(output As ConsoleOutputDto)
            ConsoleSurface.AppendConsoleOutput(output)
        End Sub

        Public Sub AppendStatus(text As String)
            ConsoleSurface.AppendStatus(text)
        End Sub

        Public Sub AppendServerBanner(serverVersion As String)
            ConsoleSurface.AppendServerBanner(serverVersion)
        End Sub

        Public Sub AppendError(text As String)
            ConsoleSurface.AppendError(text)
        End Sub

        Public Sub ClearTranscript()
            ConsoleSurface.ClearTranscript()
        End Sub

        Public Sub SetPanelState(isDocked As Boolean, isFloating As Boolean)

            DockBottomButton.IsEnabled = True
            FloatButton.IsEnabled = True
            CollapseButton.IsEnabled = True

        End Sub

        Private Sub ConsoleSurface_CommandSubmitted(sender As Object, commandText As String)
            RaiseEvent CommandSubmitted(Me, commandText)
        End Sub

        Private Sub DockBottomButton_Click(sender As Object, e As RoutedEventArgs)
            RaiseEvent DockBottomRequested(Me, EventArgs.Empty)
        End Sub

        Private Sub FloatButton_Click(sender As Object, e As RoutedEventArgs)
            RaiseEvent FloatRequested(Me, EventArgs.Empty)
        End Sub

        Private Sub CollapseButton_Click(sender As Object, e As RoutedEventArgs)
            RaiseEvent CollapseRequested(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
