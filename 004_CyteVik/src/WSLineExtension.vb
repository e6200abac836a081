Imports Teldatra.CadLib

Public Module WSLineExtension
    ''' <summary>
    ''' Liegt ein WSPoint auf einer Linie aus Punkten (Sofern die Linie nicht gerade oder diagonal ist, ist diese Methode teuer)?
    ''' </summary>
    ''' <param name="Line">Die Linie</param>
    ''' <param name="Point">Der Punkt</param>
    ''' <returns>boolean</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsOnLine(Line As WSLine, Point As WSDataObject.WSPoint) As Boolean
        Dim prevp As WSDataObject.WSPoint

        With Line.Points.GetEnumerator()
            If .MoveNext() Then
                prevp = .Current

                While .MoveNext()
                    If Point.IsOnLine(prevp, .Current) Then Return True
                    prevp = .Current
                End While
            End If
        End With

        Return False
    End Function

    ''' <summary>
    ''' Schneidet eine Linie aus Punkten eine gegebene Linie (Sofern die Linie nicht gerade oder diagonal ist, ist diese Methode teuer)?
    ''' </summary>
    ''' <param name="Line">Die Linie</param>
    ''' <returns>boolean</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Intersect(Line As WSLine, Point1 As WSDataObject.WSPoint, Point2 As WSDataObject.WSPoint) As Boolean
        Dim prevp As WSDataObject.WSPoint

        With Line.Points.GetEnumerator()
            If .MoveNext() Then
                prevp = .Current

                While .MoveNext()
                    If WSDataObject.WSPoint.Intersect(prevp, .Current, Point1, Point2) Then Return True
                    prevp = .Current
                End While
            End If
        End With

        Return False
    End Function

    <Obsolete()>
    <Runtime.CompilerServices.Extension()> Public Function IsOnLine(Point1 As WSDataObject.WSPoint, Point2 As WSDataObject.WSPoint, Point3 As WSDataObject.WSPoint) As Boolean
        Dim a As Integer = Point2.X - Point3.X
        Dim b As Integer = Point2.Y - Point3.Y
        Dim lsegment As Double = Math.Sqrt((a * a) + (b * b))
        a = Point1.X - Point3.X
        b = Point1.Y - Point3.Y
        Dim lpoint1to3 As Double = Math.Sqrt((a * a) + (b * b))
        a = Point1.X - Point2.X
        b = Point1.Y - Point2.Y
        Dim lpoint1to2 As Double = Math.Sqrt((a * a) + (b * b))
        Return (lpoint1to3 + lpoint1to2 - lsegment) < 0.02
    End Function

End Module
