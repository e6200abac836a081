''' <summary>
''' A named list of PLC data points, as one import adapter delivers it per module. Enumerating it
''' gives the data points (each with a DataPoint name).
''' </summary>
Public Interface IDataPointList
    Inherits IEnumerable

    Property Name As String
    Property Id As Integer
    Function GetDPText(strDP As String) As String
    Function GetDPSymbol(strDP As String) As String
End Interface
