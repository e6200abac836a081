''' <summary>
''' One measurement sheet of a project: up to 30 residual-current devices, all slots present from
''' the start so that the list fills them by index.
''' </summary>
Public Class MeasurePageViewModel
    Public Const DevicesPerPage As Integer = 30

    ''' <summary>
    ''' The project number printed on the sheet.
    ''' </summary>
    Public Property Id As String
    Public ReadOnly Property Devices As New List(Of MeasuredDevice)(Enumerable.Range(0, DevicesPerPage).Select(Function(x) New MeasuredDevice))
End Class

''' <summary>
''' One device row of a measurement sheet; an empty Id leaves the row blank.
''' </summary>
Public Class MeasuredDevice
    Public Property Id As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Article As String = String.Empty
End Class
