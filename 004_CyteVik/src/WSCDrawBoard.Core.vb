' A Canvas that shows the page of its WSCViewModel as a VisualBrush background and places tool
' layers above it as children: a drawing or paste overlay, SmartScreen, the rubber band, the
' selection frame and the hover popup. Each mouse and key override first raises the matching event
' for the docked ITool, then hands input to the open overlay, and only in Mark mode does its own
' work: selecting, moving, editing text and cross-reference clicks. m_Overlay and m_MouseMode are
' kept in step by MouseMode, Insert and CloseOverlay. Toolbar property setters write their value
' into the selection under one undo point. A change of MouseRect keeps the layers and the frame
' aligned with the background.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The core of the drawing board: construction (view model, SmartScreen, undo list, selection
''' frame, hover popup), its properties, the tool interfaces, inserting through the paste
''' overlay, the mouse and key handling and the command bindings of DrawboardCommands.
''' </summary>
Partial Public Class WSCDrawBoard
    Inherits Canvas
    Implements IToolDockable

    ''' <summary>
    ''' A tool docked to a board receives its key and mouse events.
    ''' </summary>
    Public Interface ITool
        ''' <summary>
        ''' CurrentTool calls UnDock on the old tool before calling Dock on the new one.
        ''' </summary>
        Sub Dock(Drawboard As IToolDockable)
        Sub UnDock()
    End Interface

    ''' <summary>
    ''' The board raises these events before its own handling. For keys, a tool that sets Handled
    ''' keeps the board's own key handling from running.
    ''' </summary>
    Public Interface IToolDockable
        Event OnKeyPressed As KeyEventHandler
        Event OnLeftButtonDown As MouseButtonEventHandler
        Event OnLeftButtonUp As MouseButtonEventHandler
        Event OnRightButtonDown As MouseButtonEventHandler
        Event OnMouseMoving As MouseEventHandler
        ReadOnly Property ViewModel As WSCViewModel
    End Interface

    Public Enum CoordinateEnum
        Pixel
        Millimeter
        Inch
    End Enum

    ''' <summary>
    ''' Raised on a Ctrl+click on a reference, pin or table text, instead of selecting it.
    ''' </summary>
    Public Event TargetClicked As TargetClickedEventHandler
    Public Event OnKeyPressed As KeyEventHandler Implements IToolDockable.OnKeyPressed
    Public Event OnLeftButtonDown As MouseButtonEventHandler Implements IToolDockable.OnLeftButtonDown
    Public Event OnLeftButtonUp As MouseButtonEventHandler Implements IToolDockable.OnLeftButtonUp
    Public Event OnRightButtonDown As MouseButtonEventHandler Implements IToolDockable.OnRightButtonDown
    Public Event OnMouseMoving As MouseEventHandler Implements IToolDockable.OnMouseMoving

    ''' <summary>
    ''' Every key is fed to it from OnKeyDown; its double-press event is attached in the
    ''' constructor.
    ''' </summary>
    Private WithEvents m_DoubleKeyHandler As New DoubleKeyHandler
    Private m_Project As Project
    Private m_SmartScreenOn As Boolean
    Private m_AutoConnect As Boolean
    Private m_Tool As ITool
    Private m_SelectionBorder As SelectionBorder
    ''' <summary>
    ''' At most one of m_Dragging (rubber band) and m_Moving (moving the selection) is set by a left
    ''' press, and each is cleared on release.
    ''' </summary>
    Private m_Dragging As Boolean
    Private m_Moving As Boolean
    ''' <summary>
    ''' The drag start in page units. It advances only by the snapped distance actually moved, so
    ''' any remainder carries into the next mouse move.
    ''' </summary>
    Private m_MoveStart As WSPoint
    Private m_PopupPanel As StackPanel

    Public Sub New()
        Focusable = True
        ClipToBounds = True
        ' The view model is created first, because the bindings and the handlers set up below all
        ' refer to it.
        m_VM = New WSCViewModel With {.Background = WSDataObject.SystemColors(ColorType.Background)}
        m_MemCopy = New UndoList
        m_SmartScreen = New WSSmartScreen(Me)

        ' The page is shown as the board's background, fitted like the overlays' masks.
        Dim View As New VisualBrush With {.Stretch = Stretch.Uniform, .AlignmentX = AlignmentX.Center, .AlignmentY = AlignmentY.Center,
                                          .ViewboxUnits = BrushMappingMode.Absolute, .TileMode = TileMode.None}
        ' The brush shows only MouseRect of the content, so zooming and panning change the view by
        ' changing MouseRect, without redrawing the page.
        BindingOperations.SetBinding(View, VisualBrush.ViewboxProperty, New Binding("MouseRect") With {.Source = m_VM})
        BindingOperations.SetBinding(View, VisualBrush.VisualProperty, New Binding("Content") With {.Source = m_VM})
        Background = View

        ' The dashed rubber band is in Children only while a selection drag is under way.
        m_Rect = New Shapes.Rectangle With {.StrokeThickness = 1, .StrokeDashArray = New DoubleCollection({4, 2})}

        ' Shown in the top left corner while a part is edited on its own.
        Dim Mark As New GeometryDrawing(Brushes.Orange, New Pen(Brushes.Black, 1), New RectangleGeometry(New Rect(0, 0, 16, 16)))
        m_PartEditImage = New Image With {.Source = New DrawingImage(Mark), .Width = 16, .Height = 16, .Margin = New Thickness(4), .Visibility = Visibility.Collapsed}
        Children.Add(m_PartEditImage)

        ' Creates PartList and m_Link, which PopupPanel_DataContextChanged uses, before any
        ' DataContext can arrive.
        CreatePopup()
        ' The board starts with a new page, so it has a page to show before a real one is loaded.
        m_VM.Load(WSPage.CreateNew)

        ' This runs alongside the OnMouseMove override.
        AddHandler MouseMove, AddressOf WSCDrawBoard_MouseMove
        AddHandler m_DoubleKeyHandler.KeyDoublePressed, AddressOf m_DoubleKeyHandler_DoubleKey
        AddHandler m_VM.PropertyChanged, AddressOf VM_PropertyChanged
        ' After every render the selection frame is rebuilt, so it follows changes to the page and
        ' the selection.
        AddHandler m_VM.Rendered, Sub() UpdateSelectionBorder()
        ' Bindings are added here only, so there is one set.
        AddBindings()
        ' The tool is docked last, when the board is fully set up; the setter calls Dock.
        CurrentTool = New SelectionTool
    End Sub

