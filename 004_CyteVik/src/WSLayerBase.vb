Imports System.Globalization
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' Base of the board's overlays (drawing tools, paste, point picking, SmartScreen). An overlay
''' covers the whole board; it is painted with Fill where its own view model (wsc) has content,
''' because the derived tools set OpacityMask to a VisualBrush of wsc.Content. Mouse positions are
''' kept in content units (page units times cCoordFactor), snapped by the tools.
''' </summary>
Public Class WSLayerBase
    Inherits Shapes.Shape

    Public Shared ReadOnly cCoordFactor As Double = WSCViewModel.cCoordFactor

    Protected wsc As New WSCViewModel
    Protected m_Parent As WSCDrawBoard
    Protected m_MousePosition As Point
    ''' <summary>Content units per screen pixel, worked out by the tools on each move.</summary>
    Protected m_Zoom As Double = 1
    ''' <summary>Display units (pixel, mm, inch) per page unit, for the measure box.</summary>
    Protected m_Scale As Double = 1
    Protected m_Trans As TranslateTransform
    Protected WithEvents m_MeasureBox As TextBox
    Private m_MeasureTyped As Boolean
    Private m_ViewZoom As Double = 1

    Public Sub New(ByVal Parent As WSCDrawBoard)
        m_Parent = Parent
        m_Scale = Parent.CoordinateScale
        Focusable = False
    End Sub

    Protected Overrides ReadOnly Property DefiningGeometry As Geometry
        Get
            Dim W As Double = If(Double.IsNaN(Width), 0, Width)
            Dim H As Double = If(Double.IsNaN(Height), 0, Height)
            Return New RectangleGeometry(New Rect(0, 0, W, H))
        End Get
    End Property

    Public Property SnapSize As Integer = 10

    Public Property Zoom As Double
        Get
            Return m_ViewZoom
        End Get
        Set(value As Double)
            m_ViewZoom = value
        End Set
    End Property

    Public ReadOnly Property Model As WSCViewModel
        Get
            Return wsc
        End Get
    End Property

    Public Overridable Property MousePosition As Point
        Get
            Return m_MousePosition
        End Get
        Set(value As Point)
            m_MousePosition = value
        End Set
    End Property

    ''' <summary>
    ''' Right click or Esc. True when the overlay has closed, False when only the shape in
    ''' progress was dropped.
    ''' </summary>
    Public Overridable Function Cancel() As Boolean
        CloseOverlay()
        Return True
    End Function

    ''' <summary>
    ''' A left click in paste mode; Redo keeps the overlay open for another copy.
    ''' </summary>
    Public Overridable Sub Submit(ByVal Redo As Boolean)
    End Sub

    Protected Overridable Function GetMeasureText() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Converts a board position to snapped content units, like the tools' MousePosition setters.
    ''' </summary>
    Protected Function SnapPoint(ByVal value As Point) As Point
        Dim r = wsc.MouseRect
        m_Zoom = Math.Max(r.Width / ActualWidth, r.Height / ActualHeight)
        Dim SnapValue As Double = SnapSize * cCoordFactor
        Dim dx As Double = (value.X - (ActualWidth - r.Width / m_Zoom) * 0.5) * m_Zoom + r.X
        Dim dy As Double = (value.Y - (ActualHeight - r.Height / m_Zoom) * 0.5) * m_Zoom + r.Y
        Return New Point(CInt(dx / SnapValue) * SnapValue, CInt(dy / SnapValue) * SnapValue)
    End Function

    ''' <summary>
    ''' Sets up the mask that shows wsc's content in Fill's colour over the board.
    ''' </summary>
    Protected Sub InitPreview(ByVal Color As Brush)
        wsc.Load(WSPage.CreateNew(m_Parent.ViewModel.Page))
        wsc.Background = Nothing
        Fill = Color
        wsc.MouseRect = m_Parent.ViewModel.MouseRect
        Dim Mask As New VisualBrush With {.Stretch = Stretch.Uniform, .AlignmentX = AlignmentX.Center, .AlignmentY = AlignmentY.Center,
                                          .ViewboxUnits = BrushMappingMode.Absolute, .TileMode = TileMode.None}
        BindingOperations.SetBinding(Mask, VisualBrush.ViewboxProperty, New Binding("MouseRect") With {.Source = wsc})
        BindingOperations.SetBinding(Mask, VisualBrush.VisualProperty, New Binding("Content") With {.Source = wsc})
        OpacityMask = Mask
    End Sub

    Public Sub CloseOverlay()
        RemoveMeasureBox()
        m_Parent.CloseOverlay(Me)
    End Sub

#Region "Measure box"
    ''' <summary>
    ''' Opens a box beside the cursor that shows the current measure and takes a typed one
    ''' ("r" or "x;y"); the tools handle its Tab and Return keys.
    ''' </summary>
    Protected Sub CreateMeasureBox(ByVal Text As String)
        RemoveMeasureBox()
        m_MeasureBox = New TextBox With {.Text = Text, .MinWidth = 60, .Background = Brushes.LightYellow}
        m_MeasureTyped = False
        PlaceMeasureBox()
        m_Parent.Children.Add(m_MeasureBox)
        m_MeasureBox.Focus()
        m_MeasureBox.SelectAll()
    End Sub

    Protected Sub RemoveMeasureBox()
        If m_MeasureBox IsNot Nothing Then
            m_Parent.Children.Remove(m_MeasureBox)
            m_MeasureBox = Nothing
            m_Parent.Focus()
        End If
    End Sub

    Private Sub PlaceMeasureBox()
        Dim P As Point = Mouse.GetPosition(m_Parent)
        Canvas.SetLeft(m_MeasureBox, P.X + 16)
        Canvas.SetTop(m_MeasureBox, P.Y + 16)
    End Sub

    ''' <summary>
    ''' Follows the cursor and shows the live measure until the user types into the box.
    ''' </summary>
    Public Sub UpdateMeasureBox()
        If m_MeasureBox Is Nothing Then Exit Sub
        PlaceMeasureBox()
        If Not m_MeasureTyped Then
            m_MeasureBox.Text = GetMeasureText()
            m_MeasureBox.SelectAll()
        End If
    End Sub

    Private Sub m_MeasureBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles m_MeasureBox.PreviewTextInput
        m_MeasureTyped = True
    End Sub

    ''' <summary>
    ''' Reads "x;y" (or one value, then used for both) in display units and returns page units.
    ''' Unreadable values give 0.
    ''' </summary>
    Protected Function ParseMeasureBox() As Point
        If m_MeasureBox Is Nothing Then Return New Point
        Return ParseMeasure(m_MeasureBox.Text, m_Scale)
    End Function

    Public Shared Function ParseMeasure(ByVal Text As String, ByVal Scale As Double) As Point
        Dim Parts As String() = If(Text, "").Split(";"c)
        Dim Values(1) As Double
        For i As Integer = 0 To Math.Min(1, Parts.Length - 1)
            Dim V As Double
            If Not Double.TryParse(Parts(i).Trim, NumberStyles.Float, CultureInfo.CurrentCulture, V) AndAlso
               Not Double.TryParse(Parts(i).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, V) Then V = 0
            Values(i) = V / If(Scale = 0, 1, Scale)
        Next
        If Parts.Length < 2 Then Values(1) = Values(0)
        Return New Point(Values(0), Values(1))
    End Function
