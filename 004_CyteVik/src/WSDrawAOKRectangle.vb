' Draws a blue rectangle with two clicks and turns it into an AOK area. The first SetPoint call
' creates the preview and records the start corner. The second records the end corner and asks the
' user for the area text. It then returns a WSAOKRect, or on cancel it removes the preview so the
' next click starts over.
Imports Teldatra.CadLib
Imports System.Windows
Imports System.Windows.Shapes

Public Class WSDrawAOKRectangle
    Inherits WSDrawRectangle

    Public Sub New(Parent As WSCDrawBoard)
        MyBase.New(Parent)
        Me.Color = WSDataObject.ColorType.Blue
        Fill = WSDataObject.SystemColors(Color)
    End Sub

    ''' <summary>
    ''' Replaces the start marker with the preview rectangle.
    ''' </summary>
    Protected Overrides Sub CreateVisual()
        m_Line = Teldatra.CadLib.WSFactory.CreateWSRect(3, 1, Teldatra.CadLib.WSDataObject.ColorType.Blue)
        m_Visual = New Shapes.Rectangle()
        m_Visual.StrokeThickness = 1
        m_Visual.Stroke = Teldatra.CadLib.WSDataObject.SystemColors(WSDataObject.ColorType.Blue)
        wsc.Content.Children.Add(m_Visual)
        wsc.Content.Children.Remove(m_StartVisual)
    End Sub

    Protected Overrides Function SetPoint() As WSDataObject
        ' A missing preview means this is the first click.
        If m_Visual Is Nothing Then
            CreateVisual()
            m_SelStart = m_MousePosition
            m_Visual.Margin = New Thickness(m_MousePosition.X, m_MousePosition.Y, 0, 0)
            m_Visual.Width = 0
            m_Visual.Height = 0
            m_Line.Point1 = New WSDataObject.WSPoint(m_MousePosition)
            Return Nothing
        Else
            Dim aok As WSAOKRect = Nothing
            m_Line.Point2 = New WSDataObject.WSPoint(m_MousePosition)
            Dim d As New UserInputEx(Windows.Window.GetWindow(m_Parent))
            Dim text As String = "=FELD 1"
            Dim res = d.ShowDialog("AOK-Bereich", "AOK-Bereich eingeben", text, text, UserInput.UserInputOptions.WindowTopMost)
            If res AndAlso text.StartsWith("=") Then
                ' For example, "=FELD 1+X" becomes name "=FELD 1" and suffix "+X", and text
                ' without "+" gets an empty suffix.
                Dim args As String() = text.Split("+"c)
                If args.Count = 2 Then
                    aok = WSFactory.CreateWSAOKRect(args(0), "+" & args(1))
                Else
                    aok = WSFactory.CreateWSAOKRect(args(0), String.Empty)
                End If

                ' Min and Max order the corners, so clicks at (50,40) then (10,20) still give
                ' origin (10,20) and Point2 (50,40).
                aok.Move(New WSDataObject.WSPoint(Math.Min(m_Line.Point1.X, m_Line.Point2.X), Math.Min(m_Line.Point1.Y, m_Line.Point2.Y)))
                aok.Point2 = New WSDataObject.WSPoint(Math.Max(m_Line.Point1.X, m_Line.Point2.X), Math.Max(m_Line.Point1.Y, m_Line.Point2.Y))

                Return aok
            Else
                wsc.Content.Children.Remove(m_Visual)
                wsc.Content.Children.Add(m_StartVisual)
                ' Clearing the preview makes the next SetPoint call count as a first click.
                m_Visual = Nothing
                Return Nothing
            End If
        End If
    End Function

End Class
