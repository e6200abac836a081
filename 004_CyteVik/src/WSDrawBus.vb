' Bus drawing tool that reuses the line tool, changing only the created object and its preview.
' Each click appends the snapped point to both the WSBus and a thick green polyline, and clicking
' the last point again removes it.
Imports System.Windows
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Public Class WSDrawBus
  Inherits WSDrawLine

#Region "Constructors"
  Sub New(Parent As WSCDrawBoard)
    MyBase.New(Parent)
    Color = ColorType.Bus
    Fill = WSDataObject.SystemColors(Color)
  End Sub
#End Region

#Region "Methods"
  Protected Overrides Sub CreateVisual()
    m_Line = WSFactory.CreateWSBus()

    m_Visual = New Shapes.Polyline
    m_Visual.StrokeThickness = 4

    m_Visual.Stroke = WSDataObject.SystemColors(ColorType.Green)
    m_Visual.Points.Add(m_MousePosition)
    wsc.Content.Children.Add(m_Visual)

    wsc.Content.Children.Remove(m_StartVisual)

  End Sub

  ''' <summary>
  ''' The preview holds one point more than m_Line because CreateVisual seeds it before the first
  ''' point is added; each removal takes one from both, so the gap stays. The first point is never
  ''' removed.
  ''' </summary>
  Protected Overrides Sub SetPoint()
    If m_Visual Is Nothing Then
      CreateVisual()
    End If

    Dim P As WSPoint = New WSPoint(m_MousePosition)
    If m_Line.Points.Any AndAlso m_Line.Points.Last = P Then
      If m_Line.Points.Count > 1 Then
        m_Line.Points.RemoveAt(m_Line.Points.Count - 1)
        m_Visual.Points.RemoveAt(m_Visual.Points.Count - 1)
      End If
    Else
      m_Line.Points.Add(P)
      m_Visual.Points.Add(m_MousePosition)
    End If

  End Sub

#End Region

End Class
