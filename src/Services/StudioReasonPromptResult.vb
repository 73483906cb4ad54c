' Holds a reason prompt's outcome and the rule for requiring a reason, with minimum length
' defaulting to one.
Namespace Services
    Friend NotInheritable Class StudioReasonPromptResult
        Public Property Cancelled As Boolean
        Public Property Reason As String = String.Empty
    End Class

    Friend NotInheritable Class StudioReasonRequirement
        Public Property IsRequired As Boolean
        Public Property MinimumLength As Integer = 1
    End Class
End Namespace
