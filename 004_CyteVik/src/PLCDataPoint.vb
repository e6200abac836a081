''' <summary>
''' One data point of the project's PLC database: the address (PNAME), its comment and symbol
''' texts, the part it belongs to (BEZUG) and where it is drawn (BLATT, XPFAD).
''' </summary>
Public Class PLCDataPoint
    Public Property PNAME As String
    Public Property KOMTEXT As String
    Public Property SYMTEXT As String
    Public Property BEZUG As String
    Public Property ISTDA As Boolean
    Public Property BLATT As String
    Public Property XPFAD As Integer

    ''' <summary>
    ''' The letters in front of the address, e.g. "EW" for "EW 256" or "A" for "A1.0".
    ''' </summary>
    Public ReadOnly Property DataType As String
        Get
            Return GetDataType(PNAME)
        End Get
    End Property

    Public Shared Function GetDataType(Address As String) As String
        If Address Is Nothing Then Return String.Empty
        Return New String(Address.TakeWhile(Function(x) Char.IsLetter(x)).ToArray)
    End Function
End Class
