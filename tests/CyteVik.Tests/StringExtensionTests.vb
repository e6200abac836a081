' Tests BreakLine and BreakLineEx on joined spaces and line breaks.
Imports CyteVik
Imports Xunit

Public Class StringExtensionTests

    <Fact>
    Public Sub BreakLineReturnsTextThatIsShortAfterSpacesAreJoined()
        ' After joining, "a b c" is 5 characters, within the width of 6.
        Assert.Equal("a b c", "a  b  c".BreakLine(6))
    End Sub

    <Fact>
    Public Sub BreakLineExKeepsAMarkThatEndsAnOverlongLine()
        Assert.Equal("abcdef," & vbCrLf & "gh", "abcdef,gh".BreakLineEx(5))
    End Sub

End Class
