' Masks a trimmed username for logging: "alice" becomes "al***", one- or two-character names
' become all asterisks, and a blank name gives an empty result.
Namespace Services
Friend NotInheritable Class LogPrivacy
    Private Sub New()
    End Sub

    Public Shared Function MaskUsername(value As String) As String
        Dim username = If(value, String.Empty).Trim()

        If username.Length = 0 Then
            Return String.Empty
        End If

        If username.Length <= 2 Then
            Return New String("*"c, username.Length)
        End If

        Return username.Substring(0, 2) & New String("*"c, username.Length - 2)
    End Function
End Class
End Namespace
