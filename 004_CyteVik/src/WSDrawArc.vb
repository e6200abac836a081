' Interactive tool layer that draws a circular arc in three clicks: the first fixes the center,
' the second fixes the start point and radius, and the third fixes the end point. The drawing
' state is carried by which preview shapes exist. No m_Visual means idle, m_Visual with m_SegLine
' means the radius is being picked, and m_Visual without m_SegLine means the end angle is being
' picked. MousePosition snaps the pointer and updates the preview for the current state. SetPoint,
' the measure box key handler and Cancel advance or reset that state, and a finished WSArc goes to
' the view model.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Public Class WSDrawArc
  Inherits WSLayerBase

#Region "Properties"
  ''' <summary>
  ''' Gray marker circle that follows the snapped pointer while idle; it is removed while an arc is
  ''' drawn and re-added on reset.
  ''' </summary>
  Protected m_StartVisual As Shapes.Ellipse
  ''' <summary>
  ''' Radius of the idle marker; the marker is 2 * m_Radius wide and is offset by m_Radius so it
  ''' centers on the pointer.
  ''' </summary>
  Protected m_Radius As Double = 5

  ''' <summary>
  ''' Arc under construction: Position is the center, Position2 the start point and Position3 the
  ''' end point.
  ''' </summary>
  Protected m_Line As WSArc

  ''' <summary>
  ''' Preview circle while the radius is picked. After the second point it is taken off the canvas
  ''' but kept, so a non-Nothing value still marks drawing in progress, and its StrokeThickness is
  ''' reused for m_Arc.
  ''' </summary>
  Protected m_Visual As Shapes.Ellipse
  ''' <summary>
  ''' Center-to-pointer line; it must hold two points because the MousePosition setter writes
  ''' Points(1).
  ''' </summary>
  Protected m_SegLine As Shapes.Polyline
  Protected m_Arc As Shapes.Path

  ''' <summary>
  ''' Snapped center, used to size and place the preview circle.
  ''' </summary>
  Protected m_SelStart As Point

  Public Property Color As ColorType
#End Region

#Region "Constructors"
  Sub New(Parent As WSCDrawBoard)
    MyBase.New(Parent)

    Color = ColorType.Green
    wsc.Load(WSPage.CreateNew(Parent.ViewModel.Page))
    Me.Fill = WSDataObject.SystemColors(Color)
    Me.Cursor = Cursors.Pen

    wsc.MouseRect = Parent.ViewModel.MouseRect
    ' Normalized pointer position: the center of MouseRect divided by the content size, so values
    ' run from 0 to 1 across the content.
    wsc.MousePoint = New Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width, (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)

    ' The layer is masked by a brush that shows wsc.Content cropped to MouseRect; the bindings
    ' keep the viewbox and visual in step with wsc.
    Dim Mask As New VisualBrush
    Mask.Stretch = Stretch.Uniform
    Mask.AlignmentX = AlignmentX.Center
    Mask.AlignmentY = AlignmentY.Center
    Mask.ViewboxUnits = BrushMappingMode.Absolute
    Mask.TileMode = TileMode.None

    Dim B As New Binding("MouseRect")
    B.Source = wsc
    BindingOperations.SetBinding(Mask, VisualBrush.ViewboxProperty, B)

    B = New Binding("Content")
    B.Source = wsc

    BindingOperations.SetBinding(Mask, VisualBrush.VisualProperty, B)
    Me.OpacityMask = Mask

    m_StartVisual = New Shapes.Ellipse
    m_StartVisual.StrokeThickness = 2
    m_StartVisual.Stroke = WSDataObject.SystemColors(ColorType.Gray)
    m_StartVisual.Width = m_Radius * 2
    m_StartVisual.Height = m_Radius * 2

    wsc.Content.Children.Add(m_StartVisual)
  End Sub
#End Region

