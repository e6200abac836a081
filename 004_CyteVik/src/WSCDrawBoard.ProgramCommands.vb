' Command handlers for a drawing canvas, each acting on the view model's current page and last
' selection. They reset zoom and cancel an overlay, step the text size, purge WSUnknown objects,
' open a referenced page in a new CadEditor, convert two-pin terminal parts into contact parts,
' and turn a loose text into a part's function text. Me_ChangeContact and Me_AddFunText take an
' undo point through m_MemCopy before changing page children, then call m_VM.Render so the view
' shows the result. Every handler has the ExecutedRoutedEventArgs signature, so it can be bound to
' a routed command.
Imports System.Windows.Documents
Imports CyteVik.WSCDrawBoard
Imports CyteVik.WSTools.EventArgs
Imports Microsoft.Win32
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports Teldatra.CadLib.WSPin
Imports Ids = Teldatra.CadLib.WSDataObject.TextParameters

Partial Public Class WSCDrawBoard
    Inherits Canvas

    '=========================================================================

    Friend WithEvents m_Popup As System.Windows.Controls.Primitives.Popup
    Friend WithEvents PartList As ItemsControl

#Region "Programm Eigenschaften"

    '=========================================================================
    Private Sub Me_ZoomOut(sender As Object, e As ExecutedRoutedEventArgs)
        ' With no page loaded, nothing is reset, and the smart screen's mouse rectangle is left as
        ' it was.
        If m_VM.Page Is Nothing Then Exit Sub
        m_VM.Zoom = 1
        ' Overlay: abbrechen
        If m_Overlay IsNot Nothing Then
            ' The overlay reference is cleared only when Cancel returns True. The mouse tool goes
            ' back to Mark either way.
            If m_Overlay.Cancel Then
                m_Overlay = Nothing
            End If
            MouseMode = MouseTool.Mark
        End If
        ' Smartscreen aktualisieren
        m_SmartScreen.Model.MouseRect = m_VM.MouseRect
    End Sub

#Region "Textgrösse ändern"

    '=========================================================================
    Private Sub Me_Bigger(sender As Object, e As ExecutedRoutedEventArgs)
        ' -1 acts as an unset size, which Bigger jumps to 2. Other values grow by one up to 6, so
        ' 5 becomes 6 and 6 stays 6.
        Select Case TextSize
            Case -1 : TextSize = 2
            Case Is < 6 : TextSize += 1
        End Select
    End Sub

    '=========================================================================
    Private Sub Me_Smaller(sender As Object, e As ExecutedRoutedEventArgs)
        ' Smaller turns -1 into 1. Positive values shrink by one, so 1 becomes 0 and 0 stays 0.
        Select Case TextSize
            Case -1 : TextSize = 1
            Case Is > 0 : TextSize -= 1
        End Select
    End Sub

#End Region

