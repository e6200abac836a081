' Measures a straight distance with two clicks, or one click plus a typed length, and adds the
' result as a WSMeasureLine. The constructor detaches the inherited click and mouse-move handlers,
' so clicks reach only this class's handler, which calls the shadowing SetPoint. The first click
' creates the preview and a measure box. The second click, or Tab or Enter in the box, commits the
' line and restores the start marker.
Imports Teldatra.CadLib
Imports System.Windows
Imports System.Windows.Controls

Public Class WSDrawMeasure
    Inherits WSDrawWire

    Public Sub New(Parent As WSCDrawBoard)
        MyBase.New(Parent)
        Me.Fill = WSDataObject.SystemColors(WSDataObject.ColorType.WireText)
        RemoveHandler Me.PreviewMouseLeftButtonDown, AddressOf WSDrawLine_PreviewMouseLeftButtonDown
        RemoveHandler Me.PreviewMouseMove, AddressOf WSDrawLine_PreviewMouseMove
    End Sub

    ''' <summary>
    ''' Returns m_Line once it holds two points and Nothing after the first click; unlike the
    ''' inherited SetPoint it never removes a point.
    ''' </summary>
    Public Shadows Function SetPoint() As WSDataObject
        If m_Visual Is Nothing Then
            CreateVisual()
            WSFactory.SetLineStyle(m_Visual, 0)
            CreateMeasureBox("0")
        End If
        m_Line.Points.Add(New WSDataObject.WSPoint(m_MousePosition))
        m_Visual.Points.Add(m_MousePosition)
        If m_Line.Points.Count > 1 Then
            Return m_Line
        Else
            Return Nothing
        End If
    End Function
    Private Sub WSDrawMeasure_PreviewMouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        ' DirectCast needs m_Line to be a WSWire; a Nothing result passes through and skips the
        ' commit.
        Dim Wire As WSWire = DirectCast(SetPoint, WSWire)
        If Wire IsNot Nothing Then
            Dim P1 As WSDataObject.WSPoint = Wire.Points(0)
            Dim P2 As WSDataObject.WSPoint = Wire.Points(1)
            Dim NewLine As New WSMeasureLine(P1, P2)
            m_Parent.ViewModel.AddAndRender(NewLine)
            wsc.Content.Children.Remove(m_Visual)
            m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
            wsc.Content.Children.Add(m_StartVisual)
            m_Visual = Nothing
            m_Line = Nothing
            RemoveMeasureBox()
        End If
    End Sub

    Protected Overrides Function GetMeasureText() As String
        Dim DeltaPoint As WSDataObject.WSPoint = New WSDataObject.WSPoint(m_MousePosition).Relative(m_Line.Points(0))
        ' Length is the larger absolute axis offset from the first point times m_Scale: offset
        ' (30,-40) with m_Scale 0.1 gives 4.
        Return CStr(Math.Max(Math.Abs(DeltaPoint.X), Math.Abs(DeltaPoint.Y)) * m_Scale)
    End Function

    Private Sub TextBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles m_MeasureBox.KeyDown
        Select Case e.Key
            Case Windows.Input.Key.Tab, Windows.Input.Key.Enter
                Dim Size As Point = ParseMeasureBox()
                If Size.X > 0 Then
                    Dim DeltaPoint As WSDataObject.WSPoint = New WSDataObject.WSPoint(m_MousePosition).Relative(m_Line.Points(0))
                    ' The typed length runs along the dominant axis of the cursor's offset, with
                    ' the cursor's sign: offset (50,-20) ends at the first point plus (Size.X, 0).
                    ' Equal offsets take the vertical branch, where a zero Y offset goes to
                    ' negative Y.
                    If Math.Abs(DeltaPoint.X) > Math.Abs(DeltaPoint.Y) Then
                        If DeltaPoint.X > 0 Then
                            m_Line.Points.Add(m_Line.Points(0).Absolute(New WSDataObject.WSPoint(Size.X, 0)))
                        Else
                            m_Line.Points.Add(m_Line.Points(0).Absolute(New WSDataObject.WSPoint(-Size.X, 0)))
                        End If
                    Else
                        If DeltaPoint.Y > 0 Then
                            m_Line.Points.Add(m_Line.Points(0).Absolute(New WSDataObject.WSPoint(0, Size.Y)))
                        Else
                            m_Line.Points.Add(m_Line.Points(0).Absolute(New WSDataObject.WSPoint(0, -Size.Y)))
                        End If
                    End If
                    Dim P1 As WSDataObject.WSPoint = m_Line.Points(0)
                    Dim P2 As WSDataObject.WSPoint = m_Line.Points(1)
                    Dim NewLine As New WSMeasureLine(P1, P2)
                    m_Parent.ViewModel.AddAndRender(NewLine)
                    wsc.Content.Children.Remove(m_Visual)
                    m_StartVisual.Margin = New Thickness(m_MousePosition.X - m_Radius, m_MousePosition.Y - m_Radius, 0, 0)
                    wsc.Content.Children.Add(m_StartVisual)
                    m_Visual = Nothing
                    m_Line = Nothing
                    RemoveMeasureBox()
                Else
                    ' A parsed length of zero or less empties the box and keeps the measurement
                    ' open.
                    m_MeasureBox.Text = ""
                End If
        End Select
    End Sub
End Class
