' Holds one monitor status change as display-ready strings, each starting empty so no property
' reads as Nothing before it is set.
Namespace Models
Public NotInheritable Class MonitorStatusEventRow
    Public Property ChangedTime As String = String.Empty
    Public Property PreviousStatus As String = String.Empty
    Public Property NewStatus As String = String.Empty
    Public Property Reason As String = String.Empty
    Public Property ResponseTime As String = String.Empty
End Class
End Namespace
