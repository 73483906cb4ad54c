' Plain holder for one monitor check result, with every value already formatted as text and
' defaulting to empty.
Namespace Models
    Public NotInheritable Class MonitorHistoryRow
        Public Property CheckedTime As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property SuccessText As String = String.Empty
        Public Property ResponseTime As String = String.Empty
        Public Property FailureReason As String = String.Empty
    End Class
End Namespace
