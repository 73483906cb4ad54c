Imports Alverix.Studio.Services

Public Class LogPrivacyTests

    <Theory>
    <InlineData(" administrator ", "ad***********")>
    <InlineData("al", "**")>
    <InlineData(Nothing, "")>
    Public Sub UsernamesAreMaskedBeyondTheFirstTwoCharacters(username As String, expected As String)
        Assert.Equal(expected, LogPrivacy.MaskUsername(username))
    End Sub

End Class
