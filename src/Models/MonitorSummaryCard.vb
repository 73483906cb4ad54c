' Holds one labeled count with a status string for a summary card.
Namespace Models
Public NotInheritable Class MonitorSummaryCard
    Public Property Label As String = String.Empty
    Public Property Value As Integer
    Public Property Status As String = String.Empty
End Class
End Namespace
