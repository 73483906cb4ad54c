' Adapts the shared password policy check to the reset dialog: a null confirmation becomes an
' empty string, and the dialog's own prompt text is passed as the last argument.
Imports Alverix.Common

Namespace Shell

    Friend NotInheritable Class SecurityPasswordValidation
        Private Sub New()
        End Sub

        Public Shared Function Validate(username As String,
                                        password As String,
                                        confirmPassword As String) As String
            Return SecurityPasswordPolicy.Validate(username, password, If(confirmPassword, String.Empty),
                                                   "Enter a temporary password.")
        End Function
    End Class

End Namespace
