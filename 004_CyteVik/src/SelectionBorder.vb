Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Teldatra.CadLib.WSDataObject

Public Class SelectionBorder
  Inherits Controls.Grid

  Private m_Border As New Shapes.Rectangle
  Public Const DragIconSize As Double = 16

  ''' <summary>
  ''' Gets or sets the size of the selection windows as a rectangle
  ''' The left and top correspond to the left and top of this control
  ''' The Right and Bottom are equal to the Width and Height
  ''' </summary>
  Public Property Size As Thickness
    Get
      ' Margin and Width include a DragIconSize band on every side. Example: Size (100, 50, 200,
      ' 80) gives Margin (84, 34), Width 232, Height 112.
      Return New Thickness(Margin.Left + DragIconSize, Margin.Top + DragIconSize, Width - 2 * DragIconSize, Height - 2 * DragIconSize)
    End Get
    Set(value As Thickness)
      ' Right and Bottom of the value carry width and height, not edges, so the Margin's right and
      ' bottom stay zero.
      Margin = New Thickness(value.Left - DragIconSize, value.Top - DragIconSize, 0, 0)
      Width = value.Right + 2 * DragIconSize
      Height = value.Bottom + 2 * DragIconSize
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the actual Position of the selection windows in Millimeters
  ''' </summary>
  Public Property Position As Point
    Get
      Return New Point(Margin.Left + DragIconSize, Margin.Top + DragIconSize)
    End Get
    Set(value As Point)
      Margin = New Thickness(value.X - DragIconSize, value.Y - DragIconSize, 0, 0)
    End Set
  End Property

  Public ReadOnly Property RightBottomPosition As Point
    Get
      ' This is the frame's inner corner; the outer band is excluded.
      Return New Point(Margin.Left + Width - DragIconSize, Margin.Top + Height - DragIconSize)
    End Get
  End Property

  Public Function GetSelectionRect() As Rect
    Dim LeftTop = New WSPoint(Position)
    Dim Size = New WSPoint(New Point(Width - 2 * DragIconSize, Height - 2 * DragIconSize))
    Return New Rect(LeftTop.X, LeftTop.Y, Size.X, Size.Y)
  End Function

  ''' <summary>
  ''' Gets or sets the properties of the selectors border
  ''' </summary>
  Public Property BorderBrush As Media.Brush
    Get
      Return m_Border.Stroke
    End Get
    Set(value As Media.Brush)
      m_Border.Stroke = value
    End Set
  End Property

  ''' <summary>
  ''' Create a new instance of a selection windows
  ''' </summary>
  Public Sub New()
    m_Border.Stroke = Brushes.Black
    m_Border.StrokeThickness = 1
    ' The inset leaves a DragIconSize band outside the frame, where the icon sits at the top
    ' right.
    m_Border.Margin = New Thickness(DragIconSize)
    Children.Add(m_Border)

    ' Create an resizeing- and dragging icon in the top right corner
    Dim DragIcon As New Image
    DragIcon.VerticalAlignment = VerticalAlignment.Top
    DragIcon.HorizontalAlignment = HorizontalAlignment.Right
    DragIcon.Width = DragIconSize
    DragIcon.Height = DragIconSize
    DragIcon.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/Pictures/move.png"))
    Children.Add(DragIcon)
  End Sub

  Public Function HitsDragIcon(Point As WSPoint) As Boolean
    ' Tests the DragIconSize square at the outer top-right corner, in the same coordinates as
    ' Margin.
    Dim pLT = New WSPoint(New Point(Margin.Left + Width - DragIconSize, Margin.Top))
    Dim pRB = New WSPoint(New Point(Margin.Left + Width, Margin.Top + DragIconSize))
    Return Point.IsInRange(pLT, pRB)
  End Function
End Class
