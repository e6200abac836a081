' Draws a quarter-circle arc centred on m_SelStart, previewed as a Path and modelled by a
' WSQuarterCircle from WSFactory. DrawSegment rebuilds the whole geometry from the current cursor,
' choosing the quadrant the cursor lies in.
Imports Teldatra.CadLib
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media

Public Class WSDrawQuarterCircle
	Inherits WSDrawHalfCircle

	Public Sub New(Parent As WSCDrawBoard)
           MyBase.New(Parent)
       End Sub

       Protected Overrides Sub CreateVisual()
           Dim W As Integer = m_Parent.LineWidth + 1
           m_Line = WSFactory.CreateWSQuarterCircle(m_Parent.LineStyle, W, Color)
           m_Visual = New Shapes.Path
           DrawSegment()
           m_Visual.StrokeThickness = W
           ' The preview stroke is Red whatever Color is set to.
           m_Visual.Stroke = WSDataObject.SystemColors(WSDataObject.ColorType.Red)
           wsc.Content.Children.Add(m_Visual)
           wsc.Content.Children.Remove(m_StartVisual)
       End Sub

	Protected Overrides Sub DrawSegment()
           Dim path As PathFigure = New PathFigure
           ' Radius is the larger absolute offset of the cursor from the centre, so the arc's
           ' extent follows the dominant axis.
           Dim R As Double = Math.Max(Math.Abs(m_MousePosition.X - m_SelStart.X), Math.Abs(m_MousePosition.Y - m_SelStart.Y))
           Dim Segment As ArcSegment
           ' Y grows downward, so a larger start Y means the cursor is above. Centre (100,100),
           ' cursor (130,80): R = 30, above and right, so the arc runs clockwise from (100,70) to
           ' (130,100). A cursor level with the centre uses the lower start point, and equal X
           ' takes the left side.
           If m_SelStart.Y > m_MousePosition.Y Then
               If m_SelStart.X < m_MousePosition.X Then
                   path.StartPoint = New Point(m_SelStart.X, m_SelStart.Y - R)
                   ' With equal radii and large-arc False the segment is the 90-degree arc between
                   ' the two axis points; the rotation angle has no effect on a circle.
                   Segment = New ArcSegment( _
                             New Point(m_SelStart.X + R, m_SelStart.Y), _
                             New Size(R, R), 90, False, SweepDirection.Clockwise, True)
               Else
                   path.StartPoint = New Point(m_SelStart.X, m_SelStart.Y - R)
                   Segment = New ArcSegment( _
                             New Point(m_SelStart.X - R, m_SelStart.Y), _
                             New Size(R, R), 90, False, SweepDirection.Counterclockwise, True)
               End If
           Else
               If m_SelStart.X < m_MousePosition.X Then
                   path.StartPoint = New Point(m_SelStart.X, m_SelStart.Y + R)
                   Segment = New ArcSegment( _
                             New Point(m_SelStart.X + R, m_SelStart.Y), _
                             New Size(R, R), 90, False, SweepDirection.Counterclockwise, True)
               Else
                   path.StartPoint = New Point(m_SelStart.X, m_SelStart.Y + R)
                   Segment = New ArcSegment( _
                             New Point(m_SelStart.X - R, m_SelStart.Y), _
                             New Size(R, R), 90, False, SweepDirection.Clockwise, True)
               End If
           End If
           path.Segments.Add(Segment)
           Dim geo As PathGeometry = New PathGeometry
           geo.Figures.Add(path)
           m_Visual.Data = geo
       End Sub
   End Class
