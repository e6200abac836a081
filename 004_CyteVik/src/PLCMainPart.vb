''' <summary>
''' A PLC main part (e.g. a controller or a coupler) in the project's PLC database that no drawing
''' part is connected to yet.
''' </summary>
Public Class PLCMainPart
    ''' <summary>
    ''' The full id, e.g. "=A1+L1-A10".
    ''' </summary>
    Public Property Id As String
    ''' <summary>
    ''' The part's name; a leading "!" is ignored when it is compared with a drawing part.
    ''' </summary>
    Public Property Name As String
End Class
