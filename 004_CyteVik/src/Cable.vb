''' <summary>
''' One cable of a project's cable list: its Id, type, text and target, and whether it is drawn.
''' </summary>
Public Class Cable
    Public Property Id As String
    Public Property Typ As String
    Public Property Text As String
    Public Property Target As String
    Public Property Drawn As Boolean
End Class
