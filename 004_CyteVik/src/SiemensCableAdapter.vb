''' <summary>
''' Cable lists exported as workbooks from the Siemens engineering tools.
''' </summary>
Public Class SiemensCableAdapter
    Inherits XLCableAdapter

    Public Overrides Function ToString() As String
        Return "Siemens"
    End Function
End Class
