''' <summary>
''' A positive count as PicCountConverter shows it in a grid cell.
''' </summary>
Public Class PicCount
    Inherits TextBlock

    Public Sub New(Count As Integer)
        Text = Count.ToString
    End Sub
End Class

''' <summary>
''' A positive count with the text that SumCountConverter gets as its parameter, e.g. "3 Stk.".
''' </summary>
Public Class SumCount
    Inherits TextBlock

    Public Sub New(Count As Integer, Unit As String)
        Text = Count & " " & Unit
    End Sub
End Class
