' Mutable settings for one device-grid column: key, header text, category, and visibility and
' required flags.
Namespace Shell

    Friend NotInheritable Class DeviceGridColumnOption
        Public Property Key As String = String.Empty
        Public Property Header As String = String.Empty
        Public Property Category As String = String.Empty
        Public Property IsVisible As Boolean
        Public Property IsRequired As Boolean
    End Class

End Namespace
