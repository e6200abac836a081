Imports CyteVik
Imports Xunit

' The PLC connector walks the PLC symbols of a page with this enumerator: OK and "Zu NIO" step
' forward, undo steps back, and a component swap replaces the current symbol.
Public Class TwoWayEnumeratorTests

    <Fact>
    Public Sub UndoStepsBackAndASwappedItemIsFoundAgain()
        Dim e = TwoWayEnumeratorHelper.GetTwoWayEnumerator({"A", "B", "C"})
        Assert.True(e.MoveNext())
        Assert.True(e.MoveNext())
        e.ReplaceCurrent("B2")
        Assert.True(e.MovePrevious())
        Assert.Equal("A", e.Current)
        Assert.False(e.MovePrevious())
        Assert.Equal("A", e.Current)
        Assert.True(e.MoveNext())
        Assert.Equal("B2", e.Current)
    End Sub

    <Fact>
    Public Sub RunToTheEndItStandsOnTheLastItem()
        ' Undo on an earlier page runs that page's enumerator to its end and then works on Current.
        Dim e = TwoWayEnumeratorHelper.GetTwoWayEnumerator({1, 2})
        While e.MoveNext
        End While
        Assert.Equal(2, e.Current)
        Assert.True(e.MovePrevious())
        Assert.Equal(1, e.Current)
    End Sub

    <Fact>
    Public Sub AnEmptyListHasNothingToReplace()
        Dim e = TwoWayEnumeratorHelper.GetTwoWayEnumerator(New List(Of String))
        Assert.False(e.MoveNext())
        Assert.Null(e.Current)
        Assert.Throws(Of InvalidOperationException)(Sub() e.ReplaceCurrent("X"))
        Assert.Throws(Of ArgumentNullException)(Function() TwoWayEnumeratorHelper.GetTwoWayEnumerator(Of String)(Nothing))
    End Sub
End Class
