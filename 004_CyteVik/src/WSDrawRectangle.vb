' An interactive overlay tool for drawing an axis-aligned rectangle, either with two clicks or
' with one click plus a typed size. The constructor loads a copy of the board's page into wsc,
' masks the overlay with a brush that mirrors wsc's content inside its MouseRect, and shows a ring
' marker at the cursor. Setting MousePosition converts view coordinates into snapped content
' coordinates, then moves the marker or stretches the preview rectangle. The first click creates
' the preview and records the start point. A second click, or Tab/Return in the measure box, adds
' the finished WSRect to the view model and returns the tool to the marker state.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Data
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports System.Windows.Shapes

Public Class WSDrawRectangle
    Inherits WSLayerBase

    Protected m_StartVisual As Ellipse
    Protected m_Radius As Double = 5.0
    Protected m_Line As WSRect
    Protected m_Visual As Rectangle
    Protected m_SelStart As Point

    Public Property Color As WSDataObject.ColorType = WSDataObject.ColorType.DarkBlue

    Public Sub New(ByVal Parent As WSCDrawBoard)
        MyBase.New(Parent)
        wsc.Load(WSPage.CreateNew(Parent.ViewModel.Page))
        Fill = WSDataObject.SystemColors(Color)
        Cursor = System.Windows.Input.Cursors.Pen
        wsc.MouseRect = Parent.ViewModel.MouseRect
        ' MousePoint is the centre of MouseRect as a fraction of the content size. For example,
        ' X=100, Width=200 and content width 1000 give (100+100)/1000 = 0.2.
        wsc.MousePoint = New Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width, (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)
        ' Because Viewbox and Visual are bound to wsc, the mask follows later changes to MouseRect
        ' or Content without further code.
        Dim Brush As New VisualBrush()
        With Brush
            .Stretch = Stretch.Uniform
            .AlignmentX = AlignmentX.Center
            .AlignmentY = AlignmentY.Center
            .ViewboxUnits = BrushMappingMode.Absolute
            .TileMode = TileMode.None
            Dim B As New Binding("MouseRect")
            B.Source = wsc
            BindingOperations.SetBinding(Brush, VisualBrush.ViewboxProperty, B)
            Dim E As New Binding("Content")
            E.Source = wsc
            BindingOperations.SetBinding(Brush, VisualBrush.VisualProperty, E)
        End With
        OpacityMask = Brush
        m_StartVisual = New Ellipse()
        m_StartVisual.StrokeThickness = 2.0
        m_StartVisual.Stroke = WSDataObject.SystemColors(ColorType.DarkBlue)
        m_StartVisual.Width = m_Radius * 2
        m_StartVisual.Height = m_Radius * 2
        wsc.Content.Children.Add(m_StartVisual)
    End Sub

    Public Overrides Property MousePosition As Point
        Get
            Return m_MousePosition
        End Get
        Set(ByVal value As Point)

            Dim B As Rect = wsc.MouseRect
            ' The larger ratio matches Stretch.Uniform, so the whole MouseRect fits the control.
            ' For example, a 400x300 rect on a 200x200 control gives max(2, 1.5) = 2.
            m_Zoom = Math.Max(B.Width / ActualWidth, B.Height / ActualHeight)
            Dim SnapValue As Double = SnapSize * cCoordFactor
            ' Subtracts the centring margin left by uniform stretch, scales by zoom into content
            ' units, then adds the MouseRect origin. With rect X=0, Width=400, ActualWidth=200 and
            ' zoom 2, the margin is 0, so view x 50 maps to content x 100.
            Dim rx As Double = (value.X - (ActualWidth - wsc.MouseRect.Width / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Width + wsc.MouseRect.X / wsc.Content.Width
            Dim ry As Double = (value.Y - (ActualHeight - wsc.MouseRect.Height / m_Zoom) * 0.5) * m_Zoom / wsc.Content.Height + wsc.MouseRect.Y / wsc.Content.Height
            ' CInt rounds to the nearest multiple of SnapValue. With SnapValue 10, 123 becomes
            ' 12.3, then 12, then 120.
            m_MousePosition.X = CInt(rx * wsc.Content.Width / SnapValue) * SnapValue
            m_MousePosition.Y = CInt(ry * wsc.Content.Height / SnapValue) * SnapValue
            If Not m_Visual Is Nothing Then
                Dim Width As Double = m_MousePosition.X - m_SelStart.X
                Dim Height As Double = m_MousePosition.Y - m_SelStart.Y
                Dim Margin As Thickness = m_Visual.Margin
                ' The box is enlarged by Thick and shifted by half of it so that the stroke is
                ' centred on the corner points.
                Dim Thick As Integer = m_Parent.LineWidth + 1
                ' WPF sizes cannot be negative, so dragging left moves the left edge to the
                ' cursor. For example, start 100, cursor 60 and Thick 3 give Left 58.5 and Width
                ' 43.
                If Width < 0 Then
                    Margin.Left = m_SelStart.X + Width - Thick / 2
                    m_Visual.Width = -Width + Thick
                Else
                    Margin.Left = m_SelStart.X - Thick / 2
                    m_Visual.Width = Width + Thick
                End If
                If Height < 0 Then
                    Margin.Top = m_SelStart.Y + Height - Thick / 2
                    m_Visual.Height = -Height + Thick
                Else
                    Margin.Top = m_SelStart.Y - Thick / 2
                    m_Visual.Height = Height + Thick
                End If
                m_Visual.Margin = Margin
            Else
                ' No rectangle is started yet, so only the marker follows the cursor, centred by
                ' subtracting the radius.
                m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
            End If

        End Set
    End Property

    ''' <summary>
    ''' m_Line holds the data object that will be committed; m_Visual is only its on-screen preview.
    ''' The marker is removed so that it does not show while dragging.
    ''' </summary>
    Protected Overridable Sub CreateVisual()
        Dim Thick As Integer = m_Parent.LineWidth + 1
        m_Line = WSFactory.CreateWSRect(m_Parent.LineStyle, Thick, Color)
        m_Visual = New Rectangle()
        m_Visual.StrokeThickness = Thick
        m_Visual.Stroke = WSDataObject.SystemColors(WSDataObject.ColorType.White)
        wsc.Content.Children.Add(m_Visual)
        wsc.Content.Children.Remove(m_StartVisual)
    End Sub

    Protected Overridable Function SetPoint() As WSDataObject
        If m_Visual Is Nothing Then
            CreateVisual()
            Dim Thick As Integer = m_Parent.LineWidth + 1
            WSFactory.SetLineStyle(m_Visual, m_Parent.LineStyle)
            m_SelStart = m_MousePosition
            m_Visual.Margin = New Thickness(m_MousePosition.X - Thick / 2.0, m_MousePosition.Y - Thick / 2.0, 0, 0)
            m_Visual.Width = 0.0
            m_Visual.Height = 0.0
            m_Line.Point1 = New WSDataObject.WSPoint(m_MousePosition)
            CreateMeasureBox("0;0")
            Return Nothing
        Else
            ' A zero width or height is ignored; the tool stays waiting for a usable second point.
            If m_MousePosition.X = m_SelStart.X OrElse m_MousePosition.Y = m_SelStart.Y Then Return Nothing
            m_Line.Point2 = New WSDataObject.WSPoint(m_MousePosition)
            Return m_Line
        End If
    End Function

    ''' <summary>
    ''' True means nothing was in progress and the overlay was closed. False means only the current
    ''' rectangle was dropped and the tool stays active.
    ''' </summary>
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

    Private Sub WSDrawRectangle_PreviewMouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        Dim Obj As WSDataObject = SetPoint()
        ' A returned object means the rectangle is complete. The reset below matches Cancel, so
        ' the next click starts a new rectangle.
        If Not Obj Is Nothing Then
            m_Parent.ViewModel.AddAndRender(Obj)
            wsc.Content.Children.Remove(m_Visual)
            m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
            wsc.Content.Children.Add(m_StartVisual)
            m_Visual = Nothing
            m_Line = Nothing
            RemoveMeasureBox()
        End If
    End Sub

    Protected Overrides Function GetMeasureText() As String
        ' The measure text is the cursor offset from the first corner, multiplied by m_Scale and
        ' written as "x;y".
        Dim point As WSDataObject.WSPoint = New WSDataObject.WSPoint(m_MousePosition).Relative(m_Line.Point1)
        Return point.X * m_Scale & ";" & point.Y * m_Scale
    End Function

    Private Sub TextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles m_MeasureBox.KeyDown
        If System.Windows.Input.Key.Tab = e.Key OrElse Input.Key.Return = e.Key Then
            Dim Coords As Point = ParseMeasureBox()
            ' As with clicks, a zero in either coordinate is rejected, and the box is cleared for
            ' new input.
            If Not Coords.X = 0 AndAlso Not Coords.Y = 0 Then
                ' The typed offset is applied relative to the first corner. CShort throws on
                ' values outside the Short range.
                m_Line.Point2 = m_Line.Point1.Absolute(New WSPoint(CShort(Coords.X), CShort(Coords.Y)))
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
        End If
    End Sub

End Class
