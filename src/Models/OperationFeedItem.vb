' Holds one line of operation feed text that is set only in the constructor and cannot change
' afterwards.
Namespace Models
Public NotInheritable Class OperationFeedItem
    Public ReadOnly Property Text As String
        Get
            Return _Text
        End Get
    End Property
    Private _Text As String
    Public Sub New(text As String)
        _Text = text
    End Sub
End Class
End Namespace
