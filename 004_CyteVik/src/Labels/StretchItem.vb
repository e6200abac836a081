Namespace Labels
    ''' <summary>
    ''' One entry of a StretchDictionary: the value for widths that Divisor divides evenly.
    ''' </summary>
    Public Class StretchItem
        Public Property Divisor As Integer
        Public Property Value As Double

        Public Sub New(Divisor As Integer, Value As Double)
            Me.Divisor = Divisor
            Me.Value = Value
        End Sub
    End Class
End Namespace
