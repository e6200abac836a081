''' <summary>
''' A named list of data points. Both lookups scan in order and return the text or symbol of the
''' first point whose DataPoint equals the requested name, so a later duplicate is never returned. A
''' null name or no match gives Nothing.
''' </summary>
Public Class XLDataPointList
    Inherits List(Of XLDataPoint)
    Implements IDataPointList

    Public Sub New(strName As String)
        Name = strName
    End Sub

    Public Property Name() As String Implements IDataPointList.Name

    Public Property Id As Integer Implements IDataPointList.Id

    Public Function GetDPText(strDP As String) As String Implements IDataPointList.GetDPText
        If strDP Is Nothing Then Return Nothing

        For Each obj As XLDataPoint In Me
            If obj.DataPoint = strDP Then
                Return obj.Text
            End If
        Next
        Return Nothing
    End Function

    Public Function GetDPSymbol(strDP As String) As String Implements IDataPointList.GetDPSymbol
        If strDP Is Nothing Then Return Nothing

        For Each obj As XLDataPoint In Me
            If obj.DataPoint = strDP Then
                Return obj.Symbol
            End If
        Next
        Return Nothing
    End Function

End Class
