Imports System.ComponentModel
Imports System.IO
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The page model behind a drawing board or a preview: the loaded page, the canvas it is rendered
''' to (Content, in screen units of cCoordFactor per page unit), the visible part of that canvas
''' (MouseRect) and the selection. Boards, overlays and previews show Content through a
''' VisualBrush whose Viewbox is MouseRect.
''' </summary>
Public Class WSCViewModel
    Implements INotifyPropertyChanged

    Public Const cCoordFactor As Double = 0.9449

    ''' <summary>
    ''' Stroke of a selection frame dragged to the right; Config sets it to the inverse of the
    ''' drawing background.
    ''' </summary>
    Public Shared Property InvertedBackgroundBrush As Brush = Brushes.White

    Private m_Page As WSPage
    Private m_Content As New Canvas
    Private m_MouseRect As Rect
    Private m_MousePoint As New Point(0.5, 0.5)
    Private m_Zoom As Double = 1
    Private m_EditingSource As WSDataObject
    Private m_LastSelection As New List(Of ISelectable)
    Private m_Marker As Shapes.Ellipse
    Private m_ShowGrid As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised after each Render, when the page or the selection may have changed.
    ''' </summary>
    Public Event Rendered As EventHandler

    Public Sub New()
        m_Content.Background = WSDataObject.SystemColors(ColorType.Background)
        m_Content.ClipToBounds = True
    End Sub

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

#Region "Properties"
    Public Property Name As String

    Public Property SnapSize As Integer = 10

    ''' <summary>
    ''' A selection that survives Cut and Delete; the board clears the selection frame only when
    ''' this is False.
    ''' </summary>
    Public Property KeepSelection As Boolean

    ''' <summary>
    ''' Direction hint for the selection after an insert (set by NewText).
    ''' </summary>
    Public Property SelectDir As Integer

    ''' <summary>
    ''' Hidden texts are drawn too while this is set.
    ''' </summary>
    Public Property ShowInvisible As Boolean

    Public ReadOnly Property Page As WSPage
        Get
            Return m_Page
        End Get
    End Property

    Public ReadOnly Property Content As Canvas
        Get
            Return m_Content
        End Get
    End Property

    Public Property Background As Brush
        Get
            Return m_Content.Background
        End Get
        Set(value As Brush)
            If m_ShowGrid Then
                ShowGrid = False
                m_Content.Background = value
                ShowGrid = True
            Else
                m_Content.Background = value
            End If
            OnPropertyChanged("Background")
        End Set
    End Property

    ''' <summary>
    ''' Draws the snap grid (every 10 page units) as the canvas background.
    ''' </summary>
    Public Property ShowGrid As Boolean
        Get
            Return m_ShowGrid
        End Get
        Set(value As Boolean)
            If value = m_ShowGrid Then Exit Property
            m_ShowGrid = value
            If value Then
                m_GridBackground = m_Content.Background
                Dim Cell As Double = 10 * cCoordFactor
                Dim Dots As New DrawingGroup
                Dots.Children.Add(New GeometryDrawing(m_GridBackground, Nothing, New RectangleGeometry(New Rect(0, 0, Cell, Cell))))
                Dots.Children.Add(New GeometryDrawing(Brushes.Gray, Nothing, New RectangleGeometry(New Rect(0, 0, 0.8, 0.8))))
                m_Content.Background = New DrawingBrush(Dots) With {.TileMode = TileMode.Tile, .Viewport = New Rect(0, 0, Cell, Cell), .ViewportUnits = BrushMappingMode.Absolute}
            Else
                m_Content.Background = m_GridBackground
            End If
        End Set
    End Property
    Private m_GridBackground As Brush

    ''' <summary>
    ''' The visible part of Content. Setting it also sets Zoom and MousePoint.
    ''' </summary>
    Public Property MouseRect As Rect
        Get
            Return m_MouseRect
        End Get
        Set(value As Rect)
            If value.IsEmpty OrElse value.Width <= 0 OrElse value.Height <= 0 Then Exit Property
            m_MouseRect = value
            If m_Content.Width > 0 AndAlso m_Content.Height > 0 Then
                m_Zoom = Math.Max(m_Content.Width / value.Width, m_Content.Height / value.Height)
                m_MousePoint = New Point((value.X + value.Width / 2) / m_Content.Width, (value.Y + value.Height / 2) / m_Content.Height)
            End If
            OnPropertyChanged("MouseRect")
            OnPropertyChanged("Zoom")
        End Set
    End Property

    ''' <summary>
    ''' Centre of the view as a fraction (0..1) of the content size.
    ''' </summary>
    Public Property MousePoint As Point
        Get
            Return m_MousePoint
        End Get
        Set(value As Point)
            m_MousePoint = value
            UpdateMouseRect()
        End Set
    End Property

    ''' <summary>
    ''' 1 shows the whole page; 2 shows half its width around MousePoint.
    ''' </summary>
    Public Property Zoom As Double
        Get
            Return m_Zoom
        End Get
        Set(value As Double)
            m_Zoom = Math.Max(1, Math.Min(100, value))
            If m_Zoom = 1 Then m_MousePoint = New Point(0.5, 0.5)
            UpdateMouseRect()
        End Set
    End Property

    Private Sub UpdateMouseRect()
        If m_Content.Width > 0 AndAlso m_Content.Height > 0 Then
            Dim W As Double = m_Content.Width / m_Zoom
            Dim H As Double = m_Content.Height / m_Zoom
            m_MouseRect = New Rect(m_MousePoint.X * m_Content.Width - W / 2, m_MousePoint.Y * m_Content.Height - H / 2, W, H)
            OnPropertyChanged("MouseRect")
            OnPropertyChanged("Zoom")
        End If
    End Sub

    ''' <summary>
    ''' A part being edited on its own; its children become the selectable objects.
    ''' </summary>
    Public Property EditingSource As WSDataObject
        Get
            Return m_EditingSource
        End Get
        Set(value As WSDataObject)
            ClearSelectionRect(False)
            m_EditingSource = value
        End Set
    End Property

    ''' <summary>
    ''' Where selections, inserts and deletes go: the edited part, else the page.
    ''' </summary>
    Public ReadOnly Property SelectionSource As ISelectionSource
        Get
            If TypeOf m_EditingSource Is ISelectionSource Then Return DirectCast(m_EditingSource, ISelectionSource)
            Return m_Page
        End Get
    End Property

    ''' <summary>
    ''' The objects selected by the last selection call; never Nothing.
    ''' </summary>
    Public ReadOnly Property LastSelection As List(Of ISelectable)
        Get
            Return m_LastSelection
        End Get
    End Property
