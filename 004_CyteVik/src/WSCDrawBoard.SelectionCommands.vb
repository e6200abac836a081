' Command handlers for a drawing canvas that act on its view model's selection: rearranging parts
' from the clipboard into rows, selecting by ranges or relations, inserting macros and pages,
' copying, cutting, deleting, moving the coordinate origin, toggling grid, snap and auto-connect,
' entering part editing and assigning articles through selector dialogs. Handlers read the
' selection from m_VM.LastSelection or GetSelection, write it back through SetSelection and
' refresh through SetSettings, RedrawHighlights or Render. Cut and Delete record an undo point on
' m_MemCopy before the page changes. Clipboard data passes through CyteVik.Clip as arrays made by
' WSPage.ToArray and read back with FromArray.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Partial Public Class WSCDrawBoard
    Inherits Canvas
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Holds the point computed by Me_SetZero; each new value is built from the current X/Y
    ''' together with the previous m_Zero, so successive calls build on one another.
    ''' </summary>
    Private m_Zero As WSPoint


#Region "Commands"
    ''' <summary>
    ''' In Mark mode with parts selected, the selection is cut first so the clipboard holds it. The
    ''' clipboard page's parts are then laid out in rows and inserted as a new page.
    ''' </summary>
    Private Sub Me_ReArrange(sender As Object, e As ExecutedRoutedEventArgs)
        If Me.m_MouseMode = MouseTool.Mark AndAlso m_VM.LastSelection.OfType(Of WSPart).Any Then Me_Cut(sender, e)
        Dim RePage = CyteVik.Clip.ReadClipboard.FromArray
        If RePage IsNot Nothing Then
            ' Parts are grouped by half their height, rounded by CInt with banker's rounding:
            ' heights 41 and 40 both give 20, while 43 gives 22. Groups keep the order in which
            ' their first part appears.
            Dim GroupRows = RePage.Children.OfType(Of WSPart)().GroupBy(Function(x) CInt(x.Size.Y / 2))
            Dim LastPosition As New WSPoint(100S, 5S)
            Dim RowHeight As Short = 20S
            For Each Row In GroupRows
                ' The row step is rounded to tens from the previous height plus 30. The initial 20
                ' gives 50, so the first row sits at Y 55; a height of 45 gives 7.5, rounded to 8,
                ' giving 80; a height of 35 gives 6.5, rounded to 6, giving 60.
                LastPosition.Y += CShort(CInt((RowHeight + 30) / 10) * 10)
                LastPosition.X = 105
                ' Within a row, parts keep the order given by their previous position's ToLinear
                ' value.
                For Each Part In Row.OrderBy(Function(x) x.Position.ToLinear)
                    RowHeight = Part.Size.Y
                    Part.Position = LastPosition
                    LastPosition.X += Part.Size.X
                    ' The width check follows placement, so the part that crosses MaxWidth stays
                    ' on the current line and only the following part moves to a new line.
                    If LastPosition.X > MaxWidth Then
                        LastPosition.X = 105
                        LastPosition.Y += CShort(CInt((RowHeight + 30) / 10) * 10)
                    End If
                Next
            Next
            ' Insert receives a page rebuilt from the array form of the rearranged page.
            RePage = RePage.ToArray.FromArray
            Insert(RePage, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Selection depends on the parameter and the current selection; the final fallback selects
    ''' everything the selection source provides whenever no branch returned or the source is not a
    ''' page.
    ''' </summary>
    Private Sub Me_SelectAll(sender As Object, e As ExecutedRoutedEventArgs)
        If Me.MouseMode = MouseTool.Mark Then
            If TypeOf (m_VM.SelectionSource) Is WSPage Then
                Dim AOK = m_VM.Page.GetAOKRanges
                ' With an IdData parameter the selection becomes every page part whose position
                ' lies in any AOK range.
                If TypeOf (e.Parameter) Is IdData Then
                    ' A part is taken when its position lies in the rectangle of an AOK range.
                    m_VM.SetSelection(m_VM.Page.Children.OfType(Of WSPart).Where(Function(Item) AOK.Any(Function(Range) Item.Position.IsInRange(Range.Point1, Range.Point2))))
                    SetSettings()
                    Return
                Else
                    Dim CurrentSelection = m_VM.GetSelection
                    Dim SelectedPart = CurrentSelection.OfType(Of WSPart).FirstOrDefault
                    If SelectedPart IsNot Nothing Then
                        ' On symbol pages the first selected part's children are matched by
                        ' reference against the page's parts.
                        If m_VM.Page.Type = PageType.Symbol Then
                            Dim PartChildren = SelectedPart.Children.ToArray
                            m_VM.SetSelection(m_VM.Page.Children.OfType(Of WSPart).Where(Function(Item) PartChildren.Any(Function(Part) Part Is Item)))
                            SetSettings()
                            Return
                        Else
                            ' The text before the first '+' of the selected part's full id sets an
                            ' upper bound. For example, "12+X" keeps the parts in AOK ranges whose
                            ' id value is at most that of "12".
                            Dim AOKValue As String = SelectedPart.Id.FullId(m_VM.Page).ToString
                            m_VM.SetSelection(m_VM.Page.Children.OfType(Of WSPart).Where(Function(Item) AOK.Any(Function(Range) Item.Position.IsInRange(Range.Point1, Range.Point2)) AndAlso Item.Id.GetIntValue <= AOKValue.Split("+"c).First.GetIntValue))
                            SetSettings()
                            Return
                        End If
                    Else
                        ' For selected wire texts, every wire and text sharing each text's value
                        ' is gathered; grouping by the item itself removes duplicates before
                        ' selecting.
                        Dim SelectedWireText = CurrentSelection.OfType(Of WSWireText).ToList
                        If SelectedWireText.Any Then
                            Dim WireAndTextList As New List(Of ISelectable)
                            For Each WireText In SelectedWireText
                                WireAndTextList.AddRange(m_VM.Page.GetWireAndWireText(WireText.Value))
                            Next
                            m_VM.SetSelection(WireAndTextList.GroupBy(Function(x) x).Select(Function(y) y.First))
                            SetSettings()
                            Return
                        End If
                    End If
                End If
            End If
            m_VM.SetSelection(m_VM.SelectionSource.GetSelectionSource)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the selection with everything inside a fixed rectangle, bypassing keys, then
    ''' redraws the highlights.
    ''' </summary>
    Private Sub Me_SelectAllNoFrame(sender As Object, e As ExecutedRoutedEventArgs)
        If Me.MouseMode = MouseTool.Mark Then
            m_VM.ClearSelectionRect()
            m_VM.GetSelectionIgnoreKeys(New WSPoint(10S, 42S), New WSPoint(1150S, 738S))
            m_VM.RedrawHighlights()

        End If
    End Sub

    ''' <summary>
    ''' A macro parameter builds its page; if a script tag exists for the macro name, the compiled
    ''' object runs on that page before insertion. A page parameter is inserted as given, and any
    ''' other type does nothing. Errors are reported in a dialog rather than propagated.
    ''' </summary>
    Private Sub Me_Insert(sender As Object, e As ExecutedRoutedEventArgs)
        If e.Parameter IsNot Nothing Then
            Try
                Dim NewPage As WSPage
                If TypeOf (e.Parameter) Is MultiPage.DBMacro Then
                    Dim Macro = CType(e.Parameter, MultiPage.DBMacro)
                    NewPage = Macro.CreateMacro.Page
                    Dim ScriptMacro = Compiler.GetScriptTag(Macro.Name)
                    If ScriptMacro IsNot Nothing Then
                        Dim Result = m_Compiler.CreateObject(ScriptMacro)
                        NewPage.Execute(Result)
                    End If

                ElseIf TypeOf (e.Parameter) Is WSPage Then
                    NewPage = CType(e.Parameter, WSPage)
                Else
                    Return
                End If
                Insert(NewPage, Nothing)
            Catch ex As Exception
                ErrorMsg.Show(ex, "Beim Ausführen des Befehls ist ein Fehler aufgetreten")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' From a page source, all selected data objects are serialized. From any other source, only
    ''' splittable items other than symbol and pin texts are kept, each replaced by its main part.
    ''' </summary>
    Private Sub Me_Copy(sender As Object, e As ExecutedRoutedEventArgs)
        Dim SelectedItems = m_VM.LastSelection.OfType(Of WSDataObject)()
        If SelectedItems.Any Then
            Dim CopyPage As WSPage = WSPage.CreateNew(m_VM.Page)
            If TypeOf m_VM.SelectionSource Is WSPage Then
                CyteVik.Clip.WriteClipboard(CopyPage.ToArray(SelectedItems))
            Else
                CyteVik.Clip.WriteClipboard(CopyPage.ToArray((From Item In m_VM.LastSelection Where TypeOf (Item) Is WSDataObject.ISplitable _
                                                      AndAlso TypeOf (Item) IsNot WSSymbolIdText _
                                                      AndAlso TypeOf (Item) IsNot WSSymbolNameText _
                                                      AndAlso TypeOf (Item) IsNot WSPinNameText _
                                                      AndAlso TypeOf (Item) IsNot WSPinNrText
                                                       Select DirectCast(Item, WSDataObject.ISplitable).ToMainPart)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The undo point is taken before anything is removed so that undo restores the selection. The
    ''' clipboard is filled the same way as in Copy.
    ''' </summary>
    Private Sub Me_Cut(sender As Object, e As ExecutedRoutedEventArgs)
        If Me.m_MouseMode = MouseTool.Mark Then
            Dim SelectedItems = m_VM.LastSelection.OfType(Of WSDataObject)()
            If SelectedItems.Any Then
                m_MemCopy.AddUndoPoint(m_VM.Page)
                Dim CopyPage As WSPage = WSPage.CreateNew(m_VM.Page)
                If TypeOf m_VM.SelectionSource Is WSPage Then
                    CopyPage.Children.AddRange(SelectedItems)
                Else
                    CopyPage.Children.AddRange((From Item In m_VM.LastSelection Where TypeOf (Item) Is WSDataObject.ISplitable _
                                             AndAlso TypeOf (Item) IsNot WSSymbolIdText _
                                             AndAlso TypeOf (Item) IsNot WSSymbolNameText _
                                             AndAlso TypeOf (Item) IsNot WSPinNameText _
                                             AndAlso TypeOf (Item) IsNot WSPinNrText
                                              Select DirectCast(Item, WSDataObject.ISplitable).ToMainPart))
                End If
                CyteVik.Clip.WriteClipboard(CopyPage.ToArray)
                ' Delete receives the selected objects themselves, even when the clipboard got
                ' their main parts instead.
                Delete(SelectedItems)
                ' The selection rectangle survives only when KeepSelection is set.
                If m_VM.KeepSelection = False Then m_VM.ClearSelectionRect()
            End If
        End If
    End Sub

    Private Sub Me_Delete(sender As Object, e As ExecutedRoutedEventArgs)
        If Me.m_MouseMode = MouseTool.Mark Then
            m_MemCopy.AddUndoPoint(m_VM.Page)
            ' Pin name and number texts are skipped. Every other selected item must be a
            ' WSDataObject, or DirectCast throws when Delete enumerates the query.
            Dim SelectedItems = From Item In m_VM.LastSelection Where TypeOf (Item) IsNot WSPinNameText AndAlso TypeOf (Item) IsNot WSPinNrText _
                                Select DirectCast(Item, WSDataObject)
            Delete(SelectedItems)
            If m_VM.KeepSelection = False Then m_VM.ClearSelectionRect()
        End If
    End Sub

    Private Sub Me_SetZero(sender As Object, e As ExecutedRoutedEventArgs)
        m_Zero = New WSPoint(CShort(m_X), CShort(m_Y)).Absolute(m_Zero)
        ' X and Y are reset and announced so that bound displays show the new origin as 0,0.
        m_X = 0
        m_Y = 0
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("X"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Y"))
    End Sub

    Private Sub Me_ToggleGrid(sender As Object, e As ExecutedRoutedEventArgs)
        Me.ShowGrid = Not ShowGrid
    End Sub

    Private Sub Me_ToggleSnapSize(sender As Object, e As ExecutedRoutedEventArgs)
        ' Any snap size other than 10 switches to 10; only 10 switches to 1.
        If Me.SnapSize = 10 Then
            Me.SnapSize = 1
        Else
            Me.SnapSize = 10
        End If
    End Sub

    Private Sub Me_ToggleAutoConnect(sender As Object, e As ExecutedRoutedEventArgs)
        Me.AutoConnect = Not Me.AutoConnect
    End Sub

    ''' <summary>
    ''' Acts as a toggle: it leaves edit mode if a part is being edited. Otherwise it enters edit
    ''' mode only when exactly one WSPart is selected, showing the edit overlay and announcing
    ''' IsEditing.
    ''' </summary>
    Private Sub Me_Edit(sender As Object, e As ExecutedRoutedEventArgs)
        If m_VM.EditingSource IsNot Nothing Then
            m_VM.EditingSource = Nothing
            m_VM.Render()
            m_PartEditImage.Visibility = Visibility.Collapsed
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
        Else
            Dim SelectedObjects = m_VM.LastSelection
            If SelectedObjects.Count = 1 AndAlso TypeOf (SelectedObjects(0)) Is WSPart Then
                Dim NewPart As WSPart = CType(SelectedObjects(0), WSPart)
                m_VM.EditingSource = NewPart
                m_VM.Render()
                m_PartEditImage.Visibility = Visibility.Visible
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEditing)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The property dialog is modal and owned by the window; the canvas re-renders after it closes,
    ''' whether or not anything changed.
    ''' </summary>
    Private Sub Me_PropertyEdit(sender As Object, e As ExecutedRoutedEventArgs)
        Dim ApplyList = m_VM.LastSelection
        If ApplyList.Any Then
            Dim PropWindow = New PropertyEditor(Window.GetWindow(Me))
            PropWindow.ShowDialog(ApplyList)
            m_VM.Render()
        End If
    End Sub

    ''' <summary>
    ''' A hyperlink whose data context is a part limits the change to that part and closes the
    ''' popup; otherwise all selected parts are used. The first part's VAT and article values seed
    ''' the dialogs.
    ''' </summary>
    Private Sub Me_SetArticle(sender As Object, e As ExecutedRoutedEventArgs)
        Dim ApplyList As IEnumerable(Of WSPart)
        If TypeOf e.Source Is Documents.Hyperlink AndAlso TypeOf CType(e.Source, Documents.Hyperlink).DataContext Is WSPart Then
            ApplyList = {CType(CType(e.Source, Documents.Hyperlink).DataContext, WSPart)}.ToList
            m_Popup.IsOpen = False
        Else
            ApplyList = m_VM.LastSelection.OfType(Of WSPart)()
        End If
        If ApplyList.Any Then
            Dim MwstParameter = ApplyList.First.GetTextParameter(WSDataObject.TextParameters.ValueAddedTax)
            Dim OldMwst As String = String.Empty
            If MwstParameter IsNot Nothing Then OldMwst = MwstParameter.Value
            Dim ArticleParameter = ApplyList.First.GetTextParameter(WSDataObject.TextParameters.Article)
            Dim OldArticle As String = String.Empty
            If ArticleParameter IsNot Nothing Then OldArticle = ArticleParameter.Value
            If ApplyList.First.Mode = WSDataObject.PartMode.Contact Then
                ' The first part alone decides this branch.
                Dim ContactName As String = ApplyList.First.Id.Value
                Dim Selector As New CableSelector(Window.GetWindow(Me))
                ' The count passed to the cable dialog is the number of page parts whose full id
                ' equals the first part's id value.
                Dim ApplyCounts = From Part In m_VM.Page.Children.OfType(Of WSPart)() Where Part.Id.FullId(m_VM.Page).ToString = ContactName
                Dim NewArticle = Selector.ShowDialog(ApplyCounts.Count, OldArticle)
                If NewArticle IsNot Nothing Then
                    ' Each distinct contact id among the chosen parts is handled once, and every
                    ' page part sharing its full id gets the new article.
                    For Each Part In From Item In ApplyList Where Item.Mode = WSDataObject.PartMode.Contact Group By Value = Item.Id.Value Into Group Select Group.First()
                        Dim UpdateParts = From Item In m_VM.Page.Children.OfType(Of WSPart)() Where Item.Id.FullId(m_VM.Page).ToString = Part.Id.FullId(m_VM.Page).ToString
                        For Each UpdatePart In UpdateParts
                            UpdatePart.UpdateFromRow(NewArticle)
                        Next
                    Next
                    m_VM.Render()
                    ' The property toolbox, when present, is refreshed to show the updated values.
                    If m_PartProperties IsNot Nothing Then m_PartProperties.UpdateToolBox(m_VM.LastSelection)
                End If
            Else
                ' The search text is the last '-' segment of the first part's id with its digits
                ' removed; for example, "K1-Q12" becomes "Q".
                Dim ArticleName As String = ApplyList.First.Id.Value.Split("-"c).Last
                ArticleName = Text.RegularExpressions.Regex.Replace(ArticleName, "[\d]", "")
                Dim NewArticle = New ArticleSelector(Window.GetWindow(Me)) With {
                    .CoilOnly = ApplyList.First.Mode = WSDataObject.PartMode.Coil
                }.ShowDialog(ArticleName, OldMwst, OldArticle)
                ' A null result means the dialog was cancelled, and nothing changes.
                If NewArticle IsNot Nothing Then
                    For Each Part In ApplyList
                        Part.UpdateFromRow(NewArticle)
                    Next
                    m_VM.Render()
                    If m_PartProperties IsNot Nothing Then m_PartProperties.UpdateToolBox(m_VM.LastSelection)
                End If
            End If
        End If
    End Sub
#End Region

End Class
