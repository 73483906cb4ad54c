' Immutable event data carrying one task identifier as a string.
Namespace Shell
    Public NotInheritable Class DeploymentTaskNavigationEventArgs
        Inherits EventArgs

        Private ReadOnly _TaskId As String

        Public Sub New(taskId As String)
            ' Nothing is stored as an empty string, so TaskId is never null.
            _TaskId = If(taskId, String.Empty)
        End Sub

        Public ReadOnly Property TaskId As String
            Get
                Return _TaskId
            End Get
        End Property
    End Class
End Namespace
