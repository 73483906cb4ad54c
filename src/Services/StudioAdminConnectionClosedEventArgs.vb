' Event data carrying why an admin connection closed; a null reason is stored as an empty string.
Option Strict On
Option Explicit On

Namespace Services
Public Class StudioAdminConnectionClosedEventArgs
    Inherits EventArgs

    Public Sub New(reason As String)
        Me.Reason = If(reason, String.Empty)
    End Sub

    Public ReadOnly Property Reason As String
End Class
End Namespace
