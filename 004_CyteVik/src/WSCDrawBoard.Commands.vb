' Registers the board's command bindings and implements the handlers that act on the page the view
' model shows. AddBindings maps each command to a Me_ handler through Bind, and some commands
' share one CanExecute check. Handlers that change the page take one undo point through m_MemCopy
' first, change m_VM.Page, then call m_VM.Render. The cross-reference handlers gather wire texts
' from one or more pages and write reference texts onto the board's own page. Renaming renumbers
' ids in two passes, can redraw the references afterwards and raises TargetChanged.
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The board's command bindings and the handlers of the DrawboardCommands that had none.
''' </summary>
Partial Public Class WSCDrawBoard
    Inherits Canvas

    ''' <summary>
    ''' When no CanExecute handler is given, WPF treats the command as executable whenever this
    ''' binding handles it.
    ''' </summary>
    Private Sub Bind(ByVal Command As ICommand, ByVal Executed As ExecutedRoutedEventHandler, Optional ByVal CanExecute As CanExecuteRoutedEventHandler = Nothing)
        If CanExecute Is Nothing Then
            CommandBindings.Add(New CommandBinding(Command, Executed))
        Else
            CommandBindings.Add(New CommandBinding(Command, Executed, CanExecute))
        End If
    End Sub

    ''' <summary>
    ''' Each call adds a new set of bindings, so this runs once, from the constructor. Copy, Cut,
    ''' Delete, Rotate, RotateCW, FlipX and FlipY share Me_CanExecuteCopy, so they are enabled and
    ''' disabled together.
    ''' </summary>
    Private Sub AddBindings()
        Bind(ApplicationCommands.Copy, AddressOf Me_Copy, AddressOf Me_CanExecuteCopy)
        Bind(ApplicationCommands.Cut, AddressOf Me_Cut, AddressOf Me_CanExecuteCopy)
        Bind(ApplicationCommands.Delete, AddressOf Me_Delete, AddressOf Me_CanExecuteCopy)
        Bind(ApplicationCommands.Paste, AddressOf Me_Paste)
        Bind(ApplicationCommands.SelectAll, AddressOf Me_SelectAll)
        Bind(ApplicationCommands.Undo, AddressOf Me_Undo, AddressOf Me_CanExecuteUndo)
        Bind(ApplicationCommands.Redo, AddressOf Me_Redo, AddressOf Me_CanExecuteRedo)

        ' Both the application Paste and the drawboard Paste run the same handler.
        Bind(DrawboardCommands.Paste, AddressOf Me_Paste)
        Bind(DrawboardCommands.Insert, AddressOf Me_Insert)
        Bind(DrawboardCommands.SetZero, AddressOf Me_SetZero)
        Bind(DrawboardCommands.ToggleGrid, AddressOf Me_ToggleGrid)
        Bind(DrawboardCommands.ToggleSnapSize, AddressOf Me_ToggleSnapSize)
        Bind(DrawboardCommands.ToggleAutoConnect, AddressOf Me_ToggleAutoConnect)
        Bind(DrawboardCommands.ToggleSmartScreen, AddressOf Me_ToggleSmartScreen)
        Bind(DrawboardCommands.Edit, AddressOf Me_Edit, AddressOf Me_CanExecuteEdit)
        Bind(DrawboardCommands.PropertyEdit, AddressOf Me_PropertyEdit, AddressOf Me_CanExecutePropertyEdit)
        Bind(DrawboardCommands.SetArticle, AddressOf Me_SetArticle, AddressOf Me_CanExecuteSetArticle)
        Bind(DrawboardCommands.SetArticlePopup, AddressOf Me_SetArticlePopup)
        Bind(DrawboardCommands.SelectAllNoFrame, AddressOf Me_SelectAllNoFrame)
        Bind(DrawboardCommands.DrawWireTargets, AddressOf Me_DrawWireTargets)
        Bind(DrawboardCommands.DrawAllTargets, AddressOf Me_DrawAllTargets, AddressOf Me_HasProject)
        Bind(DrawboardCommands.NewWireText, AddressOf Me_NewWireText)
        Bind(DrawboardCommands.SelectUnconnected, AddressOf Me_SelectUnconnected)
        Bind(DrawboardCommands.RemoveFromDB, AddressOf Me_RemoveFromDB, AddressOf Me_HasProjectAndDB)
        Bind(DrawboardCommands.RenameStandardIds, AddressOf Me_RenameStandardIds)
        Bind(DrawboardCommands.RenameStandardAndPLCIds, AddressOf Me_RenameStandardAndPLCIds)
        Bind(DrawboardCommands.RenameAllIds, AddressOf Me_RenameAllIds)
        Bind(DrawboardCommands.RenameCableIds, AddressOf Me_RenameCableIds)
        Bind(DrawboardCommands.NumberTerminals, AddressOf Me_NumberTerminals)
        Bind(DrawboardCommands.ZoomOut, AddressOf Me_ZoomOut)
        Bind(DrawboardCommands.Bigger, AddressOf Me_Bigger)
        Bind(DrawboardCommands.Smaller, AddressOf Me_Smaller)
        Bind(DrawboardCommands.Compress, AddressOf Me_Compress)
        Bind(DrawboardCommands.OpenNewWindow, AddressOf Me_OpenNewWindow, AddressOf Me_CanExecuteOpenNewWindow)
        Bind(DrawboardCommands.ReArrange, AddressOf Me_ReArrange, AddressOf Me_IsMechanical)
        Bind(DrawboardCommands.ChangeContact, AddressOf Me_ChangeContact, AddressOf Me_Has2PinContacts)
        Bind(DrawboardCommands.AddFunText, AddressOf Me_AddFunText, AddressOf Me_CanExecuteAddFunText)
        Bind(DrawboardCommands.LoadPart, AddressOf Me_LoadPart)
        Bind(DrawboardCommands.AddUndoPoint, AddressOf Me_AddUndoPoint)
        Bind(DrawboardCommands.ShowToolBox, AddressOf Me_ShowToolBox)
        Bind(DrawboardCommands.ShowPageProperties, AddressOf Me_ShowPageProperties)
        Bind(DrawboardCommands.Rotate, AddressOf Me_Rotate, AddressOf Me_CanExecuteCopy)
        Bind(DrawboardCommands.RotateCW, AddressOf Me_RotateCW, AddressOf Me_CanExecuteCopy)
        Bind(DrawboardCommands.FlipX, AddressOf Me_FlipX, AddressOf Me_CanExecuteCopy)
        Bind(DrawboardCommands.FlipY, AddressOf Me_FlipY, AddressOf Me_CanExecuteCopy)
        Bind(DrawboardCommands.NewText, AddressOf Me_NewText)
        Bind(DrawboardCommands.ChangeCoordinateUnit, AddressOf Me_ChangeCoordinateUnit)
        Bind(DrawboardCommands.SelectDoubles, AddressOf Me_SelectDoubles)
        Bind(DrawboardCommands.Combine, AddressOf Me_Combine, AddressOf Me_IsPageEditAndCopy)
        Bind(DrawboardCommands.Explode, AddressOf Me_Explode, AddressOf Me_CanExecuteEdit)
        Bind(DrawboardCommands.RedrawInvisible, AddressOf Me_RedrawInvisible)
    End Sub

