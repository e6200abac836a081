Imports Teldatra.CadLib

''' <summary>
''' A page area whose parts belong to one plant and location, e.g. Id "=A1+L1" between Point1 and
''' Point2.
''' </summary>
Public Class AOKRange
    Public Property Id As String
    Public Property Point1 As WSDataObject.WSPoint
    Public Property Point2 As WSDataObject.WSPoint

    Public Sub New()
    End Sub

    Public Sub New(Id As String, Point1 As WSDataObject.WSPoint, Point2 As WSDataObject.WSPoint)
        Me.Id = Id
        Me.Point1 = Point1
        Me.Point2 = Point2
    End Sub
End Class
