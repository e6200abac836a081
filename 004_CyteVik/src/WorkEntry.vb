''' <summary>
''' Holds one week's count and cost for a named item, and exposes those values and their product as
''' text in the current culture's number format with group separators.
''' </summary>
Public Class WorkEntry

    Public Property Id As String
    Public Property Name As String
    Public Property Week As Integer
    Public Property Count As Double
    Public Property Cost As Double
    Public ReadOnly Property CountString As String
        Get
            Return String.Format("{0:n}", Count)
        End Get
    End Property

    Public ReadOnly Property CostString As String
        Get
            Return String.Format("{0:n}", Cost)
        End Get
    End Property

    ''' <summary>
    ''' Multiplies before formatting, so Count 3 and Cost 12.5 give "37.50" under a culture showing
    ''' two decimals.
    ''' </summary>
    Public ReadOnly Property SumString As String
        Get
            Return String.Format("{0:n}", (Count * Cost))
        End Get
    End Property
End Class
