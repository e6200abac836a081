' Tests VBSyntaxProvider keyword lookup and character classes.
Imports CyteVik
Imports Xunit

Public Class VBSyntaxProviderTests

    <Fact>
    Public Sub KeywordsAreFoundWithoutCaseAndGivenInTheirListedSpelling()
        Assert.True(VBSyntaxProvider.IsKnownTag("andalso"))
        ' Found case-insensitively and returned in the listed spelling.
        Assert.Equal("AndAlso", VBSyntaxProvider.GetKnownTag("ANDALSO"))
        Assert.Null(VBSyntaxProvider.GetKnownTag("Pumpe"))
        Assert.True(VBSyntaxProvider.IsOperator("&"c))
        Assert.True(VBSyntaxProvider.IsSpecial("("c))
        ' The apostrophe is not counted as special, while "(" is.
        Assert.False(VBSyntaxProvider.IsSpecial("'"c))
    End Sub

End Class
