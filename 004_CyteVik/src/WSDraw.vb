' Interactive overlays for placing circles, dots, ellipses and filled rectangles on the board's
' page. Each class loads a page created from the parent's page into wsc and masks itself with a
' VisualBrush that shows wsc.Content through the board's current MouseRect. The MousePosition
' setter turns control pixels into snapped content coordinates and moves either a start marker or
' a preview shape. A first click fixes the start point and opens a measure box. A second click, or
' Tab/Enter in that box, commits the object through AddAndRender and resets to the marker. Cancel
' drops a pending shape first and closes the overlay only on a second call.
Imports System.Windows
Imports Teldatra
Imports Teldatra.CadLib

''' <summary>
''' Two-click circle tool: the first click fixes the centre and the second fixes the radius.
''' m_Visual being Nothing means it is waiting for a centre; otherwise a circle is pending.
''' </summary>
Public Class WSDrawCircle : Inherits WSLayerBase

  ''' <summary>
  ''' Red ring that follows the snapped cursor until the first click, when CreateVisual swaps it for
  ''' the preview.
  ''' </summary>
  Protected m_StartVisual As System.Windows.Shapes.Ellipse
  ''' <summary>
  ''' Marker radius in content units; 5 gives a 10 by 10 ellipse whose margin is offset by 5 so it
  ''' is centred on the cursor.
  ''' </summary>
  Protected m_Radius As Double = 5

  ''' <summary>
  ''' Circle data object being built; it is only non-Nothing between the first click and commit or
  ''' cancel, and GetMeasureText relies on it.
  ''' </summary>
  Protected m_Line As CadLib.WSCircle
  ''' <summary>
  ''' Preview ellipse, also used as the state flag by SetPoint, Cancel and the MousePosition setter.
  ''' </summary>
  Protected m_Visual As System.Windows.Shapes.Ellipse
  ''' <summary>
  ''' Snapped centre recorded at the first click; every radius is measured from it.
  ''' </summary>
  Protected m_SelStart As Point
  ''' <summary>
  ''' Field initializers run before the constructor body, so Fill below uses Red; a later change
  ''' only affects circles created by CreateVisual.
  ''' </summary>
  Property Color As CadLib.WSDataObject.ColorType = CadLib.WSDataObject.ColorType.Red

  Sub New(ByVal Parent As WSCDrawBoard)
    MyBase.New(Parent)
    ' Preview shapes are added to wsc.Content; only AddAndRender touches the view model.
    wsc.Load(CadLib.WSPage.CreateNew(Parent.ViewModel.Page))
    Me.Fill = WSDataObject.SystemColors(Me.Color)
    Me.Cursor = System.Windows.Input.Cursors.Pen
    wsc.MouseRect = Parent.ViewModel.MouseRect
    ' Centre of MouseRect as a fraction of the content size, e.g. rect (100,50,200,100) on
    ' 1000x500 content gives (0.2, 0.2).
    wsc.MousePoint = New System.Windows.Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width, (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)
    ' A Uniform, centred brush whose absolute viewbox is bound to MouseRect shows exactly the area
    ' the board displays, so overlay shapes line up with the page.
    Dim vbr As New System.Windows.Media.VisualBrush
    vbr.Stretch = Windows.Media.Stretch.Uniform
    vbr.AlignmentX = System.Windows.Media.AlignmentX.Center
    vbr.AlignmentY = System.Windows.Media.AlignmentY.Center
    vbr.ViewboxUnits = Windows.Media.BrushMappingMode.Absolute
    vbr.TileMode = Windows.Media.TileMode.None
    With vbr
      Dim binding As New System.Windows.Data.Binding("MouseRect")
      binding.Source = wsc
      System.Windows.Data.BindingOperations.SetBinding(vbr, System.Windows.Media.VisualBrush.ViewboxProperty, binding)
      binding = New System.Windows.Data.Binding("Content")
      binding.Source = wsc
      System.Windows.Data.BindingOperations.SetBinding(vbr, System.Windows.Media.VisualBrush.VisualProperty, binding)
    End With
    ' Used as an opacity mask, the brush lets the solid Fill appear only where wsc.Content draws
    ' something, i.e. the marker and preview shapes.
    Me.OpacityMask = vbr

    m_StartVisual = New System.Windows.Shapes.Ellipse
    m_StartVisual.StrokeThickness = 2
    m_StartVisual.Stroke = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Red)
    m_StartVisual.Width = m_Radius * 2
    m_StartVisual.Height = m_Radius * 2
    ' The marker lives in wsc.Content so the opacity mask makes it visible.
    wsc.Content.Children.Add(m_StartVisual)
  End Sub

  Public Overrides Property MousePosition As Point
    Get
      Return m_MousePosition
    End Get
    Set(value As Point)
      Dim r = wsc.MouseRect
      ' Content units per control pixel under Uniform stretch, the larger of the two ratios; e.g.
      ' a 400x400 control and a 200x100 rect give max(0.5, 0.25) = 0.5.
      Me.m_Zoom = Math.Max(r.Width / Me.ActualWidth, r.Height / Me.ActualHeight)
      Dim SnapValue As Double = Me.SnapSize * WSLayerBase.cCoordFactor
      ' Subtracts the letterbox margin, scales to content units and adds the rect origin. With the
      ' numbers above and rect origin (100,0), mouse (200,150) maps to x = 200*0.5+100 = 200 and y
      ' = (150-100)*0.5 = 25.
      Dim dx As Double = (value.X - (Me.ActualWidth - wsc.MouseRect.Width / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Width + wsc.MouseRect.X / wsc.Content.Width
      Dim dY As Double = (value.Y - (Me.ActualHeight - wsc.MouseRect.Height / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Height + wsc.MouseRect.Y / wsc.Content.Height
      ' CInt rounds to the nearest multiple of SnapValue, with ties going to even, so stored
      ' positions always lie on the snap grid.
      m_MousePosition.X = CInt(dx * wsc.Content.Width / SnapValue) * SnapValue
      m_MousePosition.Y = CInt(dY * wsc.Content.Height / SnapValue) * SnapValue

      ' While a circle is pending the radius is the larger axis distance, e.g. centre (100,100),
      ' mouse (130,90) gives dr 30, a 60x60 ellipse at margin (70,70).
      If m_Visual IsNot Nothing Then
        Dim dX2 As Double = m_MousePosition.X - m_SelStart.X
        Dim dY2 As Double = m_MousePosition.Y - m_SelStart.Y
        Dim dr As Double = Math.Max(Math.Abs(dX2), Math.Abs(dY2))
        Dim old As Thickness = m_Visual.Margin
        m_Visual.Width = dr * 2
        m_Visual.Height = dr * 2
        old.Left = m_SelStart.X - dr
        old.Top = m_SelStart.Y - dr
        m_Visual.Margin = old
      Else
        ' With nothing pending only the marker moves, centred on the snapped point.
        m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Creates the data object and a black preview, both with pen width LineWidth+1, and replaces the
  ''' marker in the content.
  ''' </summary>
  Protected Overridable Sub CreateVisual()
    Dim PenThickness As Integer = m_Parent.LineWidth + 1
    m_Line = WSFactory.CreateWSCircle(m_Parent.LineStyle, PenThickness, Me.Color)
    m_Visual = New System.Windows.Shapes.Ellipse
    m_Visual.StrokeThickness = PenThickness
    m_Visual.Stroke = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Black)
    wsc.Content.Children.Add(m_Visual)
    wsc.Content.Children.Remove(m_StartVisual)
  End Sub
  ''' <summary>
  ''' The first call starts a circle and returns Nothing. The second returns the finished circle, or
  ''' Nothing to keep it pending.
  ''' </summary>
  Private Function SetPoint() As CadLib.WSDataObject
    If m_Visual Is Nothing Then
      CreateVisual()
      Dim PenThickness As Integer = m_Parent.LineWidth + 1
      WSFactory.SetLineStyle(m_Visual, m_Parent.LineStyle)
      m_SelStart = m_MousePosition
      ' The zero-size preview is offset by half the pen; the setter repositions it on the next
      ' mouse move.
      m_Visual.Margin = New Thickness(m_MousePosition.X - PenThickness / 2, m_MousePosition.Y - PenThickness / 2, 0, 0)
      m_Visual.Width = 0
      m_Visual.Height = 0
      m_Line.Position = New CadLib.WSDataObject.WSPoint(m_MousePosition)
      ' Measure box starts at "0"; GetMeasureText refreshes it with the radius.
      CreateMeasureBox("0")
      Return Nothing
    Else
      Dim dX As Double = (m_MousePosition.X - m_SelStart.X)
      Dim dY As Double = (m_MousePosition.Y - m_SelStart.Y)
      ' Pixel distance divided by cCoordFactor gives the radius in data units; CShort rounds and
      ' throws OverflowException beyond the Short range.
      Dim dr As Short = CShort(Math.Max(Math.Abs(dX), Math.Abs(dY)) / WSLayerBase.cCoordFactor)
      ' A zero radius, e.g. a second click on the centre, leaves the circle pending.
      If dr = 0 Then Return Nothing
      m_Line.Radius = dr
      Return m_Line
    End If
  End Function
  ''' <summary>
  ''' Returns False after dropping a pending circle so the caller keeps the tool open. True means
  ''' the overlay was closed.
  ''' </summary>
  Public Overrides Function Cancel() As Boolean
    If m_Visual Is Nothing Then
      CloseOverlay()
      Return True
    Else
      wsc.Content.Children.Remove(m_Visual)
      ' Restores the marker at the current snapped position, the same reset used after a commit.
      m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      wsc.Content.Children.Add(m_StartVisual)
      m_Visual = Nothing
      m_Line = Nothing
      RemoveMeasureBox()
      Return False
    End If
  End Function
  ''' <summary>
  ''' Nothing is returned for the first click, so this block runs only on commit. It renders the
  ''' circle and returns to the marker state.
  ''' </summary>
  Private Sub WSDrawCircle_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
    Dim Obj As WSDataObject = SetPoint()
    If Obj IsNot Nothing Then
      m_Parent.ViewModel.AddAndRender(Obj)
      wsc.Content.Children.Remove(m_Visual)
      m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      wsc.Content.Children.Add(m_StartVisual)
      m_Visual = Nothing
      m_Line = Nothing
      RemoveMeasureBox()
    End If
  End Sub

  ''' <summary>
  ''' Shows the larger axis offset from the centre times m_Scale, matching the radius rule used
  ''' while dragging.
  ''' </summary>
  Protected Overrides Function GetMeasureText() As String
    Dim AbsPos As WSDataObject.WSPoint = New CadLib.WSDataObject.WSPoint(m_MousePosition)
    Dim RelPos As WSDataObject.WSPoint = AbsPos.Relative(m_Line.Position)
    Return CStr(Math.Max(Math.Abs(RelPos.X), Math.Abs(RelPos.Y)) * m_Scale)
  End Function
  ''' <summary>
  ''' Tab or Enter accepts a typed radius; ParseMeasureBox's X is used as the radius in data units.
  ''' </summary>
  Private Sub TextBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles m_MeasureBox.KeyDown
    Select Case e.Key
      Case Input.Key.Tab, Input.Key.Enter
        Dim r As Point = ParseMeasureBox()
        ' A value of zero or less clears the box and keeps the circle pending.
        If r.X > 0 Then
          m_Line.Radius = CShort(Math.Abs(r.X))
          m_Parent.ViewModel.AddAndRender(m_Line)
          wsc.Content.Children.Remove(m_Visual)
          m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
          wsc.Content.Children.Add(m_StartVisual)
          m_Visual = Nothing
          m_Line = Nothing
          RemoveMeasureBox()
        Else
          m_MeasureBox.Text = ""
        End If
    End Select
  End Sub
End Class

''' <summary>
''' Single-click dot tool with no pending state: each click adds a dot at the snapped position.
''' </summary>
Public Class WSDrawDot : Inherits WSLayerBase
  Protected m_Visual As System.Windows.Shapes.Ellipse
  Protected m_Radius As Double = 5
  Sub New(ByVal Parent As WSCDrawBoard)
    MyBase.New(Parent)
    wsc.Load(CadLib.WSPage.CreateNew(Parent.ViewModel.Page))
    Me.Fill = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Red)
    Me.Cursor = System.Windows.Input.Cursors.Pen
    wsc.MouseRect = Parent.ViewModel.MouseRect
    wsc.MousePoint = New System.Windows.Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width, (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)
    Dim vbr As New System.Windows.Media.VisualBrush
    vbr.Stretch = Windows.Media.Stretch.Uniform
    vbr.AlignmentX = System.Windows.Media.AlignmentX.Center
    vbr.AlignmentY = System.Windows.Media.AlignmentY.Center
    vbr.ViewboxUnits = Windows.Media.BrushMappingMode.Absolute
    vbr.TileMode = Windows.Media.TileMode.None
    With vbr
      Dim binding As New System.Windows.Data.Binding("MouseRect")
      binding.Source = wsc
      System.Windows.Data.BindingOperations.SetBinding(vbr, System.Windows.Media.VisualBrush.ViewboxProperty, binding)
      binding = New System.Windows.Data.Binding("Content")
      binding.Source = wsc
      System.Windows.Data.BindingOperations.SetBinding(vbr, System.Windows.Media.VisualBrush.VisualProperty, binding)
    End With
    Me.OpacityMask = vbr
    m_Visual = New System.Windows.Shapes.Ellipse
    m_Visual.StrokeThickness = 2
    m_Visual.Stroke = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Red)
    m_Visual.Width = m_Radius * 2
    m_Visual.Height = m_Radius * 2
    wsc.Content.Children.Add(m_Visual)
  End Sub
  Public Overrides Property MousePosition As Point
    Get
      Return m_MousePosition
    End Get
    Set(value As Point)
      Dim r = wsc.MouseRect
      Me.m_Zoom = Math.Max(r.Width / Me.ActualWidth, r.Height / Me.ActualHeight)
      Dim SnapValue As Double = Me.SnapSize * WSLayerBase.cCoordFactor
      Dim dx As Double = (value.X - (Me.ActualWidth - wsc.MouseRect.Width / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Width + wsc.MouseRect.X / wsc.Content.Width
      Dim dY As Double = (value.Y - (Me.ActualHeight - wsc.MouseRect.Height / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Height + wsc.MouseRect.Y / wsc.Content.Height
      m_MousePosition.X = CInt(dx * wsc.Content.Width / SnapValue) * SnapValue
      m_MousePosition.Y = CInt(dY * wsc.Content.Height / SnapValue) * SnapValue
      ' The marker ellipse follows the snapped cursor; the same coordinate mapping as the circle
      ' tool is used.
      If m_Visual IsNot Nothing Then m_Visual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
    End Set
  End Property
  Private Function SetPoint() As CadLib.WSDot
    Return WSFactory.CreateWSDot(New CadLib.WSDataObject.WSPoint(m_MousePosition))
  End Function
  ''' <summary>
  ''' Always closes the overlay, since a dot tool has nothing pending to drop.
  ''' </summary>
  Public Overrides Function Cancel() As Boolean
    wsc.Content.Children.Remove(m_Visual)
    m_Visual = Nothing
    CloseOverlay()
    Return True
  End Function

  Private Sub WSDrawDot_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
    Dim NewDot As CadLib.WSDot = SetPoint()
    m_Parent.ViewModel.AddAndRender(NewDot)
    ' The dot is rendered before its wire, and the wire is added only when the board's AutoConnect
    ' is on.
    If m_Parent.AutoConnect Then ConnectDot(NewDot.Position)
  End Sub
  ''' <summary>
  ''' Adds a two-point wire from the dot to the pin GetNextPin returns; with no pin nothing is
  ''' added.
  ''' </summary>
  Private Sub ConnectDot(ByVal Position As CadLib.WSDataObject.WSPoint)
    Dim NextPin As CadLib.WSPin = WSPageExtension.GetNextPin(m_Parent.ViewModel.Page, Position)
    If NextPin Is Nothing Then Exit Sub
    Dim ConnectWire As CadLib.WSWire = WSPageExtension.GetWireAtPoint(m_Parent.ViewModel.Page, Position)
    Dim NewWire As CadLib.WSWire
    ' A wire already at the dot's position gives its style to the new wire so the segment matches;
    ' otherwise the board's WireStyle is used.
    If ConnectWire IsNot Nothing Then
      NewWire = WSFactory.CreateWSWire(ConnectWire.Style)
    Else
      NewWire = WSFactory.CreateWSWire(m_Parent.WireStyle)
    End If
    NewWire.Points.Add(Position)
    NewWire.Points.Add(NextPin.AbsolutePosition)
    m_Parent.ViewModel.AddAndRender(NewWire)
  End Sub
End Class
''' <summary>
''' Two-click ellipse tool: the first click fixes one corner of the bounding box and the second
''' fixes the opposite corner.
''' </summary>
Public Class WSDrawEllipsis : Inherits WSLayerBase

  Protected m_StartVisual As System.Windows.Shapes.Ellipse
  Protected m_Radius As Double = 5

  Protected m_Line As CadLib.WSEllipsis
  Protected m_Visual As System.Windows.Shapes.Ellipse
  Protected m_SelStart As Point
  Property Color As CadLib.WSDataObject.ColorType = CadLib.WSDataObject.ColorType.Red

  Sub New(ByVal Parent As WSCDrawBoard)
    MyBase.New(Parent)
    wsc.Load(CadLib.WSPage.CreateNew(Parent.ViewModel.Page))
    Me.Fill = WSDataObject.SystemColors(Me.Color)
    Me.Cursor = System.Windows.Input.Cursors.Pen
    wsc.MouseRect = Parent.ViewModel.MouseRect
    wsc.MousePoint = New System.Windows.Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width, (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)
    Dim vbr As New System.Windows.Media.VisualBrush
    vbr.Stretch = Windows.Media.Stretch.Uniform
    vbr.AlignmentX = System.Windows.Media.AlignmentX.Center
    vbr.AlignmentY = System.Windows.Media.AlignmentY.Center
    vbr.ViewboxUnits = Windows.Media.BrushMappingMode.Absolute
    vbr.TileMode = Windows.Media.TileMode.None
    With vbr
      Dim binding As New System.Windows.Data.Binding("MouseRect")
      binding.Source = wsc
      System.Windows.Data.BindingOperations.SetBinding(vbr, System.Windows.Media.VisualBrush.ViewboxProperty, binding)
      binding = New System.Windows.Data.Binding("Content")
      binding.Source = wsc
      System.Windows.Data.BindingOperations.SetBinding(vbr, System.Windows.Media.VisualBrush.VisualProperty, binding)
    End With
    Me.OpacityMask = vbr

    m_StartVisual = New System.Windows.Shapes.Ellipse
    m_StartVisual.StrokeThickness = 2
    m_StartVisual.Stroke = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Red)
    m_StartVisual.Width = m_Radius * 2
    m_StartVisual.Height = m_Radius * 2
    wsc.Content.Children.Add(m_StartVisual)
  End Sub
  Public Overrides Property MousePosition As Point
    Get
      Return m_MousePosition
    End Get
    Set(value As Point)
      Dim r = wsc.MouseRect
      Me.m_Zoom = Math.Max(r.Width / Me.ActualWidth, r.Height / Me.ActualHeight)
      Dim SnapValue As Double = Me.SnapSize * WSLayerBase.cCoordFactor
      Dim dx As Double = (value.X - (Me.ActualWidth - wsc.MouseRect.Width / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Width + wsc.MouseRect.X / wsc.Content.Width
      Dim dY As Double = (value.Y - (Me.ActualHeight - wsc.MouseRect.Height / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Height + wsc.MouseRect.Y / wsc.Content.Height
      m_MousePosition.X = CInt(dx * wsc.Content.Width / SnapValue) * SnapValue
      m_MousePosition.Y = CInt(dY * wsc.Content.Height / SnapValue) * SnapValue

      ' Normalises drags in any direction so Width and Height stay positive. The preview is
      ' enlarged by the pen width so the stroke is centred on the true box.
      If m_Visual IsNot Nothing Then
        Dim dx2 As Double = m_MousePosition.X - m_SelStart.X
        Dim dy2 As Double = m_MousePosition.Y - m_SelStart.Y
        Dim old As Thickness = m_Visual.Margin
        Dim PenThickness As Integer = m_Parent.LineWidth + 1
        ' E.g. start (100,100), mouse (60,130), pen 3: left = 100-40-1.5 = 58.5, width 43; top
        ' 98.5, height 33.
        If dx2 < 0 Then
          old.Left = m_SelStart.X + dx2 - PenThickness / 2
          m_Visual.Width = -dx2 + PenThickness
        Else
          old.Left = m_SelStart.X - PenThickness / 2
          m_Visual.Width = dx2 + PenThickness
        End If
        If dy2 < 0 Then
          old.Top = m_SelStart.Y + dy2 - PenThickness / 2
          m_Visual.Height = -dy2 + PenThickness
        Else
          old.Top = m_SelStart.Y - PenThickness / 2
          m_Visual.Height = dy2 + PenThickness
        End If
        m_Visual.Margin = old
      Else
        m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same as the circle tool but builds an ellipse data object.
  ''' </summary>
  Protected Overridable Sub CreateVisual()
    Dim PenThickness As Integer = m_Parent.LineWidth + 1
    m_Line = WSFactory.CreateWSEllipsis(m_Parent.LineStyle, PenThickness, Me.Color)
    m_Visual = New System.Windows.Shapes.Ellipse
    m_Visual.StrokeThickness = PenThickness
    m_Visual.Stroke = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Black)
    wsc.Content.Children.Add(m_Visual)
    wsc.Content.Children.Remove(m_StartVisual)
  End Sub
  Private Function SetPoint() As CadLib.WSDataObject
    If m_Visual Is Nothing Then
      CreateVisual()
      Dim PenThickness As Integer = m_Parent.LineWidth + 1
      WSFactory.SetLineStyle(m_Visual, m_Parent.LineStyle)
      m_SelStart = m_MousePosition
      m_Visual.Margin = New Thickness(m_MousePosition.X - PenThickness / 2, m_MousePosition.Y - PenThickness / 2, 0, 0)
      m_Visual.Width = 0
      m_Visual.Height = 0
      m_Line.Position = New CadLib.WSDataObject.WSPoint(m_MousePosition)
      ' The measure box uses "X;Y" for the corner offset, as GetMeasureText writes it.
      CreateMeasureBox("0;0")
      Return Nothing
    Else
      ' As with the circle, a second click on the start row or column keeps the first click
      ' pending instead of committing an ellipse with zero extent.
      If m_MousePosition.X = m_SelStart.X OrElse m_MousePosition.Y = m_SelStart.Y Then Return Nothing
      ' Position2 is the opposite corner in absolute snapped coordinates.
      m_Line.Position2 = New CadLib.WSDataObject.WSPoint(m_MousePosition)
      Return m_Line
    End If
  End Function
  Public Overrides Function Cancel() As Boolean
    If m_Visual Is Nothing Then
      CloseOverlay()
      Return True
    Else
      wsc.Content.Children.Remove(m_Visual)
      m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      wsc.Content.Children.Add(m_StartVisual)
      m_Visual = Nothing
      m_Line = Nothing
      RemoveMeasureBox()
      Return False
    End If
  End Function
  Private Sub WSDrawEllipsis_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
    Dim Obj As WSDataObject = SetPoint()
    If Obj IsNot Nothing Then
      m_Parent.ViewModel.AddAndRender(Obj)
      wsc.Content.Children.Remove(m_Visual)
      m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      wsc.Content.Children.Add(m_StartVisual)
      m_Visual = Nothing
      m_Line = Nothing
      RemoveMeasureBox()
    End If
  End Sub

  ''' <summary>
  ''' Writes the raw offset from the first corner as "X;Y", without the m_Scale factor the circle
  ''' tool applies.
  ''' </summary>
  Protected Overrides Function GetMeasureText() As String
    Dim AbsPos As WSDataObject.WSPoint = New CadLib.WSDataObject.WSPoint(m_MousePosition)
    Dim RelPos As WSDataObject.WSPoint = AbsPos.Relative(m_Line.Position)
    Return RelPos.X.ToString & ";" & RelPos.Y.ToString
  End Function

  Private Sub TextBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles m_MeasureBox.KeyDown
    Select Case e.Key
      Case Input.Key.Tab, Input.Key.Enter
        Dim r As Point = ParseMeasureBox()
        ' Both offsets must be non-zero. Each is converted to Short and added to Position to give
        ' the absolute corner.
        If r.X <> 0 AndAlso r.Y <> 0 Then
          m_Line.Position2 = m_Line.Position.Absolute(New CadLib.WSDataObject.WSPoint(CShort(r.X), CShort(r.Y)))
          m_Parent.ViewModel.AddAndRender(m_Line)
          wsc.Content.Children.Remove(m_Visual)
          m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
          wsc.Content.Children.Add(m_StartVisual)
          m_Visual = Nothing
          m_Line = Nothing
          RemoveMeasureBox()
        Else
          m_MeasureBox.Text = ""
        End If
    End Select
  End Sub
End Class
''' <summary>
''' Filled variant of the rectangle tool: it reuses the inherited fields and measure-box handling
''' and overrides dragging, preview creation and point setting.
''' </summary>
Public Class WSDrawFilledRectangle : Inherits WSDrawRectangle
  Sub New(ByVal Parent As WSCDrawBoard)
    MyBase.New(Parent)
  End Sub
  Public Overrides Property MousePosition As Point
    Get
      Return m_MousePosition
    End Get
    Set(value As Point)
      Dim r = wsc.MouseRect
      Me.m_Zoom = Math.Max(r.Width / Me.ActualWidth, r.Height / Me.ActualHeight)
      Dim SnapValue As Double = Me.SnapSize * WSLayerBase.cCoordFactor
      Dim dx As Double = (value.X - (Me.ActualWidth - wsc.MouseRect.Width / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Width + wsc.MouseRect.X / wsc.Content.Width
      Dim dY As Double = (value.Y - (Me.ActualHeight - wsc.MouseRect.Height / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Height + wsc.MouseRect.Y / wsc.Content.Height
      m_MousePosition.X = CInt(dx * wsc.Content.Width / SnapValue) * SnapValue
      m_MousePosition.Y = CInt(dY * wsc.Content.Height / SnapValue) * SnapValue
      ' A filled preview has no stroke, so unlike the ellipse no pen padding is added; negative
      ' drags are still normalised.
      If m_Visual IsNot Nothing Then
        Dim dx2 As Double = m_MousePosition.X - m_SelStart.X
        Dim dy2 As Double = m_MousePosition.Y - m_SelStart.Y
        Dim old As Thickness = m_Visual.Margin
        If dx2 < 0 Then
          old.Left = m_SelStart.X + dx2
          m_Visual.Width = -dx2
        Else
          old.Left = m_SelStart.X
          m_Visual.Width = dx2
        End If
        If dy2 < 0 Then
          old.Top = m_SelStart.Y + dy2
          m_Visual.Height = -dy2
        Else
          old.Top = m_SelStart.Y
          m_Visual.Height = dy2
        End If
        m_Visual.Margin = old
      Else
        m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
      End If
    End Set
  End Property
  ''' <summary>
  ''' Creates a filled rectangle in Color and a black filled preview rectangle, then removes the
  ''' marker.
  ''' </summary>
  Protected Overrides Sub CreateVisual()
    m_Line = WSFactory.CreateWSFilledRect(Me.Color)
    m_Visual = New System.Windows.Shapes.Rectangle
    m_Visual.Fill = CadLib.WSDataObject.SystemColors(CadLib.WSDataObject.ColorType.Black)
    wsc.Content.Children.Add(m_Visual)
    wsc.Content.Children.Remove(m_StartVisual)
  End Sub
  ''' <summary>
  ''' Point1 is set on the first click and Point2 on the second. A second click sharing the start's
  ''' row or column returns Nothing and keeps the rectangle pending.
  ''' </summary>
  Protected Overrides Function SetPoint() As CadLib.WSDataObject
    If m_Visual Is Nothing Then
      CreateVisual()
      m_SelStart = m_MousePosition
      m_Visual.Margin = New Thickness(m_MousePosition.X, m_MousePosition.Y, 0, 0)
      m_Visual.Width = 0
      m_Visual.Height = 0
      m_Line.Point1 = New CadLib.WSDataObject.WSPoint(m_MousePosition)
      CreateMeasureBox("0;0")
      Return Nothing
    Else
      If m_MousePosition.X = m_SelStart.X OrElse m_MousePosition.Y = m_SelStart.Y Then Return Nothing
      m_Line.Point2 = New CadLib.WSDataObject.WSPoint(m_MousePosition)
      Return m_Line
    End If
  End Function
End Class
