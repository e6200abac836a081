' Records one unconnected wire end on a page: its name, page reference and position, plus the side
' it opens toward, which is worked out from a second point.
Imports System.Windows
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject


Public Class OpenEnd
    Public Name As String
    Public Target As String
    Public Page As WSDataObject.PageUri
    Public PageWidth As Short
    Public Position As WSPoint
    Public Direction As Controls.ExpandDirection
    Public Id As IdData

    Public Overrides Function ToString() As String
        Return Page.GetPagePath(PageWidth) & " " & Name
    End Function

    Public Sub New(Name As String, Page As WSDataObject.PageUri, PageWidth As Short, Position As WSPoint, Direction As WSPoint)
        Me.Name = Name
        ' The page reference is given this end's position before it is stored.
        Page.Point = Position
        Me.Page = Page
        Me.PageWidth = PageWidth
        Me.Position = Position
        Dim Rel As WSPoint = Direction.Relative(Position)
        ' The larger component of Rel picks the axis, and a tie counts as vertical. For example,
        ' Rel (5, 2) gives Left and Rel (0, -3) gives Down.
        If Math.Abs(Rel.Y) < Math.Abs(Rel.X) Then
            If Rel.X > 0 Then
                Me.Direction = Controls.ExpandDirection.Left
            Else
                Me.Direction = Controls.ExpandDirection.Right
            End If
        Else
            If Rel.Y > 0 Then
                Me.Direction = Controls.ExpandDirection.Up
            Else
                Me.Direction = Controls.ExpandDirection.Down
            End If
        End If
    End Sub

End Class
