''' <summary>
''' Plain container pairing a name and path with raw byte data, and its empty constructor leaves all
''' three fields as Nothing.
''' </summary>
Public Class WSCData
    Public Name As String
    Public Path As String
    Public Data As Byte()

    Public Sub New()

    End Sub

End Class
