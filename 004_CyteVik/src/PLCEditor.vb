''' <summary>
''' Tells the open views of a project's PLC database that it has changed (the PLC connector and the
''' paste of PLC parts call Update after writing to it); a view that lists data points subscribes to
''' Updated and reads them again.
''' </summary>
Public Class PLCEditor
    Public Shared Event Updated As EventHandler

    Public Shared Sub Update()
        RaiseEvent Updated(Nothing, EventArgs.Empty)
    End Sub
End Class
