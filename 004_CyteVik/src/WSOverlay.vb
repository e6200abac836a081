' Shows the selectable objects of a given page as a preview over the drawing board that follows
' the mouse on the snap grid, and inserts copies of them into the board's page on Submit. The
' constructor loads the page into wsc, uses LockMouseToPart to bring its first selectable object
' into view and place the cursor on it, then masks the layer with a VisualBrush of wsc's content
' that m_Trans shifts. MousePosition and Move change m_Trans. Submit turns m_Trans back into a
' content offset, links PLC data, inserts the copies, and then either stays open for another paste
' or closes. m_ViewOrigin links the pixel offsets in the preview to content coordinates on the
' board.
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Public Class WSOverlay
  Inherits WSLayerBase
  ''' <summary>
  ''' Top-left of the board's visible rectangle. MousePosition and Submit subtract it from
  ''' wsc.MouseRect, so offsets are measured against the board's view and not the preview's.
  ''' </summary>
  Protected m_ViewOrigin As Point
  ''' <summary>
  ''' Offset of the first selectable object from the view centre, as a fraction of the view size. It
  ''' is either within ±0.5 or reset to 0, and it moves the pointer anchor off the layer's centre.
  ''' </summary>
  Protected m_PartOffset As Point

  Public Sub New(Parent As WSCDrawBoard)
    MyBase.New(Parent)
    m_ViewOrigin = Parent.ViewModel.MouseRect.TopLeft
    Fill = WSCViewModel.InvertedBackgroundBrush
    Cursor = Input.Cursors.None
  End Sub

  ''' <summary>
  ''' Set when the content cannot be brought into view. The overlay is then closed on the next
  ''' MousePosition update, not in the constructor.
  ''' </summary>
  Protected m_PendingCancel As Boolean = False
  Public Sub New(Parent As WSCDrawBoard, Page As Teldatra.CadLib.WSPage)
    Me.New(Parent)

    ' The page takes the board's page size and is loaded as Normal, then gets its own type back.
    ' Submit and LockMouseToPart use the same save-and-restore pattern around Render.
    Page.WSPageSize = Parent.ViewModel.Page.WSPageSize
    Dim PageType = Page.Type
    Page.Type = Teldatra.CadLib.WSDataObject.PageType.Normal
    wsc.Load(Page)
    Page.Type = PageType

    'Bauteil zentrieren und auf sichtbaren Bereich anpassen
    If Not LockMouseToPart() Then
      ' A first False result may only mean the contents were just shifted into view (or there is
      ' nothing selectable). The second call measures the offset again after that shift.
      If Not LockMouseToPart() Then
        MsgBox("Der Inhalt der Zwischenablage kann nicht eingefügt werden.", MsgBoxStyle.Exclamation, "Bauteil außer Sichtbereich")
        m_PendingCancel = True
      End If
    End If

    ' Centre of wsc's visible rectangle as a fraction of its content. Example: X=100 and Width=200
    ' over a content width of 1000 gives (100+100)/1000 = 0.2.
    wsc.MousePoint = New Point((wsc.MouseRect.X + wsc.MouseRect.Width / 2) / wsc.Content.Width,
                         (wsc.MouseRect.Y + wsc.MouseRect.Height / 2) / wsc.Content.Height)

    Dim brush = New VisualBrush With {.Stretch = Stretch.Uniform,
      .AlignmentX = AlignmentX.Center, .AlignmentY = AlignmentY.Center,
      .ViewboxUnits = BrushMappingMode.Absolute,
      .TileMode = TileMode.None}
    ' The bindings make the mask follow later re-renders and view changes of wsc without any
    ' rebuild.
    BindingOperations.SetBinding(brush, VisualBrush.ViewboxProperty, New Binding("MouseRect") With {.Source = wsc})
    BindingOperations.SetBinding(brush, VisualBrush.VisualProperty, New Binding("Content") With {.Source = wsc})

    ' RelativeTransform works in units of the brush size, so m_Trans.X = 0.25 shifts the mask by a
    ' quarter of the layer width. This is why MousePosition divides by Width and Height.
    m_Trans = New TranslateTransform
    brush.RelativeTransform = m_Trans
    OpacityMask = brush
    m_ViewOrigin = Parent.ViewModel.MouseRect.TopLeft
  End Sub

  Public Property ActionAfterInsert As Action
  Public Overrides Property MousePosition As Point
    Get
      Return m_MousePosition
    End Get
    Set(value As Point)
      If m_PendingCancel Then
        CloseOverlay()
      End If
      ' Without this guard, a layer that is not yet measured would divide by zero when m_Trans is
      ' set.
      If Width = 0 OrElse Height = 0 Then Exit Property

      'Leicht geänderte Anzeige (verhindert das Zappeln der Einzelteile);
      Dim Relative = New Vector(value.X - Width * (0.5 + m_PartOffset.X), value.Y - Height * (0.5 + m_PartOffset.Y))
      Dim Rect = wsc.MouseRect
      ' Content units per pixel. The larger ratio matches the Uniform stretch of the mask brush.
      m_Zoom = Math.Max(Rect.Width / ActualWidth, Rect.Height / ActualHeight)
      Dim Snap = SnapSize * cCoordFactor / m_Zoom

      Dim ox = (Rect.X - m_ViewOrigin.X) / m_Zoom
      Dim oy = (Rect.Y - m_ViewOrigin.Y) / m_Zoom
      ' Rounds to the nearest grid step in pixels, then adds the remainder of the view-origin
      ' offset so the grid lines up with the scrolled board. Example: Snap=10, Relative.X=37,
      ' ox=23 gives 4*10 + 3 = 43.
      m_MousePosition.X = CInt(Relative.X / Snap) * Snap + ox Mod Snap
      m_MousePosition.Y = CInt(Relative.Y / Snap) * Snap + oy Mod Snap

      m_Trans.X = m_MousePosition.X / Width
      m_Trans.Y = m_MousePosition.Y / Height
    End Set
  End Property

  ''' <summary>
  ''' With Redo True, the overlay stays open for another paste. Otherwise it closes and runs
  ''' ActionAfterInsert.
  ''' </summary>
  Public Overrides Sub Submit(Redo As Boolean)
    Dim Rect = wsc.MouseRect
    m_Zoom = Math.Max(Rect.Width / ActualWidth, Rect.Height / ActualHeight)
    ' This reverses the MousePosition mapping. Pixels times m_Zoom give content units, taken
    ' relative to the page's view origin saved in m_ViewOrigin.
    Dim dx = m_Trans.X * Width * m_Zoom - Rect.X + m_ViewOrigin.X
    Dim dy = m_Trans.Y * Height * m_Zoom - Rect.Y + m_ViewOrigin.Y
    Dim PastePoint = New WSPoint(New Point(dx, dy))

    Dim CopyPage = Teldatra.CadLib.WSPage.CreateNew(wsc.Page)
    ' The objects in wsc.Page are moved as well. Each one is then rebuilt from its ToArray form
    ' into CopyPage, which is what gets inserted.
    For Each Obj In wsc.Page.Children.Where(Function(x) TypeOf x Is ISelectable)
      DirectCast(Obj, ISelectable).Move(PastePoint)
      CopyPage.Children.Add(Teldatra.CadLib.WSDataObject.Create(Obj.ToArray, 0))
    Next

    'Mausposition speichern
    Dim MousePos As New Native.WINPOINT
    ' The cursor is saved before ConnectPLCParts, which may show dialogs. The Redo branch puts the
    ' cursor back.
    Native.GetCursorPos(MousePos)

    ' Holding Left Shift clears the value and symbol of each PLC entry of the main part before it
    ' is written.
    Dim ModifiedPLC As Boolean = ConnectPLCParts(CopyPage, Keyboard.IsKeyDown(Input.Key.LeftShift))

    For Each Item In CopyPage.Children.Where(Function(x) TypeOf x Is ISelectable).Select(Function(x) DirectCast(x, ISelectable))
      m_Parent.ViewModel.SelectionSource.Insert(Item)
      If m_Parent.AutoConnect AndAlso TypeOf Item Is WSPart Then
        m_Parent.ViewModel.Page.ConnectPart(DirectCast(Item, WSPart))
      End If
    Next

    If ModifiedPLC Then
      ApplicationCommands.Save.Execute(Nothing, m_Parent)
    End If

    If Redo Then
      Dim PageType = wsc.Page.Type
      wsc.Page.Type = Teldatra.CadLib.WSDataObject.PageType.Normal
      wsc.Render()
      wsc.Page.Type = PageType
      'Wiederherstellen der Mausposition
      Native.SetCursorPos(MousePos.X, MousePos.Y)
    Else
      CloseOverlay()
      If ActionAfterInsert IsNot Nothing Then
        ' BeginInvoke queues the action to run after this handler returns, once the overlay is
        ' closed.
        Dispatcher.BeginInvoke(Sub() ActionAfterInsert.Invoke())
      End If
    End If

    If TypeOf m_Parent.ViewModel.EditingSource Is WSPart Then DirectCast(m_Parent.ViewModel.EditingSource, WSPart).CalculateSize()
    m_Parent.ViewModel.Render()
  End Sub

  ''' <summary>
  ''' Returns True only if the first selectable object already lies within half a view of the
  ''' centre; the cursor is then placed on it. In every other case it puts the cursor at the board
  ''' centre and returns False.
  ''' </summary>
  Private Function LockMouseToPart() As Boolean
    Dim Part As WSDataObject = wsc.Page.Children.OfType(Of ISelectable).FirstOrDefault
    If Part Is Nothing Then
      m_PartOffset = New Point(0, 0)
      Dim p1 = m_Parent.PointToScreen(New Point(m_Parent.ActualWidth * (0.5), m_Parent.ActualHeight * (0.5)))
      Native.SetCursorPos(p1.X, p1.Y)
      Return False
    End If

    Dim Zoom = m_Parent.ViewModel.Zoom
    Dim ViewCentre = New Point((m_Parent.ViewModel.MouseRect.X + m_Parent.ViewModel.MouseRect.Width / 2) / m_Parent.ViewModel.Content.Width,
                        (m_Parent.ViewModel.MouseRect.Y + m_Parent.ViewModel.MouseRect.Height / 2) / m_Parent.ViewModel.Content.Height)
    Dim PartPosition = wsc.GetRelativePositionFromWSPoint(Part.AbsolutePosition)

    m_PartOffset = New Point((PartPosition.X - ViewCentre.X) * Zoom, (PartPosition.Y - ViewCentre.Y) * Zoom)

    ' A negative case mirrors the existing example: an offset of -0.9 gets a shift of +0.7 and
    ' ends at -0.2.
    If m_PartOffset.X < -0.5 OrElse m_PartOffset.X > 0.5 OrElse m_PartOffset.Y < -0.5 OrElse m_PartOffset.Y > 0.5 Then
      ' This moves the part to 1/5 of the view from the centre, on the side it was on. Example:
      ' m_PartOffset.X=0.9 becomes 0.2 after a shift of -0.7 view widths.
      Dim shift = New WSPoint(New Point(IIf(m_PartOffset.X > 0, -(m_PartOffset.X - 1 / 5) / Zoom * m_Parent.ViewModel.Content.Width, -(m_PartOffset.X + 1 / 5) / Zoom * m_Parent.ViewModel.Content.Width),
                              IIf(m_PartOffset.Y > 0, -(m_PartOffset.Y - 1 / 5) / Zoom * m_Parent.ViewModel.Content.Height, -(m_PartOffset.Y + 1 / 5) / Zoom * m_Parent.ViewModel.Content.Height)))
      'Snapping to SnapSize
      shift.X = CInt(shift.X / SnapSize) * SnapSize
      ' The shift is rounded to whole SnapSize steps so the moved objects stay on the grid. It is
      ' in WSPoint units here, so cCoordFactor is not applied.
      shift.Y = CInt(shift.Y / SnapSize) * SnapSize

      For Each item In wsc.Page.Children.OfType(Of ISelectable)
        item.Move(shift)
      Next
      Dim PageType = wsc.Page.Type
      wsc.Page.Type = Teldatra.CadLib.WSDataObject.PageType.Normal
      wsc.Render()
      wsc.Page.Type = PageType
      ' The offset is reset because the objects moved. The caller's second call measures the new
      ' one.
      m_PartOffset = New Point(0, 0)
      Dim p1 = m_Parent.PointToScreen(New Point(m_Parent.ActualWidth * (0.5), m_Parent.ActualHeight * (0.5)))
      Native.SetCursorPos(p1.X, p1.Y)
      Return False
    End If

    Dim p = m_Parent.PointToScreen(New Point(m_Parent.ActualWidth * (0.5 + m_PartOffset.X), m_Parent.ActualHeight * (0.5 + m_PartOffset.Y)))
    Native.SetCursorPos(p.X, p.Y)
    Return True
  End Function

  ''' <summary>
  ''' Returns whether the PLC database changed, which makes Submit save. With no project, nothing is
  ''' linked.
  ''' </summary>
  Private Function ConnectPLCParts(Page As Teldatra.CadLib.WSPage, ClearPLCData As Boolean) As Boolean
    If m_Parent.Project Is Nothing Then Return False
    ' The copy takes the board page's Id, so the page and part ids written below refer to the
    ' target page.
    Page.Id = m_Parent.ViewModel.Page.Id
    Dim ModifiedPLC As Boolean = False

    Dim AOKRange = m_Parent.ViewModel.Page.GetAOKRanges
    Dim PLCData = Page.GetPLCData
    If PLCData IsNot Nothing AndAlso PLCData.Count > 0 Then
      Try
        Dim PageList = New List(Of WSPage) From {Page}
        Dim PLCDB = m_Parent.Project.DrawingSource.GetPLCDatabase
        Dim FreeDP = PLCDB.GetFreeDataPoints
        Dim dlg = New MultiPage.PLCConnector()
        ' A non-Nothing result holds the data points chosen in the dialog. Nothing leaves the
        ' database unchanged.
        Dim NewDP = dlg.ShowDialog(PageList, FreeDP, AOKRange)
        If NewDP IsNot Nothing Then
          PLCDB.UpdateDataPoints(NewDP)
          ModifiedPLC = True
        End If
        PLCDB.Close()
        If ModifiedPLC Then PLCEditor.Update()
      Catch ex As Exception
        ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
      End Try
    End If

    Dim MainPart = Page.GetMainPart
    If MainPart IsNot Nothing Then
      Try
        Dim _Data = WSPageExtension.GetPLCData(Nothing, MainPart)
        If _Data Is Nothing Then
          ' A main part with no PLC data is set to Forced and returned early, skipping the
          ' database.
          MainPart.Mode = PartMode.Forced
          Return ModifiedPLC
        End If
        If ClearPLCData Then
          For Each d In _Data
            d.Value = String.Empty
            d.Symbol = String.Empty
          Next
        End If

        Dim PLCDB = m_Parent.Project.DrawingSource.GetPLCDatabase
        ' Free main parts match by name with one leading "!" ignored, so "!Pump" matches "Pump".
        Dim MParts = PLCDB.GetFreeMainParts.Where(Function(x) IIf(x.Name.StartsWith("!"), x.Name.Substring(1), x.Name) = _Data.First.Part.Name.Value).ToList
        If MParts.Count > 0 Then
          Dim SelectDlg = New Selector(Of PLCMainPart)
          Dim SelectedMainPart As PLCMainPart = Nothing
          ' If the user picks a main part, the part takes its Id and the data is written to it. If
          ' the user cancels, the data is written to the database as new.
          If SelectDlg.ShowDialog("Hauptelement auswählen", MParts, SelectedMainPart, "Id", SelectorBase.UserInputOptions.WindowTopMost) Then
            _Data.First.Part.Id.SetIdByPosition(SelectedMainPart.Id, DirectCast(_Data.First.Part, WSDataObject).Position, AOKRange)
            PLCDB.WritePLCDataToPart(SelectedMainPart.Id, _Data)
          Else
            PLCDB.WritePLCDataToDB(_Data, AOKRange)
          End If
        Else
          PLCDB.WritePLCDataToDB(_Data, AOKRange)
        End If
        PLCDB.ConnectMainPart(_Data.First.Part.Id.FullId(AOKRange).ToString, Page.Id.GetPageId, 2)
        ModifiedPLC = True
        PLCDB.Close()
      Catch ex As Exception
        ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        ' On a database error, the main part is taken out of the copy so it is never inserted.
        Page.Children.Remove(MainPart)
      End Try
    End If
    Return ModifiedPLC
  End Function

  Public Overrides Function Cancel() As Boolean
    CloseOverlay()
    Return True
  End Function

  Public Sub Move(Point As WSPoint)
    Dim Rect = wsc.MouseRect
    m_Zoom = Math.Max(Rect.Width / ActualWidth, Rect.Height / ActualHeight)
    ' Pixels per WSPoint unit as a fraction of the layer size. Example: 2 px per unit on a 400 px
    ' wide layer makes Point.X = 10 add 0.05 to m_Trans.X.
    Dim w = cCoordFactor / m_Zoom / Width
    Dim h = cCoordFactor / m_Zoom / Height
    m_Trans.X += w * Point.X
    m_Trans.Y += h * Point.Y
  End Sub

End Class
