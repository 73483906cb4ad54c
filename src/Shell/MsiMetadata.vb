' Carries a product name and version, both defaulting to empty strings.
Namespace Shell
Friend NotInheritable Class MsiMetadata
    Public Property ProductName As String = String.Empty
    Public Property ProductVersion As String = String.Empty
End Class
End Namespace
