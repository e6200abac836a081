' Handles the drawing board's edit commands: loading a library part, undo and redo, rotating and
' flipping, new text, cycling the coordinate unit, selecting duplicates, combining and exploding
' parts, and redrawing invisible objects. Most handlers build a fresh WSPage with
' WSPage.CreateNew(m_VM.Page), fill it with new objects or with copies made by serializing and
' reopening, and then pass it to Insert or write it to the clipboard. The rotate and flip commands
' only arm a point-selection overlay; the transformation itself runs later in DoStyleAction, once
' the user picks a point. Shared state is m_VM (page and selection), the m_MemCopy undo store,
' m_MouseMode and m_Overlay.
Imports System.IO
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports System.Windows.Threading
Imports CyteVik.WSCDrawBoard
Imports System.Runtime.InteropServices
Imports printing = System.Drawing.Printing

Partial Public Class WSCDrawBoard
    Inherits Canvas
    Implements INotifyPropertyChanged

#Region "Fields"
    ''' <summary>
    ''' Current unit read by Me_ChangeCoordinateUnit; changes are made through the CoordinateUnit
    ''' property, not by writing this field.
    ''' </summary>
    Dim m_CoordinateUnit As CoordinateEnum

#End Region

#Region "Commands"
    Private Sub Me_LoadPart(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Shows the library picker; a cancelled dialog yields Nothing and the command does
        ' nothing.
        Dim Selector As New LibSelector(Window.GetWindow(Me))
        Dim Part As WSPart = Selector.ShowDialog
        If Part IsNot Nothing Then
            Dim Page As WSPage = WSPage.CreateNew(m_VM.Page)
            Dim PartSize As WSPoint = Part.Size
            Dim PageSize As WSPoint = Page.WSPageSize
            ' Centers the part on the page, rounded to a multiple of 10: a 1000 by 800 page and a
            ' 200 by 100 part give (800/20)*10 = 400 and (700/20)*10 = 350. CShort throws if the
            ' result falls outside the Short range.
            Dim OutsidePoint As New WSPoint(CShort(CInt((PageSize.X - PartSize.X) / 20) * 10), CShort(CInt((PageSize.Y - PartSize.Y) / 20) * 10))
            ' Passes the grid-aligned target together with the reference's remainder modulo 10 (a
            ' reference X of 123 contributes 3) to Relative before the move.
            Part.Move(OutsidePoint.Relative(New WSPoint(Part.Reference.X Mod 10, Part.Reference.Y Mod 10)))
            Page.Children.Add(Part)
            ' The new page is pushed to the clipboard before Insert receives it.
            CyteVik.Clip.PushClipboard(Page.ToArray)
            Insert(Page, Nothing)
        End If
    End Sub

    Private Sub Me_AddUndoPoint(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Stores a snapshot of the current page in m_MemCopy so that Me_Undo can return to it.
        m_MemCopy.AddUndoPoint(m_VM.Page)
    End Sub

    Private Sub Me_Undo(sender As Object, e As ExecutedRoutedEventArgs)
        ' Undo returns Nothing when there is nothing to restore, and the page then stays as it is.
        ' The editing source is cleared before the restored page is loaded.
        Dim Page As WSPage = m_MemCopy.Undo(m_VM.Page)
        If Page IsNot Nothing Then
            ClearEditingSource()
            m_VM.Load(Page)
        End If
    End Sub

    Private Sub Me_Redo(sender As Object, e As ExecutedRoutedEventArgs)
        ' Mirrors Me_Undo: Nothing from Redo leaves the page unchanged.
        Dim Page As WSPage = m_MemCopy.Redo(m_VM.Page)
        If Page IsNot Nothing Then
            ClearEditingSource()
            m_VM.Load(Page)
        End If
    End Sub

    Private Sub Me_ShowToolBox(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ShowPartProperties()
    End Sub

    Private Sub Me_ShowPageProperties(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ShowPageProperties()
    End Sub

    ''' <summary>
    ''' Returns True at once when AutoSave is on. Otherwise it asks a yes/no question, warning that
    ''' auto-numbering overwrites part identifiers across the whole plan, and returns True only for
    ''' Yes. A Nothing editor makes the Boolean result False.
    ''' </summary>
    Private Function RenameWarning(ByVal editor As CadEditor) As Boolean
        If editor Is Nothing Then Return Nothing
        If editor.AutoSave Then
            Return True
        Else
            Dim MsgBox As New MessageBox(editor)
            Return (MsgBox.ShowDialog("Autonummerierung wird Schaltplanweit gestartet", "Autonummerierung überschreibt Bauteile planweit mit neuen Betriebsmittelkennzeichen." + vbCrLf + "Wollen Sie fortfahren?" + vbCrLf + "(Durch Aktivierung von Autospeichern wird diese Warnung unterdrückt)", MessageBox.MessageBoxOptions.YesNo) = MessageBox.MessageBoxResult.Yes)
        End If
    End Function

    Private Sub Me_Rotate(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Acts only in Mark mode: it replaces any open overlay with a point picker, switches to
        ' SelectPoint and raises the MouseMode change. The picked point becomes the pivot passed
        ' to DoStyleAction.
        If m_MouseMode = MouseTool.Mark Then
            If m_Overlay IsNot Nothing Then
                Children.Remove(m_Overlay)
                m_Overlay = Nothing
            End If
            m_MouseMode = MouseTool.SelectPoint
            m_Overlay = New WSSelectPoint(Me, Sub(RotationPoint As WSPoint) DoStyleAction(RotationPoint, Sub(Obj As IChangeable, Point As WSPoint) Obj.Rotate(Point)))
            ShowOverlay()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MouseMode"))
        End If
    End Sub

    Private Sub Me_RotateCW(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If m_MouseMode = MouseTool.Mark Then
            If m_Overlay IsNot Nothing Then
                Children.Remove(m_Overlay)
                m_Overlay = Nothing
            End If
            m_MouseMode = MouseTool.SelectPoint
            ' Calls Rotate three times per object. If each call turns a quarter, three calls make
            ' one quarter turn in the opposite sense, which sets this handler apart from
            ' Me_Rotate.
            m_Overlay = New WSSelectPoint(Me, Sub(RotationPoint As WSPoint) DoStyleAction(RotationPoint, Sub(Obj As IChangeable, Point As WSPoint)
                                                                                                             Obj.Rotate(Point)
                                                                                                             Obj.Rotate(Point)
                                                                                                             Obj.Rotate(Point)
                                                                                                         End Sub))
            ShowOverlay()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MouseMode"))
        End If
    End Sub

    Private Sub Me_FlipX(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If m_MouseMode = MouseTool.Mark Then
            If m_Overlay IsNot Nothing Then
                Children.Remove(m_Overlay)
                m_Overlay = Nothing
            End If
            m_MouseMode = MouseTool.SelectPoint
            ' Same overlay pattern as Me_Rotate; the picked point is the mirror axis for FlipX.
            m_Overlay = New WSSelectPoint(Me, Sub(RotationPoint As WSPoint) DoStyleAction(RotationPoint, Sub(Obj As IChangeable, Point As WSPoint) Obj.FlipX(Point)))
            ShowOverlay()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MouseMode"))
        End If
    End Sub

    Private Sub Me_FlipY(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If m_MouseMode = MouseTool.Mark Then
            If m_Overlay IsNot Nothing Then
                Children.Remove(m_Overlay)
                m_Overlay = Nothing
            End If
            m_MouseMode = MouseTool.SelectPoint
            ' Same overlay pattern; the picked point is the mirror axis for FlipY.
            m_Overlay = New WSSelectPoint(Me, Sub(RotationPoint As WSPoint) DoStyleAction(RotationPoint, Sub(Obj As IChangeable, Point As WSPoint) Obj.FlipY(Point)))
            ShowOverlay()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MouseMode"))
        End If
    End Sub

    ''' <summary>
    ''' Only selected objects that implement IChangeable take part, so an empty or unsuitable
    ''' selection does nothing. The results go to the clipboard as a new page, not to the live page.
    ''' </summary>
    Private Sub DoStyleAction(ByVal RotationPoint As WSPoint, ByVal Work As Action(Of IChangeable, WSPoint))
        Dim ChangeList = m_VM.LastSelection _
                           .Where(Function(x) TypeOf x Is IChangeable) _
                           .Select(Function(x) CType(x, WSDataObject))

        If ChangeList.Any Then
            Dim NewPage As WSPage = WSPage.CreateNew(m_VM.Page)

            ' When the selection came from the page itself, the selected objects are serialized
            ' and reopened, so Work changes independent copies and the originals stay unchanged.
            If TypeOf m_VM.SelectionSource Is WSPage Then
                NewPage = WSPage.Open(New MemoryStream(NewPage.ToArray(ChangeList)))
                For Each Obj In NewPage.Children _
                                       .Where(Function(x) TypeOf x Is IChangeable) _
                                       .Select(Function(x) CType(x, IChangeable))
                    Work(Obj, RotationPoint)
                Next
                CyteVik.Clip.WriteClipboard(NewPage.ToArray)
            Else
                ' For any other selection source, pin and symbol label texts are left out and each
                ' remaining piece is mapped to its main part. ToList fixes the set before the loop
                ' adds the parts to NewPage and transforms them.
                Dim UpdateList = m_VM.LastSelection _
                           .Where(Function(x) TypeOf x Is ISplitable AndAlso TypeOf x Is IChangeable AndAlso Not TypeOf x Is WSSymbolIdText AndAlso Not TypeOf x Is WSSymbolNameText AndAlso Not TypeOf x Is WSPinNameText AndAlso Not TypeOf x Is WSPinNrText) _
                           .Select(Function(x) CType(CType(x, ISplitable).ToMainPart, IChangeable)) _
                           .ToList

                For Each Obj In UpdateList
                    NewPage.Children.Add(Obj)
                    Work(Obj, RotationPoint)
                Next
                CyteVik.Clip.WriteClipboard(NewPage.ToArray)
            End If
        End If
    End Sub

#Region "CommandVerwaltung"
    Private Sub Me_NewText(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim Popup As New UserInputEx(Window.GetWindow(Me))
        Popup.MultiLine = True
        Popup.AutoSelect = True
        Dim Ergebnis As String = ""
        ' Preset with the previous entry; a False result means the dialog was cancelled.
        If Popup.ShowDialog("Neuen Text eingeben", "Neuer Text:", Popup.LastText, Ergebnis, UserInput.UserInputOptions.Default) Then
            ' Empty input creates no text.
            If Ergebnis IsNot Nothing AndAlso Ergebnis.Length <> 0 Then
                Dim NewText As New WSText
                If m_TextOrientation = 1 Then
                    NewText.Orientation = WSText.TextOrientation._90
                End If
                ' Maps the size setting to points: 0 gives 3 and 2 gives 9.
                NewText.FontSize = (m_TextSize + 1) * 3
                ' Alignment 0, 1 and 2 map to three paddings; any other value keeps WSText's
                ' default padding.
                Select Case m_TextAlignment
                    Case 0 'links
                        NewText.Padding = WSText.TextPadding.Padding0
                    Case 1 'Center
                        NewText.Padding = WSText.TextPadding.Padding6
                    Case 2 'rechts
                        NewText.Padding = WSText.TextPadding.Padding2
                End Select
                ' Text is limited to 49 characters.
                NewText.Value = Ergebnis.Truncate(49)
                ' A WSPoint passed as sender is used as the anchor, offset by (0, 10) through
                ' Absolute; otherwise the insertion point is computed.
                If TypeOf sender Is WSPoint Then
                    NewText.Position = CType(sender, WSPoint).Absolute(New WSPoint(0, 10))
                Else
                    NewText.Position = GetTextInsertionPoint()
                End If
                Dim NewPage As WSPage = WSPage.CreateNew(m_VM.Page)
                NewPage.Children.Add(NewText)
                ' After the insert, the callback sets the selection direction to DualHor.
                Insert(NewPage, Sub() m_VM.SelectDir = WSRect.Direction.DualHor)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cycles Pixel, Millimeter, Inch and back to Pixel. It assigns the property so that its setter
    ''' runs; an unknown value leaves the unit unchanged.
    ''' </summary>
    Private Sub Me_ChangeCoordinateUnit(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Select Case m_CoordinateUnit
            Case CoordinateEnum.Pixel
                CoordinateUnit = CoordinateEnum.Millimeter
            Case CoordinateEnum.Millimeter
                CoordinateUnit = CoordinateEnum.Inch
            Case CoordinateEnum.Inch
                CoordinateUnit = CoordinateEnum.Pixel
        End Select
    End Sub

    Private Sub Me_SelectDoubles(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Only in Mark mode. SmartScreen is switched off during the search and its old state is
        ' restored afterwards, also after a caught exception, because the restore follows the Try
        ' block.
        If MouseMode = MouseTool.Mark Then
            Dim OldEnable As Boolean = m_SmartScreen.Enabled
            m_SmartScreen.Enabled = False
            Try
                Dim lst As IEnumerable(Of ISelectable) = Nothing
                If m_VM.Page.Type = WSPage.WSPageType.Schematic Then
                    Dim AOKList = m_VM.Page.GetAOKRanges
                    ' On schematics, parts with a non-empty Id are grouped by IdData and every
                    ' member except the first of each group is selected: three parts with the same
                    ' Id select two.
                    lst = m_VM.Page.Children.OfType(Of WSPart) _
                            .Where(Function(x) x.Id.Value.Length > 0) _
                            .GroupBy(Function(x) New IdData(x.Id)) _
                            .Where(Function(x) x.Count > 1) _
                            .SelectMany(Function(x) x.Skip(1)) _
                            .Select(Function(x) CType(x, ISelectable))

                Else
                    ' On other page types, objects are grouped by the CRC32 of their serialized
                    ' bytes, so byte-identical objects share a group and again all but the first
                    ' are selected.
                    lst = m_VM.Page.Children _
                                  .Where(Function(x) TypeOf x Is ISelectable) _
                                  .GroupBy(Function(x)
                                               Dim Data As Byte() = x.ToArray
                                               Return Crc32.Crc32Algorithm.Compute(Data, 0, Data.Length)
                                           End Function) _
                                  .Where(Function(x) x.Count > 1) _
                                  .SelectMany(Function(x) x.Skip(1)) _
                                  .Select(Function(x) CType(x, ISelectable))
                End If
                ' Replaces the current selection with the duplicates found and redraws the
                ' highlights; an empty result leaves nothing selected.
                m_VM.ClearSelectionRect(False)
                m_VM.SetSelection(lst)
                m_VM.RedrawHighlights()
            Catch ex As Exception
                ' Resets any cursor override before the error message is shown.
                Mouse.OverrideCursor = Nothing
                ErrorMsg.Show(ex, "Bei der Auswertung ist ein Fehler aufgetreten.")
            End Try
            m_SmartScreen.Enabled = OldEnable
        End If
    End Sub

    Private Sub Me_Combine(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim CombineList = m_VM.LastSelection.OfType(Of WSDataObject)
        If CombineList.Any Then
            ' Serializes the selected objects and reopens them as a separate page, so the combined
            ' part is built from copies.
            Dim StreamData = m_VM.Page.ToArray(CombineList)
            If StreamData IsNot Nothing Then
                Dim st As New MemoryStream(StreamData)
                Dim Page = WSPage.Open(st)
                st.Close()
                If Page IsNot Nothing Then
                    ' Turns the whole reopened page into one WSPart, then serializes and reopens
                    ' that part so Insert receives it in page form.
                    Dim NewPart = Page.ToWSPart
                    StreamData = m_VM.Page.ToArray(New WSDataObject() {NewPart})
                    st = New MemoryStream(StreamData)
                    Page = WSPage.Open(st)
                    st.Close()

                    m_VM.ClearSelectionRect(False)
                    Insert(Page, Nothing)
                End If
            End If

        End If
    End Sub

    Private Sub Me_Explode(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Only the first selected WSPart is exploded; other selected objects are ignored.
        Dim Part = m_VM.LastSelection.OfType(Of WSPart).FirstOrDefault
        If Part IsNot Nothing Then
            Dim StreamData = m_VM.Page.ToArray(New WSDataObject() {Part})
            If StreamData IsNot Nothing Then
                Dim st As New MemoryStream(StreamData)
                ' Reopening a serialized copy makes Split work on a duplicate instead of the part
                ' on the live page.
                Dim Page = WSPage.Open(st)
                st.Close()
                If Page IsNot Nothing Then
                    Part = Page.Children.OfType(Of WSPart).FirstOrDefault
                    If Part IsNot Nothing Then
                        Page = WSPage.CreateNew(m_VM.Page)
                        ' The pieces from Split go on a new page that replaces the selection
                        ' through Insert.
                        Page.Children.AddRange(Part.Split)
                        m_VM.ClearSelectionRect(False)
                        Insert(Page, Nothing)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Me_RedrawInvisible(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If m_VM.Page IsNot Nothing Then
            ' Forces ShowInvisible on for a single Render and then restores the previous value;
            ' without a page nothing happens.
            Dim oldValue As Boolean = m_VM.ShowInvisible
            m_VM.ShowInvisible = True
            m_VM.Render()
            m_VM.ShowInvisible = oldValue
        End If
    End Sub
#End Region

#End Region

End Class