#Region "Properties"
    Public ReadOnly Property ViewModel As WSCViewModel Implements IToolDockable.ViewModel
        Get
            Return m_VM
        End Get
    End Property

    Public Property Project As Project
        Get
            Return m_Project
        End Get
        Set(value As Project)
            m_Project = value
            OnPropertyChanged("Project")
        End Set
    End Property

    ''' <summary>
    ''' The docked tool; setting it undocks the one before.
    ''' </summary>
    Public Property CurrentTool As ITool
        Get
            Return m_Tool
        End Get
        Set(value As ITool)
            ' Assigning Nothing only undocks the current tool.
            If m_Tool IsNot Nothing Then m_Tool.UnDock()
            m_Tool = value
            If m_Tool IsNot Nothing Then m_Tool.Dock(Me)
        End Set
    End Property

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Choosing a drawing tool opens its overlay; Mark closes any overlay.
    ''' </summary>
    Public Property MouseMode As MouseTool
        Get
            Return m_MouseMode
        End Get
        Set(value As MouseTool)
            ' Any open overlay and text box are closed and the mode drops to Mark. It becomes the
            ' requested value only if a layer is created for it, so Mark or an unknown value
            ' leaves the board in Mark with no overlay.
            If m_Overlay IsNot Nothing Then m_Overlay.CloseOverlay()
            CloseTextBox(True)
            m_MouseMode = MouseTool.Mark
            Dim Layer As WSLayerBase = Nothing
            Select Case value
                Case MouseTool.DrawLine : Layer = New WSDrawLine(Me)
                Case MouseTool.DrawWire : Layer = New WSDrawWire(Me)
                Case MouseTool.DrawDot : Layer = New WSDrawDot(Me)
                Case MouseTool.DrawRectangle : Layer = New WSDrawRectangle(Me)
                Case MouseTool.DrawFilledRectangle : Layer = New WSDrawFilledRectangle(Me)
                Case MouseTool.DrawAOKRectangle : Layer = New WSDrawAOKRectangle(Me)
                Case MouseTool.DrawMeasure : Layer = New WSDrawMeasure(Me)
                Case MouseTool.DrawBus : Layer = New WSDrawBus(Me)
                Case MouseTool.DrawArc : Layer = New WSDrawArc(Me)
                Case MouseTool.DrawEllipsis : Layer = New WSDrawEllipsis(Me)
                Case MouseTool.DrawCircle : Layer = New WSDrawCircle(Me)
                Case MouseTool.DrawHalfCircle : Layer = New WSDrawHalfCircle(Me)
                Case MouseTool.DrawQuarterCircle : Layer = New WSDrawQuarterCircle(Me)
                Case MouseTool.Paste
                    ' Paste reads the clipboard as a page; with nothing readable the mode stays
                    ' Mark.
                    Dim Page As WSPage = CyteVik.Clip.ReadClipboard.FromArray
                    If Page IsNot Nothing Then Layer = New WSOverlay(Me, Page)
            End Select
            If Layer IsNot Nothing Then
                ' The old selection rectangle is cleared before the new layer is shown.
                m_VM.ClearSelectionRect()
                ' A mixed (-1) style of the old selection would give the new shapes none.
                ResetSettings()
                m_MouseMode = value
                m_Overlay = Layer
                ShowOverlay()
            End If
            ' Raised even when the mode fell back to Mark, so bound controls show the actual mode.
            OnPropertyChanged("MouseMode")
        End Set
    End Property

    ''' <summary>
    ''' Called by an overlay that closes itself.
    ''' </summary>
    Friend Sub CloseOverlay(ByVal Layer As WSLayerBase)
        ' An overlay is removed from Children in any case. The mode is reset only if the closing
        ' layer is the current one, so a replaced layer closing late does not end the new one.
        Children.Remove(Layer)
        If m_Overlay Is Layer Then
            m_Overlay = Nothing
            m_MouseMode = MouseTool.Mark
            OnPropertyChanged("MouseMode")
        End If
        ' Focus comes back to the board, so Escape and the arrow keys reach OnKeyDown again.
        Focus()
    End Sub

    Public Property SmartScreen As Boolean
        Get
            Return m_SmartScreenOn
        End Get
        Set(value As Boolean)
            m_SmartScreenOn = value
            ' SmartScreen is taken off the board in either case; when switched on it is shown
            ' again and updated with the current page.
            Children.Remove(m_SmartScreen)
            If value Then
                ShowSmartScreen()
                m_SmartScreen.Update(m_VM.Page)
            End If
            OnPropertyChanged("SmartScreen")
        End Set
    End Property

    ''' <summary>
    ''' Bit flags of what SmartScreen marks (1 open pins, 2 open wire ends).
    ''' </summary>
    Public Property SmartScreenConfig As Integer
        Get
            Return m_SmartScreen.Config
        End Get
        Set(value As Integer)
            m_SmartScreen.Config = value
            ' While SmartScreen is off the new flags are only stored; they take effect when it is
            ' next updated.
            If m_SmartScreenOn Then m_SmartScreen.Update(m_VM.Page)
            OnPropertyChanged("SmartScreenConfig")
        End Set
    End Property

    ''' <summary>
    ''' After a submitted text edit the next text of its kind opens (ManageContinueEdit).
    ''' </summary>
    Public Property ContinueEdit As Boolean
        Get
            Return m_ContinueEdit
        End Get
        Set(value As Boolean)
            m_ContinueEdit = value
            OnPropertyChanged("ContinueEdit")
        End Set
    End Property

    Public Property AutoConnect As Boolean
        Get
            Return m_AutoConnect
        End Get
        Set(value As Boolean)
            m_AutoConnect = value
            OnPropertyChanged("AutoConnect")
        End Set
    End Property

    Public Property ShowGrid As Boolean
        Get
            Return m_VM.ShowGrid
        End Get
        Set(value As Boolean)
            m_VM.ShowGrid = value
            OnPropertyChanged("ShowGrid")
        End Set
    End Property

    Public Property SnapSize As Integer
        Get
            Return m_VM.SnapSize
        End Get
        Set(value As Integer)
            m_VM.SnapSize = value
            ' An open overlay snaps with the new size at once.
            If m_Overlay IsNot Nothing Then m_Overlay.SnapSize = value
            OnPropertyChanged("SnapSize")
        End Set
    End Property

    Public ReadOnly Property IsEditing As Boolean
        Get
            Return m_VM.EditingSource IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The toolbar values apply to the selection at once; negative values mean "mixed".
    ''' </summary>
    Public Property LineStyle As Integer
        Get
            Return m_LineStyle
        End Get
        Set(value As Integer)
            m_LineStyle = value
            ' Wires are left out here; their style is set through WireStyle.
            If value >= 0 Then ApplyToSelection(Of IStyleable)(Sub(x) If Not TypeOf x Is WSWire Then x.Style = CByte(value))
            OnPropertyChanged("LineStyle")
        End Set
    End Property

    Public Property LineWidth As Integer
        Get
            Return m_LineWidth
        End Get
        Set(value As Integer)
            m_LineWidth = value
            ' The stored value is zero-based, so width 0 gives thickness 1.
            If value >= 0 Then ApplyToSelection(Of IStyleable)(Sub(x) If Not TypeOf x Is WSWire Then x.Thickness = CByte(value + 1))
            OnPropertyChanged("LineWidth")
        End Set
    End Property

    Public Property WireStyle As Integer
        Get
            Return m_WireStyle
        End Get
        Set(value As Integer)
            m_WireStyle = value
            If value >= 0 Then ApplyToSelection(Of WSWire)(Sub(x) x.Style = CByte(value))
            OnPropertyChanged("WireStyle")
        End Set
    End Property

    Public Property TextSize As Integer
        Get
            Return m_TextSize
        End Get
        Set(value As Integer)
            m_TextSize = value
            ' Size 0 gives font size 3, size 2 gives (2+1)*3 = 9.
            If value >= 0 Then ApplyToSelection(Of WSText)(Sub(x) x.FontSize = CByte((value + 1) * 3))
            OnPropertyChanged("TextSize")
        End Set
    End Property

    Public Property TextOrientation As Integer
        Get
            Return m_TextOrientation
        End Get
        Set(value As Integer)
            m_TextOrientation = value
            ' 1 gives 90° and any other non-negative value 0°.
            If value >= 0 Then ApplyToSelection(Of WSText)(Sub(x) x.Orientation = If(value = 1, WSText.TextOrientation._90, WSText.TextOrientation._0))
            OnPropertyChanged("TextOrientation")
        End Set
    End Property

    Public Property TextAlignment As Integer
        Get
            Return m_TextAlignment
        End Get
        Set(value As Integer)
            m_TextAlignment = value
            Dim Padding() As WSText.TextPadding = {WSText.TextPadding.BottomLeft, WSText.TextPadding.BottomCenter, WSText.TextPadding.BottomRight}
            ' Values 0, 1 and 2 pick bottom left, centre and right. Other values are stored but
            ' not applied.
            If value >= 0 AndAlso value <= 2 Then ApplyToSelection(Of WSText)(Sub(x) x.Padding = Padding(value))
            OnPropertyChanged("TextAlignment")
        End Set
    End Property

    Public Property TextVisibility As Boolean?
        Get
            Return m_TextVisibility
        End Get
        Set(value As Boolean?)
            m_TextVisibility = value
            ' Nothing stands for mixed and changes no text.
            If value.HasValue Then ApplyToSelection(Of WSText)(Sub(x) x.Visible = value.Value)
            OnPropertyChanged("TextVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Works on the objects of the last selection that are of type T. With none, neither an undo
    ''' point nor a render happens. One undo point covers all the changed items.
    ''' </summary>
    Private Sub ApplyToSelection(Of T)(ByVal Work As Action(Of T))
        Dim Items = m_VM.LastSelection.OfType(Of T).ToList
        If Items.Count = 0 Then Exit Sub
        m_MemCopy.AddUndoPoint(m_VM.Page)
        For Each Item In Items
            Work(Item)
        Next
        m_VM.Render()
    End Sub

    Public Property CoordinateUnit As CoordinateEnum
        Get
            Return m_CoordinateUnit
        End Get
        Set(value As CoordinateEnum)
            m_CoordinateUnit = value
            OnPropertyChanged("CoordinateUnit")
            ' X and Y are shown in the unit, so they are announced as changed too.
            OnPropertyChanged("X")
            OnPropertyChanged("Y")
        End Set
    End Property

    ''' <summary>
    ''' Display units per page unit: a page unit is 0.25 mm (cCoordFactor pixels of 1/96 inch).
    ''' </summary>
    Friend ReadOnly Property CoordinateScale As Double
        Get
            Select Case m_CoordinateUnit
                ' A pixel is 1/96 inch, so pixels times 25.4/96 gives mm; for example 96 pixels
                ' make 25.4 mm.
                Case CoordinateEnum.Millimeter : Return WSCViewModel.cCoordFactor * 25.4 / 96
                Case CoordinateEnum.Inch : Return WSCViewModel.cCoordFactor / 96
                Case Else : Return 1
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Offset of the keyboard moves from the zero point (F9), in the coordinate unit.
    ''' </summary>
    Public ReadOnly Property X As Double
        Get
            ' m_X and m_Y are kept in page units and are scaled only for display.
            Return m_X * CoordinateScale
        End Get
    End Property

    Public ReadOnly Property Y As Double
        Get
            Return m_Y * CoordinateScale
        End Get
    End Property

    ''' <summary>
    ''' Right edge for ReArrange: the page width less the 105 units left margin.
    ''' </summary>
    Public Shadows ReadOnly Property MaxWidth As Integer
        Get
            If m_VM.Page Is Nothing OrElse m_VM.Page.WSPageSize.X <= 0 Then Return 1084
            ' For example, a page width of 1000 gives 895.
            Return m_VM.Page.WSPageSize.X - 105
        End Get
    End Property
#End Region

#Region "Insert and connect"
    ''' <summary>
    ''' Lets the user place Page under the mouse (paste overlay); After runs once it is inserted.
    ''' </summary>
    Public Sub Insert(ByVal Page As WSPage, ByVal After As Action)
        ' Nothing happens without a page to insert or a page on the board.
        If Page Is Nothing OrElse m_VM.Page Is Nothing Then Exit Sub
        If m_Overlay IsNot Nothing Then m_Overlay.CloseOverlay()
        CloseTextBox(True)
        m_VM.ClearSelectionRect()
        ' Sets Paste mode directly instead of through MouseMode, which would read the clipboard
        ' instead of using this page.
        m_Overlay = New WSOverlay(Me, Page) With {.ActionAfterInsert = After}
        m_MouseMode = MouseTool.Paste
        ShowOverlay()
        OnPropertyChanged("MouseMode")
    End Sub

    ''' <summary>
    ''' Where a new text goes without a picked point: under the mouse, else the view centre.
    ''' </summary>
    Private Function GetTextInsertionPoint() As WSPoint
        Dim P As Point = Mouse.GetPosition(Me)
        ' A mouse outside the board falls back to the board's centre.
        If P.X < 0 OrElse P.Y < 0 OrElse P.X > ActualWidth OrElse P.Y > ActualHeight Then P = New Point(ActualWidth / 2, ActualHeight / 2)
        Dim R As Point = GetRelativePoint(P)
        ' The relative point is a fraction of the content size. For example, (0.5, 0.5) on content
        ' 800×600 gives (400, 300).
        Return New WSPoint(New Point(R.X * m_VM.Content.Width, R.Y * m_VM.Content.Height))
    End Function

    ''' <summary>
    ''' Joins the wires a part was connected into (see WSPageExtension.ConnectPart) again.
    ''' </summary>
    Public Sub DisconnectPart(ByVal Page As WSPage, ByVal Part As WSPart)
        WSPageExtension.DisconnectPart(Page, Part)
    End Sub
#End Region

#Region "Popup"
    Private Sub CreatePopup()
        m_PopupPanel = New StackPanel With {.Background = System.Windows.SystemColors.InfoBrush, .MinWidth = 120}
        Dim Title As New TextBlock With {.FontWeight = FontWeights.Bold, .Margin = New Thickness(4)}
        ' The title binds to the popup's DataContext, the part under the mouse.
        Title.SetBinding(TextBlock.TextProperty, New Binding("Id.Value"))
        m_PopupPanel.Children.Add(Title)
        ' CommandTarget sends the link's command to this board, whose binding for SetArticlePopup
        ' handles it, although the popup's content is not inside the board.
        Dim Article As New Hyperlink(New Run("Artikel...")) With {.Command = DrawboardCommands.SetArticlePopup, .CommandTarget = Me}
        m_PopupPanel.Children.Add(New TextBlock(Article) With {.Margin = New Thickness(4)})
        PartList = New ItemsControl
        Dim Tile As New FrameworkElementFactory(GetType(Button))
        Dim Preview As New FrameworkElementFactory(GetType(Shapes.Rectangle))
        Preview.SetValue(WidthProperty, 160.0)
        Preview.SetValue(HeightProperty, 100.0)
        ' Each item is a WSCViewModel, and its Content becomes the tile's fill through the
        ' converter.
        Preview.SetBinding(Shapes.Shape.FillProperty, New Binding("Content") With {.Converter = New ContentToBrushConverter})
        Tile.AppendChild(Preview)
        PartList.ItemTemplate = New DataTemplate With {.VisualTree = Tile}
        m_PopupPanel.Children.Add(PartList)
        ' The link entry stays hidden until a part with a link text is shown.
        m_Link = New MenuItem With {.Header = New TextBlock, .Visibility = Visibility.Collapsed}
        AddHandler m_Link.Click, AddressOf m_Link_Click
        m_PopupPanel.Children.Add(m_Link)
        AddHandler m_PopupPanel.DataContextChanged, AddressOf PopupPanel_DataContextChanged
        ' With StaysOpen on, the popup stays open until it is closed in code, as ClosePopup does.
        m_Popup = New Popup With {.Child = m_PopupPanel, .PlacementTarget = Me, .Placement = PlacementMode.MousePoint, .StaysOpen = True}
        ' Catches the Click of any button inside the popup, such as the preview tiles.
        m_Popup.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf m_Popup_Click))
    End Sub

    ''' <summary>
    ''' Fills the popup for the part under the mouse: a view of a copy of its page (the board's own
    ''' page objects keep their selection and drawing), the part selected there as OpenNewWindow
    ''' needs it, and a file or web link text.
    ''' </summary>
    Private Sub PopupPanel_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim Part As WSPart = TryCast(e.NewValue, WSPart)
        ' The preview and the link are reset first, so nothing from the previous part stays when
        ' the new value is not a part or has no link.
        PartList.ItemsSource = Nothing
        m_Link.Visibility = Visibility.Collapsed
        If Part Is Nothing OrElse m_VM.Page Is Nothing Then Exit Sub
        Dim Index As Integer = m_VM.Page.Children.IndexOf(Part)
        ' The page is copied through a serialise and read round trip. The same index is expected
        ' to find the same part in the copy, so the check guards against a copy with fewer
        ' children.
        Dim Copy As WSPage = m_VM.Page.ToArray.FromArray
        If Copy IsNot Nothing AndAlso Index >= 0 AndAlso Index < Copy.Children.Count Then
            ' Name and Id are copied over so the preview page carries the board page's identity.
            Copy.Name = m_VM.Page.Name
            Copy.Id = m_VM.Page.Id
            Dim View As New WSCViewModel With {.Background = WSDataObject.SystemColors(ColorType.Background)}
            View.Load(Copy)
            View.SetViewPort(Copy.Children(Index), 100)
            ' Selects just the object at Index, if it is selectable.
            View.SetSelection(Copy.Children.Skip(Index).Take(1).OfType(Of ISelectable))
            PartList.ItemsSource = {View}
        End If
        Dim Link = Part.Children.OfType(Of WSText).Select(Function(x) x.Value).FirstOrDefault(Function(x) x.StartsWith("http", StringComparison.OrdinalIgnoreCase) OrElse x.StartsWith("www.", StringComparison.OrdinalIgnoreCase) OrElse x.Contains(":\") OrElse x.StartsWith("\\"))
        If Link IsNot Nothing Then
            DirectCast(m_Link.Header, TextBlock).Text = Link
            m_Link.Visibility = Visibility.Visible
        End If
    End Sub

    Private Class ContentToBrushConverter
        Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' A value that is not a Visual gives no brush, and the tile stays empty.
            If TypeOf value Is Visual Then Return New VisualBrush(DirectCast(value, Visual)) With {.Stretch = Stretch.Uniform}
            Return Nothing
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class
#End Region

#Region "Mouse and keys"
    Private Function ToWSPoint(ByVal Position As Point) As WSPoint
        Dim R As Point = GetRelativePoint(Position)
        ' Board pixels go to a fraction of the view, then to page units by the content size.
        Return New WSPoint(New Point(R.X * m_VM.Content.Width, R.Y * m_VM.Content.Height))
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        RaiseEvent OnMouseMoving(Me, e)
        Dim P As Point = e.GetPosition(Me)
        ' An open overlay takes the mouse moves ahead of a drag or a move.
        If m_Overlay IsNot Nothing Then
            m_Overlay.MousePosition = P
            m_Overlay.UpdateMeasureBox()
        ElseIf m_Dragging Then
            ResizeRectangle(P)
        ElseIf m_Moving AndAlso e.LeftButton = MouseButtonState.Pressed Then
            Dim Here As WSPoint = ToWSPoint(P)
            Dim Snap As Integer = Math.Max(1, SnapSize)
            ' Each axis is rounded to a multiple of the snap size. With snap 5 and 12 units moved,
            ' CInt(2.4) = 2 gives 10; the start advances by 10 and the 2 left over count towards
            ' the next move.
            Dim Delta As New WSPoint(CShort(CInt((Here.X - m_MoveStart.X) / Snap) * Snap), CShort(CInt((Here.Y - m_MoveStart.Y) / Snap) * Snap))
            If Delta.X <> 0 OrElse Delta.Y <> 0 Then
                ' The second argument is True only while Shift is not held.
                m_VM.MoveSelection(Delta, (Keyboard.Modifiers And ModifierKeys.Shift) = 0)
                m_MoveStart = m_MoveStart.Absolute(Delta)
                m_VM.Render()
                CalculatePartSize()
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        RaiseEvent OnLeftButtonDown(Me, e)
        ' With an overlay the focus stays where the tool put it (its measure box).
        If m_Overlay IsNot Nothing Then
            ' A click submits only a paste overlay, with Ctrl passed on; other drawing layers are
            ' not called from here. AfterChange runs in both cases.
            If TypeOf m_Overlay Is WSOverlay Then m_Overlay.Submit((Keyboard.Modifiers And ModifierKeys.Control) <> 0)
            AfterChange()
            Exit Sub
        End If
        Focus()
        ' Only Mark mode selects, moves or edits, and only with a page.
        If m_MouseMode <> MouseTool.Mark OrElse m_VM.Page Is Nothing Then Exit Sub
        ClosePopup()
        Dim P As Point = e.GetPosition(Me)
        Dim Rel As Point = GetRelativePoint(P)
        ' A double-click opens the editor on the text under the mouse, selected or not, and is
        ' handled even when no text is hit.
        If e.ClickCount = 2 Then
            Dim Text As WSText = TryCast(m_VM.GetObjectByRelativePosition(Rel, GetType(WSText)), WSText)
            If Text IsNot Nothing Then ShowTextBox(Text)
            e.Handled = True
            Exit Sub
        End If
        If (Keyboard.Modifiers And ModifierKeys.Control) <> 0 Then
            Dim Target As WSText = TryCast(m_VM.GetObjectByRelativePosition(Rel, GetType(WSText)), WSText)
            ' Only reference, pin and table texts react to Ctrl+click. Any other Ctrl+click goes
            ' on to the rubber band below.
            If Target IsNot Nothing AndAlso (Target.Id = TextParameters.Ref OrElse Target.Id = TextParameters.Pin OrElse Target.Id = TextParameters.Tabl) Then
                RaiseEvent TargetClicked(Me, New TargetClickedEventArgs(Target))
                e.Handled = True
                Exit Sub
            End If
        End If
        Dim Hit As ISelectable = m_VM.GetObjectByRelativePosition(Rel)
        ' Only a press with no modifier on an object already selected starts a move; anything else
        ' starts a rubber band at the press point.
        If Hit IsNot Nothing AndAlso Hit.Selected AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            ' A press on the selection moves it; one undo point covers the whole drag.
            m_MemCopy.AddUndoPoint(m_VM.Page)
            m_Moving = True
            m_MoveStart = ToWSPoint(P)
        Else
            m_SelStart = P
            m_Dragging = True
            m_Rect.Width = 0
            m_Rect.Height = 0
            m_Rect.Margin = New Thickness(P.X, P.Y, 0, 0)
            Children.Add(m_Rect)
        End If
        ' With the mouse captured, the release also arrives when it happens outside the board.
        CaptureMouse()
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        RaiseEvent OnLeftButtonUp(Me, e)
        If m_Dragging Then
            m_Dragging = False
            Children.Remove(m_Rect)
            Dim P As Point = e.GetPosition(Me)
            ' A release less than 3 pixels from the start on both axes counts as a click and
            ' selects at that point; a larger drag selects by rectangle.
            If Math.Abs(P.X - m_SelStart.X) < 3 AndAlso Math.Abs(P.Y - m_SelStart.Y) < 3 Then
                m_VM.GetSelection(ToWSPoint(P))
            Else
                m_VM.GetSelection(ToWSPoint(m_SelStart), ToWSPoint(P))
                m_VM.RedrawHighlights()
            End If
            ' SetSettings runs after either kind of selection.
            SetSettings()
        ElseIf m_Moving Then
            m_Moving = False
            ' The page changed through the move, so SmartScreen and the frame are brought up to
            ' date.
            AfterChange()
        End If
        UpdateSelectionBorder()
        ' The capture is released in every case, including a release with neither a drag nor a
        ' move.
        ReleaseMouseCapture()
    End Sub

    Protected Overrides Sub OnMouseRightButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseRightButtonDown(e)
        RaiseEvent OnRightButtonDown(Me, e)
        ' Without an overlay the right click stays unhandled.
        If m_Overlay IsNot Nothing Then
            m_Overlay.Cancel()
            AfterChange()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The wheel zooms around the point under the mouse.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        MyBase.OnMouseWheel(e)
        If m_VM.Page Is Nothing Then Exit Sub
        Dim Rel As Point = GetRelativePoint(e.GetPosition(Me))
        ' Each notch zooms by 1.25, and the zoom stays within 1 to 100. From 1.6 one step up gives
        ' 2, and from 1.1 one step down gives 1.
        Dim Factor As Double = If(e.Delta > 0, 1.25, 1 / 1.25)
        Dim Center As Point = m_VM.MousePoint
        Dim NewZoom As Double = Math.Max(1, Math.Min(100, m_VM.Zoom * Factor))
        Dim Ratio As Double = m_VM.Zoom / NewZoom
        m_VM.Zoom = NewZoom
        ' Keeps the point under the mouse in place. With the mouse at 0.8, centre 0.5 and zoom
        ' going from 1 to 1.25 (ratio 0.8), the new point is 0.8 - 0.3*0.8 = 0.56. At zoom 1 the
        ' view point is not changed.
        If NewZoom > 1 Then m_VM.MousePoint = New Point(Rel.X - (Rel.X - Center.X) * Ratio, Rel.Y - (Rel.Y - Center.Y) * Ratio)
        SyncLayers()
        UpdateSelectionBorder()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Every change of the view (zoom, SetViewPort, a loaded page) moves the overlays and the
    ''' selection frame with it; each render (a changed page or selection) redraws the frame.
    ''' </summary>
    Private Sub VM_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only MouseRect changes reach the layers.
        If e.PropertyName = "MouseRect" Then
            SyncLayers()
            UpdateSelectionBorder()
        End If
    End Sub

    ''' <summary>
    ''' The overlay and SmartScreen get the same zoom and view rectangle as the background, so their
    ''' drawings line up with the page.
    ''' </summary>
    Private Sub SyncLayers()
        If m_Overlay IsNot Nothing Then
            m_Overlay.Zoom = m_VM.Zoom
            m_Overlay.Model.MouseRect = m_VM.MouseRect
        End If
        m_SmartScreen.Zoom = m_VM.Zoom
        m_SmartScreen.Model.MouseRect = m_VM.MouseRect
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        RaiseEvent OnKeyPressed(Me, e)
        ' The double-key handler sees every key, before the Handled and text box checks.
        m_DoubleKeyHandler.KeyDown(Me, e)
        ' While a text box is open, keys belong to it, so the arrow keys do not move the
        ' selection.
        If e.Handled OrElse m_Textbox IsNot Nothing Then Exit Sub
        ' One arrow press moves by the snap size, at least 1 unit.
        Dim Stp As Integer = Math.Max(1, SnapSize)
        Select Case e.Key
            Case Key.Escape
                If m_Overlay IsNot Nothing Then
                    m_Overlay.Cancel()
                Else
                    m_VM.ClearSelectionRect()
                    SetSettings()
                End If
                e.Handled = True
            Case Key.Left, Key.Right, Key.Up, Key.Down
                ' In Mark mode with nothing selected, the arrows are left unhandled.
                If m_MouseMode = MouseTool.Mark AndAlso Not m_VM.LastSelection.Any Then Exit Sub
                ' Arrows move only a paste overlay; other drawing layers ignore them here.
                If m_Overlay IsNot Nothing AndAlso Not TypeOf m_Overlay Is WSOverlay Then Exit Sub
                ' The undo point is taken on the first press only, not on repeats, so holding a
                ' key down undoes as one step. An overlay takes none, because the page does not
                ' change until it is inserted.
                If m_Overlay Is Nothing AndAlso Not e.IsRepeat Then m_MemCopy.AddUndoPoint(m_VM.Page)
                Select Case e.Key
                    Case Key.Left : MoveSelection(-Stp, 0, e)
                    Case Key.Right : MoveSelection(Stp, 0, e)
                    Case Key.Up : MoveSelection(0, -Stp, e)
                    Case Key.Down : MoveSelection(0, Stp, e)
                End Select
                UpdateSelectionBorder()
            Case Key.Return
                Dim Text = m_VM.LastSelection.OfType(Of WSText).FirstOrDefault
                ' Return edits only when exactly one object is selected and it is a text.
                If m_VM.LastSelection.Count = 1 AndAlso Text IsNot Nothing Then
                    ShowTextBox(Text)
                    e.Handled = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' After an overlay or a drag has changed the page: SmartScreen and the selection frame follow.
    ''' </summary>
    Private Sub AfterChange()
        If m_SmartScreenOn Then m_SmartScreen.Update(m_VM.Page)
        UpdateSelectionBorder()
    End Sub

    ''' <summary>
    ''' Frames the selection on the board; the frame follows zoom and moves.
    ''' </summary>
    Private Sub UpdateSelectionBorder()
        ' The single frame instance is taken off and added again each time, so it is in Children
        ' at most once.
        If m_SelectionBorder IsNot Nothing Then Children.Remove(m_SelectionBorder)
        Dim R As Rect = m_VM.GetSelectionRect
        ' No frame is shown when there is no selection, its rectangle is empty or the board has
        ' not been laid out yet.
        If R.IsEmpty OrElse m_VM.LastSelection.Count = 0 OrElse ActualWidth = 0 Then Exit Sub
        If m_SelectionBorder Is Nothing Then m_SelectionBorder = New SelectionBorder With {.IsHitTestVisible = False, .BorderBrush = Brushes.Gray}
        ' The selection's page rectangle is turned into fractions of the content and then into
        ' board pixels.
        Dim P1 As Point = GetAbsolutePoint(New Point(R.Left / m_VM.Content.Width, R.Top / m_VM.Content.Height))
        Dim P2 As Point = GetAbsolutePoint(New Point(R.Right / m_VM.Content.Width, R.Bottom / m_VM.Content.Height))
        ' The Thickness carries left, top, width and height; widths and heights below 0 are
        ' clamped to 0.
        m_SelectionBorder.Size = New Thickness(P1.X, P1.Y, Math.Max(0, P2.X - P1.X), Math.Max(0, P2.Y - P1.Y))
        Children.Add(m_SelectionBorder)
    End Sub
#End Region

End Class
