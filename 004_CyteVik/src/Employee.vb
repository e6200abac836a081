''' <summary>
''' A program user, one per subkey of &lt;RegKey&gt;\Users (Config.GetUserObjects, frmConfig).
''' </summary>
Public Class Employee
    Public Property Name As String
    Public Property Initials As String
    Public Property Login As String
    Public Property EMail As String
    ''' <summary>
    ''' Bit mask of rights; 65535 (all) when the registry holds none.
    ''' </summary>
    Public Property Rights As Integer
End Class
