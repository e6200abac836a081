Imports CyteVik
Imports Xunit

''' <summary>
''' The numbering rule of the board's Rename*Ids commands.
''' </summary>
Public Class IdRenumberingTests

    <Fact>
    Public Sub Renumber_NumbersEachPrefixInPageOrder()
        ' Page order: K7, Q3, K2, K7 again (a contact of K7), F1.
        Dim Changes = IdRenumbering.Renumber({"-K7", "-Q3", "-K2", "-K7", "-F1"})

        Assert.Equal("-K1", Changes("-K7"))
        Assert.Equal("-Q1", Changes("-Q3"))
        ' Ids that keep their number are not listed, so ChangeId is not called for them.
        Assert.False(Changes.ContainsKey("-K2"))
        Assert.False(Changes.ContainsKey("-F1"))
    End Sub

    <Fact>
    Public Sub Renumber_CountsPerAreaAndLocation_AndLeavesIdsWithoutNumber()
        Dim Changes = IdRenumbering.Renumber({"=A1+L1-K5", "=A2+L1-K9", "=A1+L1-K8", "-X", "K4"})

        Assert.Equal("=A1+L1-K1", Changes("=A1+L1-K5"))
        Assert.Equal("=A2+L1-K1", Changes("=A2+L1-K9"))
        Assert.Equal("=A1+L1-K2", Changes("=A1+L1-K8"))
        Assert.False(Changes.ContainsKey("-X"))
        Assert.Equal("K1", Changes("K4"))
    End Sub

End Class