#Region "Handlers"
    ''' <summary>
    ''' The article link of the hover popup: sets the article of the part it shows.
    ''' </summary>
    Private Sub Me_SetArticlePopup(sender As Object, e As ExecutedRoutedEventArgs)
        ' The popup's DataContext is the part under the mouse; without a part nothing happens.
        Dim Part As WSPart = TryCast(m_Popup.DataContext, WSPart)
        If Part Is Nothing Then Exit Sub
        ' The popup is closed and the part selected before SetArticle runs, so the command, routed
        ' to this board, works on that one part.
        ClosePopup()
        [Select]({Part})
        DrawboardCommands.SetArticle.Execute(Nothing, Me)
    End Sub

    ''' <summary>
    ''' Cross-references of this page: beside every wire text whose value stands again elsewhere,
    ''' a reference text names where (its last word is the target's page address).
    ''' </summary>
    Private Sub Me_DrawWireTargets(sender As Object, e As ExecutedRoutedEventArgs)
        ' Only the board's own page is searched, so a match must be a second wire text on that
        ' page.
        If m_VM.Page Is Nothing Then Exit Sub
        DrawTargets(New List(Of WSPage) From {m_VM.Page})
    End Sub

    ''' <summary>
    ''' Cross-references over all pages of the current file group.
    ''' </summary>
    Private Sub Me_DrawAllTargets(sender As Object, e As ExecutedRoutedEventArgs)
        ' The project is needed for its DrawingSource. The board's page goes first in the list,
        ' because DrawTargets writes onto the first page.
        If m_VM.Page Is Nothing OrElse Project Is Nothing Then Exit Sub
        Dim Pages As New List(Of WSPage) From {m_VM.Page}
        Try
            ' The enumerator is opened on the page name without its extension, which gives the
            ' pages of the same file group.
            Dim Enumerator As PageEnumerator = Project.DrawingSource.GetPageEnumerator(IO.Path.GetFileNameWithoutExtension(m_VM.Page.Name))
            If Enumerator.MoveFirst Then
                Do
                    Dim Page As WSPage = Enumerator.GetCurrentPage
                    ' The board's page is already in the list, so the enumerated page with the
                    ' same page id is skipped rather than added a second time.
                    If Page IsNot Nothing AndAlso Page.Id.GetPageId <> m_VM.Page.Id.GetPageId Then Pages.Add(Page)
                Loop While Enumerator.MoveNext
            End If
        Catch ex As Exception
            ' A read error shows a message, and the references are still drawn with the pages
            ' gathered up to that point, at least the board's page.
            ErrorMsg.Show(ex, "Die Seiten konnten nicht gelesen werden")
        End Try
        DrawTargets(Pages)
    End Sub

    ''' <summary>
    ''' The first page of Pages is the board's page and gets the reference texts.
    ''' </summary>
    Private Sub DrawTargets(ByVal Pages As List(Of WSPage))
        ' One undo point covers both removing the old references and adding the new ones.
        m_MemCopy.AddUndoPoint(m_VM.Page)
        Dim Page As WSPage = Pages.First
        ' References sit at the wire text's position shifted by this offset, 8 units in Y. Finding
        ' old references and placing new ones both use it, so the two must stay equal.
        Dim Offset As New WSPoint(0S, 8S)
        ' Every wire text of every page is listed together with its page id and its own position.
        ' The board's page is included, so a match can come from that page too.
        Dim Targets = Pages.SelectMany(Function(p) p.Children.OfType(Of WSWireText).Select(Function(t) New With {.Text = t, .Uri = TargetUri(p, t)})).ToList
        ' Reference texts written here before are replaced.
        For Each Old In Page.Children.OfType(Of WSText).Where(Function(t) t.Id = TextParameters.Ref AndAlso Not TypeOf t Is WSWireText AndAlso
                            Page.Children.OfType(Of WSWireText).Any(Function(w) w.Position.Absolute(Offset) = t.Position)).ToList
            ' The list was copied with ToList, so removing children here does not change the
            ' sequence being walked.
            Page.Children.Remove(Old)
        Next
        ' The wire texts are copied to a list first because reference texts are added to the same
        ' Children inside the loop.
        For Each WireText In Page.Children.OfType(Of WSWireText).ToList
            Dim Source As WSWireText = WireText
            ' The first other wire text with the same non-empty value wins. The board's page comes
            ' first, so a match on it takes precedence over matches on other pages.
            Dim Other = Targets.FirstOrDefault(Function(x) x.Text IsNot Source AndAlso x.Text.Value = Source.Value AndAlso Source.Value.Length > 0)
            If Other Is Nothing Then Continue For
            ' The reference copies the source's font size and is blue, so it stands out from the
            ' wire text it belongs to.
            Dim Reference As New WSText With {.Id = TextParameters.Ref, .Value = Other.Uri.GetExtension, .FontSize = Source.FontSize,
                                              .Position = Source.Position.Absolute(Offset), .Color = WSText.ColorType.Blue}
            Page.Children.Add(Reference)
        Next
        m_VM.Render()
    End Sub

    ''' <summary>
    ''' Combines the page's id with the text's position, so the target names both the page and the
    ''' point on it.
    ''' </summary>
    Private Shared Function TargetUri(ByVal Page As WSPage, ByVal Text As WSText) As PageUri
        Dim Uri As PageUri = Page.Id
        Uri.Point = Text.Position
        Return Uri
    End Function

    ''' <summary>
    ''' A new wire text (cross-reference label) at the mouse.
    ''' </summary>
    Private Sub Me_NewWireText(sender As Object, e As ExecutedRoutedEventArgs)
        ' The dialog is prefilled with the text entered last time.
        Dim Popup As New UserInputEx(Window.GetWindow(Me))
        Dim Result As String = ""
        If Popup.ShowDialog("Neuen Leitungsquerverweis eingeben", "Leitungsquerverweis:", Popup.LastText, Result, UserInput.UserInputOptions.Default) Then
            ' Cancelling or entering nothing creates no text.
            If String.IsNullOrEmpty(Result) Then Exit Sub
            ' The value is cut to 49 characters. The font size follows the toolbar text size, with
            ' a mixed value (-1) counted as 0: size 1 gives (1+1)*3 = 6, and -1 gives 3.
            Dim NewText As New WSWireText With {.Value = Result.Truncate(49), .FontSize = CByte((Math.Max(0, m_TextSize) + 1) * 3)}
            ' When the sender is a WSPoint, that point is used; otherwise the text goes under the
            ' mouse or at the view centre.
            NewText.Position = If(TypeOf sender Is WSPoint, CType(sender, WSPoint), GetTextInsertionPoint())
            ' The text is wrapped in a page of its own and handed to Insert, so the user places it
            ' with the paste overlay like any pasted content.
            Dim NewPage As WSPage = WSPage.CreateNew(m_VM.Page)
            NewPage.Children.Add(NewText)
            Insert(NewPage, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Selects the parts that have a pin no wire reaches.
    ''' </summary>
    Private Sub Me_SelectUnconnected(sender As Object, e As ExecutedRoutedEventArgs)
        ' Only works in Mark mode, because it replaces the selection.
        If m_VM.Page Is Nothing OrElse m_MouseMode <> MouseTool.Mark Then Exit Sub
        Dim Page As WSPage = m_VM.Page
        ' A part is selected when at least one pin's absolute position lies on no wire. A part
        ' without pins is never selected.
        [Select](Page.Children.OfType(Of WSPart).Where(Function(p) p.Pins.Any(Function(x) Not Page.IsOnAnyWire(x.AbsolutePosition))).Cast(Of ISelectable))
    End Sub

    ''' <summary>
    ''' Deletes the page's parts from the project's material list.
    ''' </summary>
    Private Sub Me_RemoveFromDB(sender As Object, e As ExecutedRoutedEventArgs)
        If m_VM.Page Is Nothing Then Exit Sub
        Try
            ' The page's AOK ranges turn each part id into its full id, the form in which it is
            ' stored.
            Dim AOK = m_VM.Page.GetAOKRanges
            ' Parts without an id are left out. The page itself is not changed, so no undo point
            ' is taken.
            SQL.DB.DeleteComponents(m_VM.Page.Children.OfType(Of WSPart).Where(Function(p) p.Id.Value.Length > 0).Select(Function(p) p.Id.FullId(AOK)).ToList)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub

    ''' <summary>
    ''' The four rename commands differ only in the Scope flags, combined with Or, and in whether
    ''' the cross-references are drawn again afterwards.
    ''' </summary>
    Private Sub Me_RenameStandardIds(sender As Object, e As ExecutedRoutedEventArgs)
        RenameIds(IdRenumbering.Scope.Standard, True)
    End Sub

    Private Sub Me_RenameStandardAndPLCIds(sender As Object, e As ExecutedRoutedEventArgs)
        RenameIds(IdRenumbering.Scope.Standard Or IdRenumbering.Scope.PLC, False)
    End Sub

    Private Sub Me_RenameAllIds(sender As Object, e As ExecutedRoutedEventArgs)
        RenameIds(IdRenumbering.Scope.Standard Or IdRenumbering.Scope.PLC Or IdRenumbering.Scope.Cable, True)
    End Sub

    Private Sub Me_RenameCableIds(sender As Object, e As ExecutedRoutedEventArgs)
        RenameIds(IdRenumbering.Scope.Cable, False)
    End Sub

    ''' <summary>
    ''' Numbers the ids of the chosen kinds anew per letter prefix in page order (see
    ''' IdRenumbering); contacts follow their coil, because ChangeId renames every unlocked part
    ''' with the old id. Optionally the cross-references are drawn again.
    ''' </summary>
    Private Sub RenameIds(ByVal Scope As IdRenumbering.Scope, ByVal WithTargets As Boolean)
        ' Renaming replaces ids on the page, so it runs only in Mark mode and with a page.
        If m_VM.Page Is Nothing OrElse m_MouseMode <> MouseTool.Mark Then Exit Sub
        ' When the user declines the warning, nothing happens and no undo point is taken.
        If Not RenameWarning(TryCast(Window.GetWindow(Me), CadEditor)) Then Exit Sub
        m_MemCopy.AddUndoPoint(m_VM.Page)
        ' Locked parts, parts without an id and parts outside the scope keep their ids. The rest
        ' are taken in page order by their linear position, and Renumber reads them in that order.
        Dim Parts = m_VM.Page.Children.OfType(Of WSPart).Where(Function(p) Not p.IsIdLocked AndAlso p.Id.Value.Length > 0 AndAlso IdRenumbering.InScope(Scope, p.Mode)) _
                                       .OrderBy(Function(p) p.Position.ToLinear).Select(Function(p) p.Id.Value)
        Dim Changes = IdRenumbering.Renumber(Parts)
        ' Two passes, so that a new id never meets an old one still waiting to be renamed.
        For Each Change In Changes
            ' Chr(1) marks an id as waiting. With A1→A2 and A2→A1, the first pass gives A1␁ and
            ' A2␁ and the second maps them to A2 and A1, so neither part is renamed onto the
            ' other's old id. This relies on no real id ending in Chr(1).
            m_VM.Page.ChangeId(Change.Key, Change.Key & Chr(1))
        Next
        For Each Change In Changes
            m_VM.Page.ChangeId(Change.Key & Chr(1), Change.Value)
        Next
        ' The references are drawn after the renaming, so they match the new ids.
        If WithTargets Then DrawTargets(New List(Of WSPage) From {m_VM.Page})
        m_VM.Render()
        ' Listeners learn that ids, and so the targets of references, have changed.
        RaiseEvent TargetChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Numbers the terminals of each strip (same id) 1, 2, 3 ... in page order, through the
    ''' number of their first pin.
    ''' </summary>
    Private Sub Me_NumberTerminals(sender As Object, e As ExecutedRoutedEventArgs)
        If m_VM.Page Is Nothing Then Exit Sub
        m_MemCopy.AddUndoPoint(m_VM.Page)
        Dim Page As WSPage = m_VM.Page
        ' Only terminal parts that have at least one pin are numbered, because the number is
        ' written into a pin.
        Dim Terminals = Page.Children.OfType(Of WSPart).Where(Function(p) p.Mode = PartMode.Terminal AndAlso p.Pins.Count > 0)
        ' Terminals without an id of their own are grouped under the id that GetIdFromLeftTerminal
        ' gives them, so they are numbered with that strip.
        For Each Strip In Terminals.GroupBy(Function(p) If(p.Id.Value.Length > 0, p.Id.Value, Page.GetIdFromLeftTerminal(p).ToString))
            ' The count starts again at 0 for each strip, so every strip begins at 1.
            Dim Index As Integer = 0
            For Each Terminal In Strip.OrderBy(Function(p) p.Position.ToLinear)
                Index += 1
                ' Only the first pin's number text changes; the other pins keep theirs.
                Terminal.Pins.First.GetNumberText.Value = Index.ToString
            Next
        Next
        m_VM.Render()
    End Sub
#End Region

End Class