#End Region

End Class

''' <summary>
''' Picks one snapped point with a cross and hands it to the action; used by rotate and flip.
''' </summary>
Public Class WSSelectPoint
    Inherits WSLayerBase

    Private m_Action As Action(Of WSPoint)
    Private m_Cross As Shapes.Path

    Public Sub New(ByVal Parent As WSCDrawBoard, ByVal Action As Action(Of WSPoint))
        MyBase.New(Parent)
        m_Action = Action
        InitPreview(Brushes.Red)
        Cursor = Cursors.Cross
        m_Cross = New Shapes.Path With {.Stroke = Brushes.Red, .StrokeThickness = 1}
        wsc.Content.Children.Add(m_Cross)
    End Sub

    Public Overrides Property MousePosition As Point
        Get
            Return m_MousePosition
        End Get
        Set(value As Point)
            m_MousePosition = SnapPoint(value)
            Dim G As New GeometryGroup
            G.Children.Add(New LineGeometry(New Point(m_MousePosition.X - 8, m_MousePosition.Y), New Point(m_MousePosition.X + 8, m_MousePosition.Y)))
            G.Children.Add(New LineGeometry(New Point(m_MousePosition.X, m_MousePosition.Y - 8), New Point(m_MousePosition.X, m_MousePosition.Y + 8)))
            m_Cross.Data = G
        End Set
    End Property

    Private Sub WSSelectPoint_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        e.Handled = True
        CloseOverlay()
        m_Action.Invoke(New WSPoint(m_MousePosition))
    End Sub
End Class

''' <summary>
''' Wire tool: orthogonal segments from click to click. A click on a pin that already ends the
''' wire, a right click or Esc commits it.
''' </summary>
Public Class WSDrawWire
    Inherits WSLayerBase

    Protected m_StartVisual As Shapes.Ellipse
    Protected m_Radius As Double = 5
    Protected m_Line As WSWire
    Protected m_Visual As Polyline
    Private m_Orthogonal As Boolean

    Public Sub New(ByVal Parent As WSCDrawBoard)
        MyBase.New(Parent)
        InitPreview(WSDataObject.SystemColors(ColorType.Green))
        Cursor = Cursors.Pen
        m_StartVisual = New Shapes.Ellipse With {.StrokeThickness = 2, .Stroke = Brushes.Black, .Width = m_Radius * 2, .Height = m_Radius * 2}
        wsc.Content.Children.Add(m_StartVisual)
    End Sub

    Public Overrides Property MousePosition As Point
        Get
            Return m_MousePosition
        End Get
        Set(value As Point)
            m_MousePosition = SnapPoint(value)
            If m_Visual IsNot Nothing Then
                If m_Orthogonal Then KeepOrthogonal()
                m_Visual.Points(m_Visual.Points.Count - 1) = m_MousePosition
            Else
                m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
            End If
        End Set
    End Property

    Protected Overridable Sub CreateVisual()
        m_Line = WSFactory.CreateWSWire(m_Parent.WireStyle)
        m_Visual = New Polyline With {.StrokeThickness = 1, .Stroke = Brushes.Black}
        m_Visual.Points.Add(m_MousePosition)
        wsc.Content.Children.Add(m_Visual)
        wsc.Content.Children.Remove(m_StartVisual)
    End Sub

    Public Overridable Function SetPoint() As WSDataObject
        If m_Visual Is Nothing Then CreateVisual()
        Dim Pt As New WSPoint(m_MousePosition)
        If m_Line.Points.Any AndAlso m_Line.Points.Last = Pt Then Return Nothing
        m_Line.Points.Add(Pt)
        m_Visual.Points.Insert(m_Visual.Points.Count - 1, m_MousePosition)
        ' A wire ends on the first pin it reaches after its start.
        If m_Line.Points.Count > 1 AndAlso WSPageExtension.GetPinOnPoint(m_Parent.ViewModel.Page, Pt) IsNot Nothing Then Return m_Line
        Return Nothing
    End Function

    Protected Sub WSDrawLine_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        If SetPoint() IsNot Nothing Then Commit()
    End Sub

    ''' <summary>
    ''' The board sets MousePosition only after this preview handler has run, so the handler
    ''' switches the orthogonal segments on and the setter keeps them; a tool that detaches it
    ''' (the measure tool) draws free segments.
    ''' </summary>
    Protected Sub WSDrawLine_PreviewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.PreviewMouseMove
        m_Orthogonal = True
    End Sub

    ''' <summary>
    ''' Keeps the segment under the cursor horizontal or vertical, whichever is longer.
    ''' </summary>
    Private Sub KeepOrthogonal()
        If m_Visual.Points.Count < 2 Then Exit Sub
        Dim Last As Point = m_Visual.Points(m_Visual.Points.Count - 2)
        If Math.Abs(m_MousePosition.X - Last.X) > Math.Abs(m_MousePosition.Y - Last.Y) Then
            m_MousePosition.Y = Last.Y
        Else
            m_MousePosition.X = Last.X
        End If
    End Sub

    Private Sub Commit()
        If m_Line.Points.Count > 1 Then m_Parent.ViewModel.AddAndRender(m_Line)
        wsc.Content.Children.Clear()
        RemoveMeasureBox()
        m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
        wsc.Content.Children.Add(m_StartVisual)
        m_Visual = Nothing
        m_Line = Nothing
    End Sub

    Public Overrides Function Cancel() As Boolean
        If m_Line Is Nothing Then
            CloseOverlay()
            Return True
        End If
        Commit()
        Return False
    End Function
End Class

''' <summary>
''' Half circle around the first click, bulging toward the second; base of the quarter circle.
''' </summary>
Public Class WSDrawHalfCircle
    Inherits WSLayerBase

    Protected m_StartVisual As Shapes.Ellipse
    Protected m_Radius As Double = 5
    Protected m_Line As WSHalfCircle
    Protected m_Visual As Shapes.Path
    Protected m_SelStart As Point
    Public Property Color As ColorType = ColorType.Red

    Public Sub New(ByVal Parent As WSCDrawBoard)
        MyBase.New(Parent)
        InitPreview(WSDataObject.SystemColors(Color))
        Cursor = Cursors.Pen
        m_StartVisual = New Shapes.Ellipse With {.StrokeThickness = 2, .Stroke = WSDataObject.SystemColors(ColorType.Red), .Width = m_Radius * 2, .Height = m_Radius * 2}
        wsc.Content.Children.Add(m_StartVisual)
    End Sub

    Public Overrides Property MousePosition As Point
        Get
            Return m_MousePosition
        End Get
        Set(value As Point)
            m_MousePosition = SnapPoint(value)
            If m_Visual IsNot Nothing Then
                DrawSegment()
            Else
                m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
            End If
        End Set
    End Property

    Protected Overridable Sub CreateVisual()
        Dim W As Integer = m_Parent.LineWidth + 1
        m_Line = WSFactory.CreateWSHalfCircle(m_Parent.LineStyle, W, Color)
        m_Visual = New Shapes.Path
        DrawSegment()
        m_Visual.StrokeThickness = W
        m_Visual.Stroke = WSDataObject.SystemColors(ColorType.Red)
        wsc.Content.Children.Add(m_Visual)
        wsc.Content.Children.Remove(m_StartVisual)
    End Sub

    ''' <summary>
    ''' The half circle's chord runs across the centre, perpendicular to the larger offset of the
    ''' cursor, and the arc bulges toward the cursor (as WSHalfCircle draws it).
    ''' </summary>
    Protected Overridable Sub DrawSegment()
        Dim R As Double = Math.Max(Math.Abs(m_MousePosition.X - m_SelStart.X), Math.Abs(m_MousePosition.Y - m_SelStart.Y))
        Dim Figure As New PathFigure
        Dim Target As Point
        Dim Sweep As SweepDirection
        If Math.Abs(m_SelStart.X - m_MousePosition.X) > Math.Abs(m_SelStart.Y - m_MousePosition.Y) Then
            Figure.StartPoint = New Point(m_SelStart.X, m_SelStart.Y - R)
            Target = New Point(m_SelStart.X, m_SelStart.Y + R)
            Sweep = If(m_SelStart.X < m_MousePosition.X, SweepDirection.Clockwise, SweepDirection.Counterclockwise)
        Else
            Figure.StartPoint = New Point(m_SelStart.X - R, m_SelStart.Y)
            Target = New Point(m_SelStart.X + R, m_SelStart.Y)
            Sweep = If(m_SelStart.Y < m_MousePosition.Y, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
        End If
        Figure.Segments.Add(New ArcSegment(Target, New Size(R, R), 180, False, Sweep, True))
        Dim Geo As New PathGeometry
        Geo.Figures.Add(Figure)
        m_Visual.Data = Geo
    End Sub

    Private Sub Reset()
        wsc.Content.Children.Remove(m_Visual)
        m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
        wsc.Content.Children.Add(m_StartVisual)
        m_Visual = Nothing
        m_Line = Nothing
        RemoveMeasureBox()
    End Sub

    Private Sub WSDrawHalfCircle_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        If m_Visual Is Nothing Then
            m_SelStart = m_MousePosition
            CreateVisual()
            m_Line.Position = New WSPoint(m_SelStart)
            CreateMeasureBox("0")
        Else
            Dim R As Short = CShort(Math.Max(Math.Abs(m_MousePosition.X - m_SelStart.X), Math.Abs(m_MousePosition.Y - m_SelStart.Y)) / cCoordFactor)
            ' A zero radius keeps the first click pending.
            If R = 0 Then Exit Sub
            m_Line.Radius = R
            m_Line.Position2 = New WSPoint(m_MousePosition)
            m_Parent.ViewModel.AddAndRender(m_Line)
            Reset()
        End If
    End Sub

    Protected Overrides Function GetMeasureText() As String
        If m_Line Is Nothing Then Return ""
        Dim RelPos As WSPoint = New WSPoint(m_MousePosition).Relative(m_Line.Position)
        Return CStr(Math.Max(Math.Abs(RelPos.X), Math.Abs(RelPos.Y)) * m_Scale)
    End Function

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles m_MeasureBox.KeyDown
        If e.Key = Key.Tab OrElse e.Key = Key.Enter Then
            Dim P As Point = ParseMeasureBox()
            If P.X > 0 Then
                m_Line.Radius = CShort(P.X)
                m_Line.Position2 = New WSPoint(m_MousePosition)
                m_Parent.ViewModel.AddAndRender(m_Line)
                Reset()
            Else
                m_MeasureBox.Text = ""
            End If
            e.Handled = True
        End If
    End Sub

    Public Overrides Function Cancel() As Boolean
        If m_Visual Is Nothing Then
            CloseOverlay()
            Return True
        End If
        Reset()
        Return False
    End Function
End Class

''' <summary>
''' Marks what needs attention on the page: pins that no wire reaches (bit 1 of Config) and wire
''' ends that reach neither a pin, a dot nor another wire (bit 2). It does not take the mouse.
''' </summary>
Public Class WSSmartScreen
    Inherits WSLayerBase

    Public Property Config As Integer = 3
    Private m_Enabled As Boolean = True

    Public Sub New(ByVal Parent As WSCDrawBoard)
        MyBase.New(Parent)
        IsHitTestVisible = False
        Fill = Brushes.Magenta
        Dim Mask As New VisualBrush With {.Stretch = Stretch.Uniform, .AlignmentX = AlignmentX.Center, .AlignmentY = AlignmentY.Center,
                                          .ViewboxUnits = BrushMappingMode.Absolute, .TileMode = TileMode.None}
        BindingOperations.SetBinding(Mask, VisualBrush.ViewboxProperty, New Binding("MouseRect") With {.Source = wsc})
        BindingOperations.SetBinding(Mask, VisualBrush.VisualProperty, New Binding("Content") With {.Source = wsc})
        OpacityMask = Mask
    End Sub

    Public Property Enabled As Boolean
        Get
            Return m_Enabled
        End Get
        Set(value As Boolean)
            m_Enabled = value
            If Not value Then wsc.Content.Children.Clear()
        End Set
    End Property

    Public Sub Clear()
        wsc.Content.Children.Clear()
    End Sub

    ''' <summary>
    ''' Marks the open pins and wire ends of Page.
    ''' </summary>
    Public Sub Update(ByVal Page As WSPage)
        Clear()
        If Not m_Enabled OrElse Page Is Nothing Then Exit Sub
        Dim Size As Point = Page.WSPageSize.ToPoint
        wsc.Content.Width = If(Size.X > 0, Size.X, m_Parent.ViewModel.Content.Width)
        wsc.Content.Height = If(Size.Y > 0, Size.Y, m_Parent.ViewModel.Content.Height)
        Dim Marks As New List(Of WSPoint)
        If (Config And 1) <> 0 Then
            For Each Part In Page.Children.OfType(Of WSPart)
                Marks.AddRange(Part.Pins.Select(Function(x) x.AbsolutePosition).Where(Function(x) Not WSPageExtension.IsOnAnyWire(Page, x)))
            Next
        End If
        If (Config And 2) <> 0 Then
            Marks.AddRange(WSPageExtension.GetOpenWireEnds(Page))
        End If
        For Each P In Marks
            Dim Q As Point = P.ToPoint
            wsc.Content.Children.Add(New Shapes.Ellipse With {.Width = 8, .Height = 8, .StrokeThickness = 2, .Stroke = Brushes.Black, .Margin = New Thickness(Q.X - 4, Q.Y - 4, 0, 0)})
        Next
        wsc.Content.Measure(New Size(wsc.Content.Width, wsc.Content.Height))
        wsc.Content.Arrange(New Rect(0, 0, wsc.Content.Width, wsc.Content.Height))
    End Sub
End Class
