Imports Alverix.Studio.Shell

''' <summary>
''' The temporary-password rule the security user editor and the password reset dialog check
''' before anything is sent.
''' </summary>
Public Class SecurityPasswordRuleTests

    <Fact>
    Public Sub TemporaryPasswordIsAcceptedOnlyWhenLongEnoughFreeOfTheUsernameAndConfirmed()
        Assert.Equal("", SecurityPasswordValidation.Validate(" jdoe ", "Correct-Horse", "Correct-Horse"))
        Assert.Equal("Enter a temporary password.", SecurityPasswordValidation.Validate("jdoe", "   ", "   "))
        Assert.Equal("The password must be at least 12 characters long.", SecurityPasswordValidation.Validate("jdoe", "Eleven-char", "Eleven-char"))
        ' The username is trimmed and found without regard to case.
        Assert.Equal("The password must not contain the username.", SecurityPasswordValidation.Validate(" JDoe ", "my-jdoe-secret", "my-jdoe-secret"))
        ' A blank username is not searched for.
        Assert.Equal("", SecurityPasswordValidation.Validate("  ", "twelve chars", "twelve chars"))
        ' Confirmation is compared exactly; a missing one never matches.
        Assert.Equal("Passwords do not match.", SecurityPasswordValidation.Validate("jdoe", "Correct-Horse", "correct-horse"))
        Assert.Equal("Passwords do not match.", SecurityPasswordValidation.Validate("jdoe", "Correct-Horse", Nothing))
    End Sub

End Class
