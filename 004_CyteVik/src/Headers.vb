''' <summary>
''' The search words of frmSearch, kept in lastsearch.xml beside the program between two searches.
''' </summary>
Public Class Headers
    Inherits List(Of String)
End Class
