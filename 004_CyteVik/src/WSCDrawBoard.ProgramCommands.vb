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
        If m_VM.Page Is Nothing Then Exit Sub
        m_VM.Zoom = 1
        ' Overlay: abbrechen
        If m_Overlay IsNot Nothing Then
            ' The overlay is dropped only if it accepts the cancel. The mouse tool is reset to
            ' Mark either way.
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
        ' TextSize -1 is treated separately from the 0 to 6 range. Growing from it jumps to 2.
        Select Case TextSize
            Case -1 : TextSize = 2
            Case Is < 6 : TextSize += 1
        End Select
    End Sub

    '=========================================================================
    Private Sub Me_Smaller(sender As Object, e As ExecutedRoutedEventArgs)
        Select Case TextSize
            ' Shrinking from -1 gives 1. The value never drops below 0.
            Case -1 : TextSize = 1
            Case Is > 0 : TextSize -= 1
        End Select
    End Sub

#End Region

#Region "Programm Befehle"

    '=========================================================================
    Private Sub Me_Compress(sender As Object, e As ExecutedRoutedEventArgs)
        If m_VM.Page Is Nothing Then Exit Sub
        ' ToList takes a snapshot first, so removing items does not change the collection being
        ' enumerated.
        Dim dx = m_VM.Page.Children.OfType(Of WSUnknown).ToList
        For Each mx In dx
            m_VM.Page.Children.Remove(mx)
        Next
        MsgBox(dx.Count.ToString + " gelöschte Objekte wurden entfernt.",
               MsgBoxStyle.Information, "Komprimierung abgeschlossen")
    End Sub

    '=========================================================================
    Private Sub Me_OpenNewWindow(sender As Object, e As ExecutedRoutedEventArgs)
        Dim df = m_VM.LastSelection.OfType(Of WSText).Where(
            Function(x) x.Id = Ids.Ref OrElse x.Id = Ids.Pin OrElse x.Id = Ids.Tabl).FirstOrDefault
        If df IsNot Nothing Then
            ' Suche nach einer direkten Referenz im Text
            Dim nx As PageUri
            ' The target page is taken from the last space-separated word of the text. Parse
            ' errors are swallowed, so unreadable text does nothing.
            Dim dy = df.Value.Split({" "c}).LastOrDefault
            Try
                nx = New PageUri(dy)
                If nx.IsInvalid Then Exit Try
                ' Seite öffnen, falls es nicht die Seite ist, in der wir sind
                If nx.GetPageId <> m_VM.Page.Id.GetPageId AndAlso Me.Project IsNot Nothing Then
                    Dim de = New CadEditor(Me.Project, IO.Path.GetFileNameWithoutExtension(m_VM.Page.Name), nx)
                    de.Show()
                End If
            Catch ex As Exception
            End Try
        Else
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is WSCViewModel AndAlso Me.Project IsNot Nothing Then
                Dim mm = CType(e.Parameter, WSCViewModel)
                Dim df1 = CType(mm.LastSelection.FirstOrDefault, WSPart)
                If df1 IsNot Nothing Then
                    Dim dz = mm.Page.Id
                    ' Sets the page id's point to the part, so the new editor opens at that part.
                    dz.Point = df1.AbsolutePosition
                    Dim de = New CadEditor(Me.Project, IO.Path.GetFileNameWithoutExtension(mm.Page.Name), dz)
                    de.Show()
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
        Dim m = m_VM.LastSelection.OfType(Of WSPart) _
                .Where(Function(x) x.Mode = PartMode.Terminal AndAlso x.Pins.Count = 2) _
                .ToList
        If m.Count = 0 Then Exit Sub
        Dim mx As WSPart = Nothing
        Dim ma As New List(Of WSPart)
        ' One undo point covers the whole batch and is taken before any part is replaced.
        m_MemCopy.AddUndoPoint(m_VM.Page)
        For Each ml In m
            mx = Nothing
            Dim mt = ml.GetTextParameter(Ids.Fun)
            Dim dp = ml.Position
            ' Pin numbers are joined in order of on-page position, so "12,11" means the same
            ' contact drawn the other way round. The Count = 2 filter keeps Aggregate from ever
            ' seeing an empty list.
            Dim mp = ml.Pins.OrderBy(Function(x) x.AbsolutePosition.ToLinear) _
                     .Select(Function(x) x.Number) _
                     .Aggregate(Function(a, b) a & "," & b)
            Dim dq = ml.Pins.OrderBy(Function(x) x.AbsolutePosition.ToLinear).First.AbsolutePosition
            ' A name containing "Ö" is checked first, so a name with both "Ö" and "S" is always
            ' turned into a normally-open part.
            If ml.Name.Value.Contains("Ö") Then
                Select Case mp
                    Case Is = "11,12" : mx = WSFactory.CreateNOPart(ml.Id.Value, "11", "14")
                    Case Is = "21,22" : mx = WSFactory.CreateNOPart(ml.Id.Value, "21", "24")
                    Case Is = "31,32" : mx = WSFactory.CreateNOPart(ml.Id.Value, "31", "34")
                    Case Is = "41,42" : mx = WSFactory.CreateNOPart(ml.Id.Value, "41", "44")
                    ' Reversed inputs map to reversed outputs so the new pins keep the old
                    ' orientation, e.g. "12,11" gives "14,11".
                    Case Is = "12,11" : mx = WSFactory.CreateNOPart(ml.Id.Value, "14", "11")
                    Case Is = "22,21" : mx = WSFactory.CreateNOPart(ml.Id.Value, "24", "21")
                    Case Is = "32,31" : mx = WSFactory.CreateNOPart(ml.Id.Value, "34", "31")
                    Case Is = "42,41" : mx = WSFactory.CreateNOPart(ml.Id.Value, "44", "41")
                    Case Is = "61,62" : mx = WSFactory.CreateNOPart(ml.Id.Value, "53", "54")
                    Case Is = "62,61" : mx = WSFactory.CreateNOPart(ml.Id.Value, "54", "53")
                    Case Is = "95,96" : mx = WSFactory.CreateNOPart(ml.Id.Value, "97", "98")
                    Case Is = "96,95" : mx = WSFactory.CreateNOPart(ml.Id.Value, "98", "97")
                    ' Any pin pair not listed falls back to 13/14.
                    Case Else : mx = WSFactory.CreateNOPart(ml.Id.Value, "13", "14")
                End Select
            ElseIf ml.Name.Value.Contains("S") Then
                Select Case mp
                    Case Is = "11,14" : mx = WSFactory.CreateNCPart(ml.Id.Value, "11", "12")
                    Case Is = "21,24" : mx = WSFactory.CreateNCPart(ml.Id.Value, "21", "22")
                    Case Is = "31,34" : mx = WSFactory.CreateNCPart(ml.Id.Value, "31", "32")
                    Case Is = "41,44" : mx = WSFactory.CreateNCPart(ml.Id.Value, "41", "42")
                    Case Is = "14,11" : mx = WSFactory.CreateNCPart(ml.Id.Value, "12", "11")
                    Case Is = "24,21" : mx = WSFactory.CreateNCPart(ml.Id.Value, "22", "21")
                    Case Is = "34,31" : mx = WSFactory.CreateNCPart(ml.Id.Value, "32", "31")
                    Case Is = "44,41" : mx = WSFactory.CreateNCPart(ml.Id.Value, "42", "41")
                    Case Is = "53,54" : mx = WSFactory.CreateNCPart(ml.Id.Value, "61", "62")
                    Case Is = "54,53" : mx = WSFactory.CreateNCPart(ml.Id.Value, "62", "61")
                    Case Is = "97,98" : mx = WSFactory.CreateNCPart(ml.Id.Value, "95", "96")
                    Case Is = "98,97" : mx = WSFactory.CreateNCPart(ml.Id.Value, "96", "95")
                    Case Is = "13,14" : mx = WSFactory.CreateNCPart(ml.Id.Value, "21", "22")
                    Case Is = "14,13" : mx = WSFactory.CreateNCPart(ml.Id.Value, "22", "21")
                    ' Any pin pair not listed falls back to 21/22.
                    Case Else : mx = WSFactory.CreateNCPart(ml.Id.Value, "21", "22")
                End Select
            End If
            ' Parts whose name has neither "Ö" nor "S" are left as they are.
            If mx Is Nothing Then Continue For
            ' Shifts the new part so that its first pin lands on the old part's first pin, keeping
            ' the wiring connected.
            dq = dq.Relative(mx.Pins(0).AbsolutePosition)
            mx.Move(dq)
            If mt IsNot Nothing Then
                mx.Children.Add(mt)
                ' The old function text was placed relative to the old part. It is shifted by the
                ' difference between the two part positions so it stays in the same place on the
                ' page.
                mt.MoveReference(mx.Position.Relative(dp))
            End If
            ' Objekt löschen und ersetzen
            Dim dv = CType(ml.Parent, WSPage)
            dv.Children.Remove(ml)
            dv.Children.Add(mx)
            ma.Add(mx)
        Next
        m_VM.Render()
        ' Only the replacement parts end up selected. Skipped parts drop out of the selection.
        m_VM.SetSelection(ma)
    End Sub

    '=========================================================================
    Private Sub Me_AddFunText(sender As Object, e As ExecutedRoutedEventArgs)
        ' Only the first selected part and the first selected text are used.
        Dim ml = m_VM.LastSelection
        Dim df = ml.OfType(Of WSPart).FirstOrDefault
        Dim dt = ml.OfType(Of WSText).FirstOrDefault
        If df IsNot Nothing AndAlso dt IsNot Nothing Then
            ' UndoPoint
            m_MemCopy.AddUndoPoint(m_VM.Page)
            ' Daten umkopieren
            Dim mt = df.CreateTextParameter(Ids.Fun)
            mt.Value = dt.Value
            ' Keeps the text at the same place on the page once it becomes a child of the part.
            mt.Position = dt.AbsolutePosition.Relative(df.AbsolutePosition)
            mt.FontSize = dt.FontSize
            mt.Orientation = dt.Orientation
            mt.Padding = dt.Padding
            mt.Visible = dt.Visible
            ' Daten löschen
            m_VM.Page.Children.Remove(dt)
            ' Neu zeigen
            m_VM.Render()
        End If
    End Sub

#End Region

#End Region

End Class
