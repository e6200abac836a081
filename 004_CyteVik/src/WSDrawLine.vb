' Draws a multi-point line on an overlay page created from the board's page, snapping the cursor
' to a grid. A VisualBrush opacity mask bound to the overlay's MouseRect and Content lets the
' layer's fill show only where overlay shapes are drawn. Each click goes through SetPoint, which
' grows the WSLine model and its Polyline preview together. The MousePosition setter drags the
' preview's last point. Cancel commits a line of two or more points and returns True only when no
' line was started.
Imports Teldatra.CadLib
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Data

Public Class WSDrawLine
	Inherits WSLayerBase

	Public Sub New(Parent As WSCDrawBoard)
		MyBase.New(Parent)
           wsc.Load(Teldatra.CadLib.WSPage.CreateNew(Parent.ViewModel.Page))
           ' Color is still Black here, because property initializers run right after MyBase.New;
           ' changing Color later leaves this Fill as it is.
           Me.Fill = WSDataObject.SystemColors(Color)
           Me.Cursor = Cursors.Pen
           wsc.MouseRect = Parent.ViewModel.MouseRect
           ' MousePoint is the centre of MouseRect as a fraction of the content size: rect
           ' (100,50,200,100) on content 800×400 gives (0.25, 0.25).
           wsc.MousePoint = New Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width, (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)
           Dim Mask As New VisualBrush()
           Mask.Stretch = Stretch.Uniform
           Mask.AlignmentX = AlignmentX.Center
           Mask.AlignmentY = AlignmentY.Center
           Mask.ViewboxUnits = BrushMappingMode.Absolute
           Mask.TileMode = TileMode.None
           BindingOperations.SetBinding(Mask, VisualBrush.ViewboxProperty, New Binding("MouseRect") With {.Source = wsc})
           BindingOperations.SetBinding(Mask, VisualBrush.VisualProperty, New Binding("Content") With {.Source = wsc})

           Me.OpacityMask = Mask
           m_StartVisual = New Shapes.Ellipse
           m_StartVisual.StrokeThickness = 2
           m_StartVisual.Stroke = WSDataObject.SystemColors(WSDataObject.ColorType.Black)
           m_StartVisual.Width = m_Radius * 2
           m_StartVisual.Height = m_Radius * 2
           wsc.Content.Children.Add(m_StartVisual)


       End Sub

	Protected m_StartVisual As Shapes.Ellipse
	Protected m_Radius As Double = 5
	Protected m_Line As WSLine
	Protected m_Visual As Polyline
       Public Property Color As WSDataObject.ColorType = WSDataObject.ColorType.Black

	Public Overrides Property MousePosition As Windows.Point
		Get
			Return m_MousePosition
		End Get
		Set(Value As Windows.Point)
               Dim Bounds As Rect = wsc.MouseRect
               ' Uniform stretch scales by the larger ratio, giving screen-to-content zoom; the
               ' letterbox margin of the shorter axis is subtracted below.
               m_Zoom = Math.Max(Bounds.Width / ActualWidth, Bounds.Height / ActualHeight)
               Dim SnapValue As Double = SnapSize * cCoordFactor
               Dim pX As Double = (Value.X - (ActualWidth - wsc.MouseRect.Width / m_Zoom) / 2) * m_Zoom / wsc.Content.Width + wsc.MouseRect.X / wsc.Content.Width
               Dim pY As Double = (Value.Y - (ActualHeight - wsc.MouseRect.Height / m_Zoom) / 2) * m_Zoom / wsc.Content.Height + wsc.MouseRect.Y / wsc.Content.Height
               ' CInt rounds to nearest with halves to even, so with SnapValue 10 a content X of
               ' 47 snaps to 50 and 44 to 40.
               m_MousePosition.X = CInt(pX * wsc.Content.Width / SnapValue) * SnapValue
               m_MousePosition.Y = CInt(pY * wsc.Content.Height / SnapValue) * SnapValue

               ' While drawing, the preview's last point is a rubber-band point following the
               ' cursor; before the first click only the start marker moves, centred on it.
               If m_Visual IsNot Nothing Then
                   m_Visual.Points(m_Visual.Points.Count - 1) = m_MousePosition
               Else
                   m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
               End If
           End Set
	End Property
       Protected Sub WSDrawLine_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
           SetPoint()
       End Sub
       Protected Overridable Sub CreateVisual()
           Dim W As Integer = m_Parent.LineWidth + 1
           m_Line = WSFactory.CreateWSLine(m_Parent.LineStyle, W, Color)
           m_Visual = New Polyline
           m_Visual.StrokeThickness = W
           m_Visual.Stroke = WSDataObject.SystemColors(Color)
           ' This point becomes the rubber-band end; SetPoint then adds the fixed point, so while
           ' drawing the Polyline holds one more point than m_Line.
           m_Visual.Points.Add(m_MousePosition)
           wsc.Content.Children.Add(m_Visual)
           wsc.Content.Children.Remove(m_StartVisual)
       End Sub

       Protected Overridable Sub SetPoint()
           If m_Visual Is Nothing Then
               CreateVisual()
               WSFactory.SetLineStyle(m_Visual, m_Parent.LineStyle)
           End If
           Dim Pt As New WSDataObject.WSPoint(m_MousePosition)
           ' Clicking the last fixed point again undoes it: dropping the rubber-band point makes
           ' that fixed point the moving end. The first point is never removed this way.
           If m_Line.Points.Any AndAlso m_Line.Points.Last = Pt Then
               If m_Line.Points.Count > 1 Then
                   m_Line.Points.RemoveAt(m_Line.Points.Count - 1)
                   m_Visual.Points.RemoveAt(m_Visual.Points.Count - 1)
               End If
           Else
               m_Line.Points.Add(Pt)
               m_Visual.Points.Add(m_MousePosition)
           End If
       End Sub

       Public Overrides Function Cancel() As Boolean
           If m_Line Is Nothing Then
               CloseOverlay()
               Return True
           End If
           ' A single-point line is discarded rather than committed.
           If m_Line.Points.Count > 1 Then
               m_Parent.ViewModel.AddAndRender(m_Line)
           End If
           wsc.Content.Children.Clear()
           If m_MeasureBox IsNot Nothing Then
               m_Parent.Children.Remove(m_MeasureBox)
               m_MeasureBox = Nothing
           End If
           m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
           wsc.Content.Children.Add(m_StartVisual)
           m_Visual = Nothing
           m_Line = Nothing
           Return False
       End Function
End Class
