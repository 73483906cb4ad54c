' Holds a kind label and a text that are set only through the constructor.
Imports Alverix.Protocol.Admin

Namespace Controls.Console

    Public NotInheritable Class ConsoleEntry

        Public Sub New(kind As String, text As String)
            _Kind = kind
            _Text = text
        End Sub

        Public ReadOnly Property Kind As String
        Public ReadOnly Property Text As String

    End Class

End Namespace