#Region "Programm Befehle"

    '=========================================================================
    Private Sub Me_Compress(sender As Object, e As ExecutedRoutedEventArgs)
        If m_VM.Page Is Nothing Then Exit Sub
        ' ToList takes a snapshot, so removing from Page.Children does not disturb the
        ' enumeration, and its Count is the number shown in the message.
        Dim Deleted = m_VM.Page.Children.OfType(Of WSUnknown).ToList
        For Each Obj In Deleted
            m_VM.Page.Children.Remove(Obj)
        Next
        MsgBox(Deleted.Count.ToString + " gelöschte Objekte wurden entfernt.",
               MsgBoxStyle.Information, "Komprimierung abgeschlossen")
    End Sub

    '=========================================================================
    Private Sub Me_OpenNewWindow(sender As Object, e As ExecutedRoutedEventArgs)
        ' Only the first selected text whose Id is Ref, Pin or Tabl is used. The last
        ' space-separated word of its value is parsed as the target address, so a value "A B"
        ' yields "B".
        Dim Reference = m_VM.LastSelection.OfType(Of WSText).Where(
            Function(x) x.Id = Ids.Ref OrElse x.Id = Ids.Pin OrElse x.Id = Ids.Tabl).FirstOrDefault
        If Reference IsNot Nothing Then
            ' Suche nach einer direkten Referenz im Text
            Dim Target As PageUri
            Dim Address = Reference.Value.Split({" "c}).LastOrDefault
            ' An invalid address leaves through Exit Try, and any exception from parsing or from
            ' opening the editor is swallowed, so a bad reference silently does nothing.
            Try
                Target = New PageUri(Address)
                If Target.IsInvalid Then Exit Try
                ' Seite öffnen, falls es nicht die Seite ist, in der wir sind
                If Target.GetPageId <> m_VM.Page.Id.GetPageId AndAlso Me.Project IsNot Nothing Then
                    ' A new editor opens only when the target is on another page and a project is
                    ' loaded. A reference to the current page does nothing here.
                    Dim Editor = New CadEditor(Me.Project, IO.Path.GetFileNameWithoutExtension(m_VM.Page.Name), Target)
                    Editor.Show()
                End If
            Catch ex As Exception
            End Try
        Else
            ' Without a reference text, a WSCViewModel passed as the command parameter supplies
            ' the target. Its first selected item, if it is a WSPart, gives a URI made of that
            ' page's Id with Point set to the part's absolute position.
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is WSCViewModel AndAlso Me.Project IsNot Nothing Then
                Dim View = CType(e.Parameter, WSCViewModel)
                Dim Part = TryCast(View.LastSelection.FirstOrDefault, WSPart)
                If Part IsNot Nothing Then
                    Dim PartUri = View.Page.Id
                    PartUri.Point = Part.AbsolutePosition
                    Dim Editor = New CadEditor(Me.Project, IO.Path.GetFileNameWithoutExtension(View.Page.Name), PartUri)
                    Editor.Show()
                End If
            End If
        End If
    End Sub

    '=========================================================================
    Private Sub Me_ToggleSmartScreen(sender As Object, e As ExecutedRoutedEventArgs)
        SmartScreen = Not SmartScreen
    End Sub

    '=========================================================================
    ' Wandelt selektierte Durchverbinder in Durchkontakte
    '
    Private Sub Me_ChangeContact(sender As Object, e As ExecutedRoutedEventArgs)
        ' Only terminal-mode parts with exactly two pins are converted. An empty result leaves
        ' before an undo point is taken.
        Dim Contacts = m_VM.LastSelection.OfType(Of WSPart) _
                .Where(Function(x) x.Mode = PartMode.Terminal AndAlso x.Pins.Count = 2) _
                .ToList
        If Contacts.Count = 0 Then Exit Sub
        Dim NewPart As WSPart = Nothing
        Dim NewParts As New List(Of WSPart)
        ' One undo point covers the whole batch of replacements.
        m_MemCopy.AddUndoPoint(m_VM.Page)
        For Each OldPart In Contacts
            NewPart = Nothing
            Dim FunText = OldPart.GetTextParameter(Ids.Fun)
            Dim OldPosition = OldPart.Position
            ' Pin numbers are joined in order of linearised absolute position. If pin 12 lies
            ' before pin 11, the key is "12,11", and the new part is created with its pin pair
            ' reversed to match.
            Dim PinNumbers = OldPart.Pins.OrderBy(Function(x) x.AbsolutePosition.ToLinear) _
                     .Select(Function(x) x.Number) _
                     .Aggregate(Function(a, b) a & "," & b)
            Dim FirstPin = OldPart.Pins.OrderBy(Function(x) x.AbsolutePosition.ToLinear).First.AbsolutePosition
            ' Names containing "Ö" are tested first and become normally-open parts, so "11,12"
            ' gives 11/14 and "61,62" gives 53/54. Any unlisted pair falls back to 13/14.
            If OldPart.Name.Value.Contains("Ö") Then
                Select Case PinNumbers
                    Case Is = "11,12" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "11", "14")
                    Case Is = "21,22" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "21", "24")
                    Case Is = "31,32" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "31", "34")
                    Case Is = "41,42" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "41", "44")
                    Case Is = "12,11" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "14", "11")
                    Case Is = "22,21" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "24", "21")
                    Case Is = "32,31" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "34", "31")
                    Case Is = "42,41" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "44", "41")
                    Case Is = "61,62" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "53", "54")
                    Case Is = "62,61" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "54", "53")
                    Case Is = "95,96" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "97", "98")
                    Case Is = "96,95" : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "98", "97")
                    Case Else : NewPart = WSFactory.CreateNOPart(OldPart.Id.Value, "13", "14")
                End Select
            ElseIf OldPart.Name.Value.Contains("S") Then
                ' Names containing "S" become normally-closed parts, so "11,14" gives 11/12. Both
                ' "13,14" and any unlisted pair give 21/22. A name with neither letter leaves
                ' NewPart as Nothing, and that part is skipped below.
                Select Case PinNumbers
                    Case Is = "11,14" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "11", "12")
                    Case Is = "21,24" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "21", "22")
                    Case Is = "31,34" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "31", "32")
                    Case Is = "41,44" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "41", "42")
                    Case Is = "14,11" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "12", "11")
                    Case Is = "24,21" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "22", "21")
                    Case Is = "34,31" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "32", "31")
                    Case Is = "44,41" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "42", "41")
                    Case Is = "53,54" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "61", "62")
                    Case Is = "54,53" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "62", "61")
                    Case Is = "97,98" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "95", "96")
                    Case Is = "98,97" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "96", "95")
                    Case Is = "13,14" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "21", "22")
                    Case Is = "14,13" : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "22", "21")
                    Case Else : NewPart = WSFactory.CreateNCPart(OldPart.Id.Value, "21", "22")
                End Select
            End If
            If NewPart Is Nothing Then Continue For
            ' FirstPin is reused to hold the old earliest pin's position relative to the new
            ' part's first pin, and Move is given that value to place the new part.
            FirstPin = FirstPin.Relative(NewPart.Pins(0).AbsolutePosition)
            NewPart.Move(FirstPin)
            ' The old function text is re-parented to the new part. MoveReference gets the new
            ' position relative to the old one to make up for the part's move.
            If FunText IsNot Nothing Then
                NewPart.Children.Add(FunText)
                FunText.MoveReference(NewPart.Position.Relative(OldPosition))
            End If
            ' Objekt löschen und ersetzen
            Dim Page = CType(OldPart.Parent, WSPage)
            ' The page comes from the old part's Parent. Editing its children inside the loop is
            ' fine because the loop runs over the Contacts list.
            Page.Children.Remove(OldPart)
            Page.Children.Add(NewPart)
            NewParts.Add(NewPart)
        Next
        ' Rendering happens once after all replacements. The selection then becomes the new parts,
        ' and any skipped parts drop out of it.
        m_VM.Render()
        m_VM.SetSelection(NewParts)
    End Sub

    '=========================================================================
    Private Sub Me_AddFunText(sender As Object, e As ExecutedRoutedEventArgs)
        ' Both a part and a text must be selected. The first of each is taken.
        Dim Selection = m_VM.LastSelection
        Dim Part = Selection.OfType(Of WSPart).FirstOrDefault
        Dim OldText = Selection.OfType(Of WSText).FirstOrDefault
        If Part IsNot Nothing AndAlso OldText IsNot Nothing Then
            ' UndoPoint
            m_MemCopy.AddUndoPoint(m_VM.Page)
            ' Daten umkopieren
            Dim FunText = Part.CreateTextParameter(Ids.Fun)
            ' The value and display properties are copied. The position is turned from absolute
            ' into part-relative because the new text belongs to the part, and the old text is
            ' then removed from the page.
            FunText.Value = OldText.Value
            FunText.Position = OldText.AbsolutePosition.Relative(Part.AbsolutePosition)
            FunText.FontSize = OldText.FontSize
            FunText.Orientation = OldText.Orientation
            FunText.Padding = OldText.Padding
            FunText.Visible = OldText.Visible
            ' Daten löschen
            m_VM.Page.Children.Remove(OldText)
            ' Neu zeigen
            m_VM.Render()
        End If
    End Sub

#End Region

#End Region

End Class