#Region "Methods"
  Public Overrides Property MousePosition As Point
    Get
      Return m_MousePosition
    End Get
    Set(value As Point)
      Dim Rect As Rect = wsc.MouseRect
      ' Screen-to-content scale; taking the larger ratio matches the mask's uniform stretch, which
      ' letterboxes the other axis.
      m_Zoom = (Math.Max(Rect.Width / Me.ActualWidth, Rect.Height / Me.ActualHeight))
      Dim Step_size = SnapSize * cCoordFactor
      ' Removes the letterbox offset, scales to content units, adds the MouseRect origin and
      ' expresses the result as a fraction of the content size.
      Dim X = (((value.X - (Me.ActualWidth - wsc.MouseRect.Width / m_Zoom) / 2) * m_Zoom / wsc.Content.Width) + wsc.MouseRect.X / wsc.Content.Width)
      Dim Y = (((value.Y - (Me.ActualHeight - wsc.MouseRect.Height / m_Zoom) / 2) * m_Zoom / wsc.Content.Height) + wsc.MouseRect.Y / wsc.Content.Height)
      ' Snaps to the grid: with Step_size 10 and a content X of 23.7, CInt(2.37) gives 2 and X
      ' becomes 20. CInt rounds to nearest, so the pointer snaps to the closest grid line.
      m_MousePosition.X = CInt(X * wsc.Content.Width / Step_size) * Step_size
      m_MousePosition.Y = CInt(Y * wsc.Content.Height / Step_size) * Step_size

      If m_Visual IsNot Nothing Then
        If m_SegLine Is Nothing Then
          m_Arc.Data = CalculatePath()
        Else
          ' Radius phase: the circle is sized to the center-to-pointer distance, and its margin
          ' keeps its middle on m_SelStart; a pointer at (3,4) from the center gives R = 5 and a
          ' circle 10 wide.
          Dim X1 As Double = m_MousePosition.X - m_SelStart.X
          Dim Y1 As Double = m_MousePosition.Y - m_SelStart.Y
          Dim R As Double = Math.Sqrt(X1 * X1 + Y1 * Y1)
          Dim Margin As Thickness = m_Visual.Margin
          m_Visual.Width = R * 2
          m_Visual.Height = R * 2
          Margin.Left = m_SelStart.X - R
          Margin.Top = m_SelStart.Y - R
          m_Visual.Margin = Margin
          m_SegLine.Points(1) = m_MousePosition
        End If
      Else
        m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      End If

    End Set
  End Property

  Protected Overridable Sub CreateVisual()
    ' Arc and preview strokes are one wider than the board's line width.
    Dim LineWidth As Integer = m_Parent.LineWidth + 1
    m_Line = WSFactory.CreateWSArc(m_Parent.LineStyle, LineWidth, Color)

    m_Visual = New Shapes.Ellipse
    m_Visual.StrokeThickness = LineWidth

    m_Visual.Stroke = WSDataObject.SystemColors(ColorType.White)
    wsc.Content.Children.Add(m_Visual)

    m_SegLine = New Shapes.Polyline
    m_SegLine.StrokeThickness = 1

    m_SegLine.Stroke = WSDataObject.SystemColors(ColorType.White)
    ' Only the first point is added here; SetPoint adds the second, which the MousePosition setter
    ' then moves.
    m_SegLine.Points.Add(m_MousePosition)

    wsc.Content.Children.Add(m_SegLine)

    wsc.Content.Children.Remove(m_StartVisual)

  End Sub

  ''' <summary>
  ''' Builds the preview arc from the start direction to the pointer direction around the center.
  ''' Both points are taken relative to the center and divided by Q (length over radius), which sets
  ''' their length to the radius. Returns Nothing when the radius is zero or either point lies on
  ''' the center.
  ''' </summary>
  Private Function CalculatePath() As PathGeometry
    CalculatePath = Nothing
    Dim P1 As Point = m_Line.Position.ToPoint
    Dim P2 As Point = m_Line.Position2.Relative(m_Line.Position).ToPoint
    Dim P3 As Point = New WSPoint(m_MousePosition).Relative(m_Line.Position).ToPoint

    Dim Radius As Double = m_Line.Radius * cCoordFactor
    If Radius = 0.0 Then Exit Function

    Dim Q1 As Double = Math.Sqrt(P2.X * P2.X + P2.Y * P2.Y) / Radius
    Dim Q2 As Double = Math.Sqrt(P3.X * P3.X + P3.Y * P3.Y) / Radius

    If Q1 = 0 OrElse Q2 = 0 Then Exit Function

    Dim Rad1 As Double = GetRad(P2, Radius * Q1)
    Dim Rad2 As Double = GetRad(P3, Radius * Q2)
    Dim Figure As PathFigure = New PathFigure

    Figure.StartPoint = New Point(P1.X + P2.X / Q1, P1.Y + P2.Y / Q1)
    Dim ArcS As ArcSegment

    ' Angles grow counterclockwise on screen, so this is the counterclockwise sweep from start to
    ' end, normalized into 0 to 2π; a sweep above π needs the large-arc flag. For Rad1 = 0 and
    ' Rad2 = 3π/2 the sweep is 3π/2, so a large arc is drawn.
    If ((Rad2 - Rad1 + 2 * Math.PI) Mod (2 * Math.PI)) > Math.PI Then
      ArcS = New ArcSegment(New Point(P1.X + P3.X / Q2, P1.Y + P3.Y / Q2), New Size(Radius, Radius), 0, True, SweepDirection.Counterclockwise, True)
    Else
      ArcS = New ArcSegment(New Point(P1.X + P3.X / Q2, P1.Y + P3.Y / Q2), New Size(Radius, Radius), 0, False, SweepDirection.Counterclockwise, True)
    End If
    Figure.Segments.Add(ArcS)

    CalculatePath = New PathGeometry With {.Figures = New PathFigureCollection({Figure})}
  End Function

  ''' <summary>
  ''' Angle of a point around the center, with screen Y pointing down so angles turn
  ''' counterclockwise on screen. Points above the center give acos in 0 to π, lower right gives
  ''' 3π/2 to 2π, and lower left gives π to 3π/2.
  ''' </summary>
  Private Function GetRad(relPosition As Point, rad As Double) As Double
    If relPosition.Y < 0 Then
      If relPosition.X > 0 Then
        GetRad = Math.Acos(relPosition.X / rad)
      Else
        GetRad = Math.Acos(relPosition.X / rad)
      End If
    Else
      If relPosition.X > 0 Then
        GetRad = 2 * Math.PI + Math.Asin(-relPosition.Y / rad)
      Else
        GetRad = Math.PI - Math.Asin(-relPosition.Y / rad)
      End If
    End If
  End Function

  ''' <summary>
  ''' Advances one click and returns the finished arc only on the third click; otherwise it returns
  ''' Nothing.
  ''' </summary>
  Private Function SetPoint() As WSDataObject
    SetPoint = Nothing

    If m_Visual Is Nothing Then
      CreateVisual()
      Dim LineWidth As Integer = m_Parent.LineWidth + 1
      WSFactory.SetLineStyle(m_Visual, m_Parent.LineStyle)
      m_SelStart = m_MousePosition
      m_Visual.Margin = New Thickness(m_MousePosition.X - LineWidth / 2, m_MousePosition.Y - LineWidth / 2, 0, 0)
      m_Visual.Width = 0
      m_Visual.Height = 0
      ' Second polyline point, which the MousePosition setter keeps on the pointer.
      m_SegLine.Points.Add(m_MousePosition)
      m_Line.Position = New WSPoint(m_MousePosition)
      CreateMeasureBox("0;0")
    ElseIf m_SegLine Is Nothing Then
      ' Third click: the pointer direction is scaled onto the circle; with radius 10 and the
      ' pointer at (3,4), the factor is 2 and the end point is (6,8) from the center. A click
      ' exactly on the center is ignored.
      Dim P As WSPoint = New WSPoint(m_MousePosition).Relative(m_Line.Position)
      Dim Q As Point = P.ToPoint
      If Q.X = 0 AndAlso Q.Y = 0 Then Exit Function
      Dim RelRadius = m_Line.Radius / Math.Sqrt((Math.Pow(Q.X, 2) + Math.Pow(Q.Y, 2)))
      Q.X *= RelRadius
      Q.Y *= RelRadius

      m_Line.Position3 = New WSPoint(Q).Absolute(m_Line.Position)
      SetPoint = m_Line
    Else
      ' Second click: a start point equal to the center would give a zero radius, so the whole arc
      ' is cancelled instead.
      m_Line.Position2 = New WSPoint(m_MousePosition)
      If m_Line.Position = m_Line.Position2 Then
        Cancel()
      Else
        Dim P As WSPoint = m_Line.Position2.Relative(m_Line.Position)
        m_Line.Radius = Math.Sqrt(Math.Pow(P.X, 2) + Math.Pow(P.Y, 2))

        ' Dropping m_SegLine switches to the end-angle phase, while m_Visual is only removed from
        ' the canvas.
        wsc.Content.Children.Remove(m_SegLine)
        m_SegLine = Nothing
        wsc.Content.Children.Remove(m_Visual)
        m_Arc = New Shapes.Path
        m_Arc.Data = CalculatePath()
        m_Arc.StrokeThickness = m_Visual.StrokeThickness
        m_Arc.Stroke = WSDataObject.SystemColors(ColorType.White)
        WSFactory.SetLineStyle(m_Arc, m_Parent.LineStyle)

        wsc.Content.Children.Add(m_Arc)
      End If
    End If

  End Function

  ''' <summary>
  ''' When idle, closes the overlay and returns True. Otherwise it discards the arc in progress,
  ''' restores the idle marker and returns False, leaving the tool open.
  ''' </summary>
  Public Overrides Function Cancel() As Boolean
    Cancel = False
    If m_Visual Is Nothing Then
      CloseOverlay()
      Return True
    End If

    wsc.Content.Children.Remove(m_Visual)
    wsc.Content.Children.Remove(m_SegLine)
    wsc.Content.Children.Remove(m_Arc)
    m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
    wsc.Content.Children.Add(m_StartVisual)

    m_Visual = Nothing
    m_SegLine = Nothing
    m_Arc = Nothing
    m_Line = Nothing

    RemoveMeasureBox()

  End Function

  Private Sub WSDrawArc_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
    Dim Line As WSDataObject = SetPoint()

    ' A returned arc is committed to the view model, then the layer resets to idle the same way
    ' Cancel does.
    If Line IsNot Nothing Then
      m_Parent.ViewModel.AddAndRender(Line)
      wsc.Content.Children.Remove(m_Visual)
      wsc.Content.Children.Remove(m_SegLine)
      wsc.Content.Children.Remove(m_Arc)
      m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      wsc.Content.Children.Add(m_StartVisual)

      m_Visual = Nothing
      m_SegLine = Nothing
      m_Arc = Nothing
      m_Line = Nothing

      RemoveMeasureBox()
    End If

  End Sub

  ''' <summary>
  ''' Pointer offset from the arc center, multiplied by m_Scale and written as "x;y", the same
  ''' format the measure box starts with.
  ''' </summary>
  Protected Overrides Function GetMeasureText() As String
    Dim p As WSDataObject.WSPoint = New WSDataObject.WSPoint(m_MousePosition).Relative(m_Line.Position)
    Return CStr(p.X * m_Scale) & ";" & CStr(p.Y * m_Scale)
  End Function

  Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles m_MeasureBox.KeyDown

    Select Case e.Key
      Case Key.Tab, Key.Return
        ' Typed offset from the center; a zero offset is rejected by clearing the box.
        Dim P As Point = ParseMeasureBox()

        If P.X <> 0 OrElse P.Y <> 0 Then
          ' End-angle phase: the typed direction is scaled onto the circle as on the third click,
          ' then the arc is committed and the layer reset.
          If m_SegLine Is Nothing Then
            Dim RelRadius = m_Line.Radius / Math.Sqrt((Math.Pow(P.X, 2) + Math.Pow(P.Y, 2)))
            P.X *= RelRadius
            P.Y *= RelRadius
            m_Line.Position3 = New WSDataObject.WSPoint(P).Absolute(m_Line.Position)
            m_Parent.ViewModel.AddAndRender(m_Line)

            wsc.Content.Children.Remove(m_Visual)
            wsc.Content.Children.Remove(m_SegLine)
            wsc.Content.Children.Remove(m_Arc)
            m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
            wsc.Content.Children.Add(m_StartVisual)

            m_Visual = Nothing
            m_SegLine = Nothing
            m_Arc = Nothing
            m_Line = Nothing

            RemoveMeasureBox()
          Else
            ' Radius phase: the typed offset becomes the start point. CShort rounds each
            ' coordinate and throws OverflowException outside the Short range.
            m_Line.Position2 = m_Line.Position.Absolute(New WSDataObject.WSPoint(CShort(P.X), CShort(P.Y)))
            If m_Line.Position = m_Line.Position2 Then
              Cancel()
            Else
              Dim Q As WSDataObject.WSPoint = m_Line.Position2.Relative(m_Line.Position)
              m_Line.Radius = Math.Sqrt(Math.Pow(Q.X, 2) + Math.Pow(Q.Y, 2))

              wsc.Content.Children.Remove(m_SegLine)
              m_SegLine = Nothing
              wsc.Content.Children.Remove(m_Visual)
              m_Arc = New Shapes.Path
              m_Arc.Data = CalculatePath()
              m_Arc.StrokeThickness = m_Visual.StrokeThickness
              m_Arc.Stroke = WSDataObject.SystemColors(ColorType.White)

              wsc.Content.Children.Add(m_Arc)
            End If
          End If
        Else
          m_MeasureBox.Text = ""
        End If

    End Select
  End Sub

#End Region

End Class