#End Region

#Region "Load and render"
    Public Sub Load(ByVal Str As Stream)
        Load(WSPage.Open(Str))
    End Sub

    Public Sub Load(ByVal Buffer As Byte())
        If Buffer Is Nothing Then Exit Sub
        Using Str As New MemoryStream(Buffer)
            Load(WSPage.Open(Str))
        End Using
    End Sub

    Public Sub Load(ByVal FileName As String)
        Load(WSPage.Open(FileName))
    End Sub

    ''' <summary>
    ''' Shows a copy of one part alone, zoomed to it.
    ''' </summary>
    Public Sub Load(ByVal Part As WSPart)
        Dim NewPage As WSPage = WSPage.CreateNew()
        Dim Copy As WSDataObject = WSDataObject.Create(Part.ToArray, 0)
        NewPage.Children.Add(Copy)
        Load(NewPage)
        SetViewPort(Copy, 10)
    End Sub

    Public Sub Load(ByVal NewPage As WSPage)
        m_Page = NewPage
        m_EditingSource = Nothing
        m_LastSelection = New List(Of ISelectable)
        m_Marker = Nothing
        If m_Page IsNot Nothing Then
            Dim Size As Point = m_Page.WSPageSize.ToPoint
            m_Content.Width = If(Size.X > 0, Size.X, 1189 * cCoordFactor)
            m_Content.Height = If(Size.Y > 0, Size.Y, 841 * cCoordFactor)
            For Each Obj In m_Page.Children.OfType(Of ISelectable)
                Obj.Selected = False
            Next
        End If
        m_Zoom = 1
        m_MousePoint = New Point(0.5, 0.5)
        UpdateMouseRect()
        Render()
        OnPropertyChanged("Page")
        OnPropertyChanged("Content")
    End Sub

    ''' <summary>
    ''' Draws the page again, the selected objects highlighted over it.
    ''' </summary>
    Public Sub Render()
        m_Content.Children.Clear()
        If m_Page Is Nothing Then Exit Sub
        Dim OldInvisible As Boolean = WSText.ShowInvisible
        WSText.ShowInvisible = ShowInvisible
        Try
            For Each Obj As WSDataObject In m_Page.Children
                Obj.RenderTo(m_Content.Children)
            Next
            For Each Obj In m_LastSelection.OfType(Of WSDataObject)
                For Each Element In Obj.Highlight
                    m_Content.Children.Add(Element)
                Next
            Next
            If m_Marker IsNot Nothing Then m_Content.Children.Add(m_Marker)
        Finally
            WSText.ShowInvisible = OldInvisible
        End Try
        UpdateLayout()
        RaiseEvent Rendered(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Content is shown through brushes and is not part of a window, so it is laid out here.
    ''' Once arranged, later changes are laid out by WPF from the same size.
    ''' </summary>
    Private Sub UpdateLayout()
        If Double.IsNaN(m_Content.Width) Then Exit Sub
        m_Content.Measure(New Size(m_Content.Width, m_Content.Height))
        m_Content.Arrange(New Rect(0, 0, m_Content.Width, m_Content.Height))
    End Sub

    Public Sub RedrawHighlights()
        Render()
    End Sub

    ''' <summary>
    ''' Adds a new object to the selection source and draws it.
    ''' </summary>
    Public Sub AddAndRender(ByVal Obj As WSDataObject)
        If Obj Is Nothing Then Exit Sub
        If TypeOf Obj Is ISelectable AndAlso SelectionSource IsNot Nothing Then
            SelectionSource.Insert(DirectCast(Obj, ISelectable))
        Else
            m_Page.Children.Add(Obj)
        End If
        Obj.RenderTo(m_Content.Children)
        UpdateLayout()
    End Sub

    ''' <summary>
    ''' Centres the view on Obj (a WSDataObject or a WSPoint) with Margin page units around it.
    ''' </summary>
    Public Sub SetViewPort(ByVal Obj As Object, Optional ByVal Margin As Integer = 50)
        Dim MinPos As WSPoint
        Dim MaxPos As WSPoint
        If TypeOf Obj Is WSPoint Then
            MinPos = CType(Obj, WSPoint)
            MaxPos = MinPos
        ElseIf TypeOf Obj Is IMeasurePartBorder Then
            Dim Data As WSDataObject = DirectCast(Obj, WSDataObject)
            MinPos = New WSPoint(Short.MaxValue, Short.MaxValue)
            MaxPos = New WSPoint(Short.MinValue, Short.MinValue)
            Dim Abs As WSPoint = WSPoint.Zero
            If TypeOf Data.Parent Is WSPart Then Abs = Data.Parent.Position
            DirectCast(Obj, IMeasurePartBorder).MeasurePartBorder(Abs, MinPos, MaxPos)
            If MinPos.X > MaxPos.X Then
                MinPos = Data.AbsolutePosition
                MaxPos = MinPos
            End If
        ElseIf TypeOf Obj Is WSDataObject Then
            MinPos = DirectCast(Obj, WSDataObject).AbsolutePosition
            MaxPos = MinPos
        Else
            Exit Sub
        End If
        Dim P1 As Point = MinPos.ToPoint
        Dim P2 As Point = MaxPos.ToPoint
        Dim M As Double = Margin * cCoordFactor
        MouseRect = New Rect(P1.X - M, P1.Y - M, P2.X - P1.X + 2 * M, P2.Y - P1.Y + 2 * M)
    End Sub

    ''' <summary>
    ''' Marks a point with a red ring and centres the view on it.
    ''' </summary>
    Public Sub MarkPoint(ByVal Position As WSPoint)
        Dim P As Point = Position.ToPoint
        m_Marker = New Shapes.Ellipse With {.Width = 20, .Height = 20, .StrokeThickness = 2, .Stroke = Brushes.Red, .Margin = New Thickness(P.X - 10, P.Y - 10, 0, 0)}
        SetViewPort(Position, 100)
        Render()
    End Sub

    ''' <summary>
    ''' Position of a page point as a fraction (0..1) of the content size.
    ''' </summary>
    Public Function GetRelativePositionFromWSPoint(ByVal Position As WSPoint) As Point
        Dim P As Point = Position.ToPoint
        Return New Point(P.X / m_Content.Width, P.Y / m_Content.Height)
    End Function

    Private Function ToWSPoint(ByVal Relative As Point) As WSPoint
        Return New WSPoint(New Point(Relative.X * m_Content.Width, Relative.Y * m_Content.Height))
    End Function
#End Region

#Region "Hit test"
    ''' <summary>
    ''' The topmost selectable object at a relative position, optionally of one type; the texts of
    ''' a part (which may stand outside its outline) and of its pins are searched for that type.
    ''' The selection is left as it was.
    ''' </summary>
    Public Function GetObjectByRelativePosition(ByVal Relative As Point, Optional ByVal ObjectType As Type = Nothing) As ISelectable
        If m_Page Is Nothing OrElse SelectionSource Is Nothing Then Return Nothing
        Return FindAt(SelectionSource.GetSelectionSource, ToWSPoint(Relative), ObjectType)
    End Function

    Private Shared Function FindAt(ByVal Items As IEnumerable(Of ISelectable), ByVal Position As WSPoint, ByVal ObjectType As Type) As ISelectable
        For Each Obj In Items.Reverse
            If ObjectType Is Nothing OrElse ObjectType.IsInstanceOfType(Obj) Then
                Dim WasSelected As Boolean = Obj.Selected
                Dim Hit As Boolean = Obj.IsSelected(Position)
                Obj.Selected = WasSelected
                If Hit Then Return Obj
            Else
                Dim Inner As ISelectable = Nothing
                If TypeOf Obj Is WSPart Then Inner = FindAt(DirectCast(Obj, WSPart).GetSelectionSource, Position, ObjectType)
                If TypeOf Obj Is WSPin Then Inner = FindAt({DirectCast(Obj, WSPin).GetNameText, DirectCast(Obj, WSPin).GetNumberText}.OfType(Of ISelectable), Position, ObjectType)
                If Inner IsNot Nothing Then Return Inner
            End If
        Next
        Return Nothing
    End Function

    Public Function GetPartByRelativePosition(ByVal Relative As Point) As WSPart
        Return TryCast(GetObjectByRelativePosition(Relative, GetType(WSPart)), WSPart)
    End Function
#End Region

#Region "Selection"
    Private Function Selectables() As IEnumerable(Of ISelectable)
        If SelectionSource Is Nothing Then Return New List(Of ISelectable)
        Return SelectionSource.GetSelectionSource
    End Function

    ''' <summary>
    ''' Reads the selection flags of the selection source again.
    ''' </summary>
    Public Function GetSelection() As List(Of ISelectable)
        m_LastSelection = Selectables.Where(Function(x) x.Selected).ToList
        Return m_LastSelection
    End Function

    ''' <summary>
    ''' Selects by frame. Ctrl keeps the old selection; a frame dragged to the left (P2 left of
    ''' P1) takes every object it touches, one dragged to the right only those wholly inside.
    ''' </summary>
    Public Function GetSelection(ByVal P1 As WSPoint, ByVal P2 As WSPoint) As List(Of ISelectable)
        If (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then ClearSelectionRect(False)
        Dim Mode As SelectionMode = If(P2.X < P1.X, SelectionMode.Select_Partial, SelectionMode.Select_Full)
        SelectByRect(P1, P2, Mode)
        Return GetSelection()
    End Function

    ''' <summary>
    ''' Selects the topmost object at a point; with Ctrl the object is toggled and the rest kept.
    ''' </summary>
    Public Function GetSelection(ByVal Position As WSPoint) As List(Of ISelectable)
        Dim Ctrl As Boolean = (Keyboard.Modifiers And ModifierKeys.Control) <> 0
        Dim Hit As ISelectable = Nothing
        For Each Obj In Selectables.Reverse
            Dim WasSelected As Boolean = Obj.Selected
            Dim IsHit As Boolean = Obj.IsSelected(Position)
            Obj.Selected = WasSelected
            If IsHit Then
                Hit = Obj
                Exit For
            End If
        Next
        If Not Ctrl Then ClearSelectionRect(False)
        If Hit IsNot Nothing Then Hit.Selected = Not (Ctrl AndAlso Hit.Selected)
        GetSelection()
        Render()
        Return m_LastSelection
    End Function

    ''' <summary>
    ''' Selects everything wholly inside the frame, whatever keys are held.
    ''' </summary>
    Public Function GetSelectionIgnoreKeys(ByVal P1 As WSPoint, ByVal P2 As WSPoint) As List(Of ISelectable)
        ClearSelectionRect(False)
        SelectByRect(P1, P2, SelectionMode.Select_Full)
        Return GetSelection()
    End Function

    Public Sub SetSelectionRect(ByVal P1 As WSPoint, ByVal P2 As WSPoint, ByVal Mode As SelectionMode)
        ClearSelectionRect(False)
        SelectByRect(P1, P2, Mode)
        GetSelection()
    End Sub

    Private Sub SelectByRect(ByVal P1 As WSPoint, ByVal P2 As WSPoint, ByVal Mode As SelectionMode)
        Dim MinPos As New WSPoint(Math.Min(P1.X, P2.X), Math.Min(P1.Y, P2.Y))
        Dim MaxPos As New WSPoint(Math.Max(P1.X, P2.X), Math.Max(P1.Y, P2.Y))
        For Each Obj In Selectables.ToList
            If Not Obj.Selected Then Obj.IsSelected(MinPos, MaxPos, Mode)
        Next
    End Sub

    ''' <summary>
    ''' Bounds of the selection in content units.
    ''' </summary>
    Public Function GetSelectionRect() As Rect
        Dim MinPos As New WSPoint(Short.MaxValue, Short.MaxValue)
        Dim MaxPos As New WSPoint(Short.MinValue, Short.MinValue)
        For Each Obj In m_LastSelection.OfType(Of IMeasurePartBorder)
            Dim Abs As WSPoint = WSPoint.Zero
            If TypeOf CType(Obj, WSDataObject).Parent Is WSPart Then Abs = CType(Obj, WSDataObject).Parent.Position
            Obj.MeasurePartBorder(Abs, MinPos, MaxPos)
        Next
        If MinPos.X > MaxPos.X Then Return Rect.Empty
        Return New Rect(MinPos.ToPoint, MaxPos.ToPoint)
    End Function

    Public Sub SetSelection(ByVal List As IEnumerable(Of ISelectable))
        Dim NewList As List(Of ISelectable) = If(List Is Nothing, New List(Of ISelectable), List.ToList)
        ClearSelectionRect(False)
        For Each Obj In NewList
            Obj.Selected = True
        Next
        m_LastSelection = NewList
        Render()
    End Sub

    Public Sub RemoveSelection(ByVal List As IEnumerable(Of ISelectable))
        For Each Obj In List.ToList
            Obj.Selected = False
        Next
        GetSelection()
        Render()
    End Sub

    Public Sub ClearSelectionRect(Optional ByVal Redraw As Boolean = True)
        For Each Obj In Selectables()
            Obj.Selected = False
        Next
        For Each Obj In m_LastSelection
            Obj.Selected = False
        Next
        m_LastSelection = New List(Of ISelectable)
        m_Marker = Nothing
        If Redraw Then Render()
    End Sub

    ''' <summary>
    ''' Moves the selection by Delta page units. With Stretch set, the wire points that sit on a
    ''' pin of a moved part or on a moved line end follow, so the wiring stays connected.
    ''' </summary>
    Public Sub MoveSelection(ByVal Delta As WSPoint, ByVal Stretch As Boolean)
        Dim Moved = m_LastSelection.ToList
        If Stretch AndAlso TypeOf SelectionSource Is WSPage Then
            Dim Ends As New List(Of WSPoint)
            For Each Part In Moved.OfType(Of WSPart)
                Ends.AddRange(Part.Pins.Select(Function(x) x.AbsolutePosition))
            Next
            For Each Line In Moved.OfType(Of WSLine)
                Ends.AddRange(Line.Points)
            Next
            ' Each wire point is tested against the old pin ends only, so it moves at most once.
            For Each Wire In m_Page.Children.OfType(Of WSLine).Where(Function(x) Not x.Selected).ToList
                For i = 0 To Wire.Points.Count - 1
                    If Ends.Contains(Wire.Points(i)) Then Wire.Points(i) = Wire.Points(i).Absolute(Delta)
                Next
                If Ends.Contains(Wire.Position) Then Wire.Position = Wire.Position.Absolute(Delta)
            Next
        End If
        For Each Obj In Moved
            Obj.Move(Delta)
        Next
    End Sub

    ''' <summary>
    ''' Pins of the selected parts (and selected pins) grouped by their X position, each group
    ''' ordered from top to bottom: the pins that one vertical wire can join.
    ''' </summary>
    Public Function GetSelectedPinGroups() As IEnumerable(Of IGrouping(Of Short, WSPin))
        Dim Pins As New List(Of WSPin)
        For Each Obj In m_LastSelection
            If TypeOf Obj Is WSPart Then
                Pins.AddRange(DirectCast(Obj, WSPart).Pins)
            ElseIf TypeOf Obj Is WSPin Then
                Pins.Add(DirectCast(Obj, WSPin))
            End If
        Next
        Return Pins.Distinct.OrderBy(Function(x) x.AbsolutePosition.Y).GroupBy(Function(x) x.AbsolutePosition.X).ToList
    End Function
#End Region

End Class
