Imports CyteVik.Labels
Imports Xunit

' The label creator reads font sizes and label width factors from template strings such as
' "1.2 2#1.5"; a label's factor is the value of the largest divisor of its grid spaces.
Public Class StretchDictionaryTests

    <Fact>
    Public Sub TheLargestDivisorOfTheWidthGivesTheValue()
        Dim d = StretchDictionary.Create("1.2 2#1.5")
        Assert.Equal(1.5, d.Value(4))
        Assert.Equal(1.2, d.Value(3))
        Assert.Equal(1.2, d.First.Value)
        Assert.Equal(1.5, d.Last.Value)
    End Sub

    <Fact>
    Public Sub UnreadablePartsBecomeOneAndBadEntriesAreSkipped()
        Dim d = StretchDictionary.Create("x 0#2 1#2#3")
        Assert.Equal(2, d.Count)
        Assert.Equal(1.0, d(0).Value)
        Assert.Equal(1, d(1).Divisor)
        Assert.Equal(2.0, d(1).Value)
    End Sub
End Class
