' Keeps the drawing board's toolbar style settings and its keyboard-driven auto fill-in in step
' with the drawing. SetSettings reads the last selection and writes each style field directly,
' using -1 (or Nothing for visibility) when the selected items disagree, then raises
' PropertyChanged so bindings refresh. ResetSettings turns those mixed markers back into 0 through
' the public properties. CreateNewText builds a new text from the current size, orientation and
' alignment, reversing the conversions used in SetSettings. ManageContinueEdit picks the next text
' to edit after one is finished, scrolls the viewport to it and opens its text box, and GotoNextId
' can carry that search onto following pages.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Teldatra.CadLib.WSDataObject
Imports Teldatra.CadLib

Partial Public Class WSCDrawBoard
    Inherits System.Windows.Controls.Canvas

    ''' <summary>
    ''' When False, ManageContinueEdit does nothing, so finishing a text edit stays on the current
    ''' item.
    ''' </summary>
    Private m_ContinueEdit As Boolean
    ''' <summary>
    ''' SetSettings stores -1 here when the selected styleable items use different styles;
    ''' ResetSettings turns any negative value back into 0.
    ''' </summary>
    Private m_LineStyle As Integer
    ''' <summary>
    ''' Stored one below the item thickness, so a thickness of 3 is kept as 2; -1 means mixed.
    ''' </summary>
    Private m_LineWidth As Integer
    Private m_WireStyle As Integer
    ''' <summary>
    ''' Size index; CreateNewText uses font size (index + 1) * 3, so index 2 gives font size 9.
    ''' </summary>
    Private m_TextSize As Integer
    ''' <summary>
    ''' 0 is horizontal, 1 is rotated 90 degrees, -1 means the selected texts differ.
    ''' </summary>
    Private m_TextOrientation As Integer
    ''' <summary>
    ''' 0, 1 and 2 stand for the left, center and right column of the text padding; -1 means mixed.
    ''' </summary>
    Private m_TextAlignment As Integer
    ''' <summary>
    ''' Nothing means the selected texts disagree about visibility, which is why this field is
    ''' nullable.
    ''' </summary>
    Private m_TextVisibility As System.Nullable(Of Boolean)

#Region " Auto fill in "

    Private Sub ManageContinueEdit(ByVal Text As WSText)
        ' Auto-advance works only while the page itself is the selection source; otherwise the
        ' call has no effect.
        If m_ContinueEdit AndAlso TypeOf m_VM.SelectionSource Is WSPage Then
            ' Goto next part similar Id
            If TypeOf Text Is WSSymbolIdText Then
                Dim Part As WSPart = Text.Parent
                If Part IsNot Nothing AndAlso Part.Mode = PartMode.ElectricePart Then
                    ' Electrical parts and terminals move to the next part of the same mode with
                    ' the same Id value, searched in linear position order; GotoNextId may go on
                    ' to later pages.
                    GotoNextId(Part, Function(l, i) m_VM.Page.Children.OfType(Of WSPart).Where(Function(p) p.Mode = PartMode.ElectricePart AndAlso p.Id.Value = l AndAlso p.Position.ToLinear > i).OrderBy(Function(p) p.Position.ToLinear).FirstOrDefault)
                ElseIf Part IsNot Nothing AndAlso Part.Mode = PartMode.Terminal Then
                    GotoNextId(Part, Function(l, i) m_VM.Page.Children.OfType(Of WSPart).Where(Function(p) p.Mode = PartMode.Terminal AndAlso p.Id.Value = l AndAlso p.Position.ToLinear > i).OrderBy(Function(p) p.Position.ToLinear).FirstOrDefault)
                ElseIf Part IsNot Nothing AndAlso Part.Mode = PartMode.Module Then
                    ' Modules ignore the Id value and move to the nearest module further along in
                    ' linear order on this page; after the last module nothing happens.
                    Dim position As Integer = Part.Position.ToLinear
                    Dim nextPart As WSPart = m_VM.Page.Children.OfType(Of WSPart)().Where(Function(p) p.Mode = PartMode.Module AndAlso p.Position.ToLinear > position).OrderBy(Function(p) p.Position.ToLinear).FirstOrDefault()
                    If nextPart IsNot Nothing Then
                        m_VM.SetViewPort(nextPart)
                        ShowTextBox(nextPart.Id)
                    End If
                End If
            ElseIf TypeOf Text Is WSWireText Then
                ' Wire texts advance to the next wire text in linear position order on the page,
                ' whatever its value.
                Dim position As Integer = Text.Position.ToLinear
                Dim nextWireText As WSWireText = m_VM.Page.Children.OfType(Of WSWireText).Where(Function(wt) wt.Position.ToLinear() > position).OrderBy(Function(wt) wt.Position.ToLinear()).FirstOrDefault
                If nextWireText IsNot Nothing Then
                    m_VM.SetViewPort(nextWireText)
                    ShowTextBox(nextWireText)
                End If
            Else
                ' Goto next text
                Select Case Text.Id
                    ' For these parameters the edit chain ends here, and no next text is opened.
                    Case TextParameters.LineCable,
                         TextParameters.LineDiam,
                         TextParameters.LineInstall,
                         TextParameters.Function,
                         TextParameters.LineCode,
                         TextParameters.Location,
                         TextParameters.Property1,
                         TextParameters.Property2,
                         TextParameters.Property3,
                         TextParameters.Property4,
                         TextParameters.Property5,
                         TextParameters.Property6,
                         TextParameters.Property7,
                         TextParameters.Property8,
                         TextParameters.Property9
                        Return
                    Case TextParameters.Tag
                        ' Builds a band spanning the full X range, from 22 units above to 12 units
                        ' below the edited tag, and compares linear positions against its ends;
                        ' CShort throws OverflowException if the shifted Y leaves the Short range.
                        Dim tagStart As WSDataObject.WSPoint = Text.Position
                        Dim tagEnd As WSDataObject.WSPoint = tagStart
                        tagStart.X = Short.MinValue
                        tagStart.Y = CShort(tagStart.Y - 22)
                        tagEnd.X = Short.MaxValue
                        tagEnd.Y = CShort(tagEnd.Y + 12)
                        Dim found As Boolean = False
                        ' The sequence is ordered by X, and FirstOrDefault runs the lambda in that
                        ' order: the flag becomes True on reaching the edited text, so the result
                        ' is the first Tag text to its right in the band, or Nothing if it is the
                        ' last one.
                        Dim nextTag As WSText = m_VM.Page.Children.OfType(Of WSText).Where(Function(t) t.Position.ToLinear >= tagStart.ToLinear AndAlso t.Position.ToLinear <= tagEnd.ToLinear).OrderBy(Function(t) t.Position.X).FirstOrDefault(Function(t)
                                                                                                                                                                                                                                   If found AndAlso t.Id = TextParameters.Tag Then
                                                                                                                                                                                                                                       Return True
                                                                                                                                                                                                                                   End If
                                                                                                                                                                                                                                   If t Is Text Then
                                                                                                                                                                                                                                       found = True
                                                                                                                                                                                                                                   End If
                                                                                                                                                                                                                                   Return False
                                                                                                                                                                                                                               End Function)
                        If nextTag IsNot Nothing Then
                            m_VM.SetViewPort(nextTag)
                            ShowTextBox(nextTag)
                        End If
                        Return
                    ' These parameters fall out of the Select and reach the next-part search
                    ' below.
                    Case TextParameters.SymbolId,
                         TextParameters.Value,
                         TextParameters.Connection_1,
                         TextParameters.Connection_2,
                         TextParameters.Connection_3,
                         TextParameters.Connection_4,
                         TextParameters.Connection_5,
                         TextParameters.Connection_6,
                         TextParameters.Connection_7,
                         TextParameters.Connection_8,
                         TextParameters.Connection_9
                    ' Any other parameter stops here without moving.
                    Case Else
                        Return
                End Select

                ' Goto next part similar Tag
                Dim part As WSPart = CType(Text.Parent, WSPart)
                ' A text without a parent part gives nothing to advance from.
                If part IsNot Nothing Then
                    Dim position As Integer = part.Position.ToLinear
                    ' Finds the nearest part after the current one in linear order that owns a
                    ' text with the same parameter Id, and returns that text from it; for example,
                    ' after editing Value on one part, the next part with a Value text is opened.
                    Dim nextText As WSText = m_VM.Page.Children.Where(Function(o) TypeOf o Is WSPart AndAlso o.Position.ToLinear > position AndAlso CType(o, WSPart).Children.OfType(Of WSText).Any(Function(t) t.Id = Text.Id)).OrderBy(Function(o) o.Position.ToLinear).Select(Function(o) CType(o, WSPart).Children.OfType(Of WSText).FirstOrDefault(Function(t) t.Id = Text.Id)).FirstOrDefault()
                    If nextText IsNot Nothing Then
                        m_VM.SetViewPort(nextText.Parent)
                        ShowTextBox(nextText)
                    End If

                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Filter receives the Id value and a start position and returns the next matching part after
    ''' that position on the current page, or Nothing.
    ''' </summary>
    Private Sub GotoNextId(ByVal Part As WSPart, ByVal Filter As Func(Of String, Integer, WSPart))
        Dim Id As String = Part.Id.Value
        Dim Position As Integer = Part.Position.ToLinear

        ' The loop ends when a part is found, when page stepping is unavailable, or when the Next
        ' command leaves the same page.
        Do
            Dim NextPart As WSPart = Filter(Id, Position)
            If NextPart IsNot Nothing Then
                m_VM.SetViewPort(NextPart)
                ShowTextBox(NextPart.Id)
                Exit Sub
            Else
                ' Page stepping happens only inside an editor with AutoSave on, so moving to the
                ' next page does not need a separate save step.
                Dim Editor As CadEditor = Window.GetWindow(Me)
                If Editor IsNot Nothing AndAlso Editor.AutoSave Then
                    Dim OldPage As WSPage = m_VM.Page
                    CadEditorCommands.Next.Execute(Nothing, Editor)
                    ' A new page is searched from position 0 because the filter reads m_VM.Page,
                    ' which the Next command has just replaced.
                    If Not OldPage.Equals(m_VM.Page) Then
                        Position = 0
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Uses the properties rather than the fields, so the values seen are what the toolbar
    ''' currently shows.
    ''' </summary>
    Private Function CreateNewText(ByVal Position As WSDataObject.WSPoint) As WSText
        Dim s As New WSText
        If TextOrientation = 1 Then
            s.Orientation = WSText.TextOrientation._90
        End If
        ' Reverses the TextSize conversion in SetSettings: TextSize 1 gives FontSize 6.
        s.FontSize = (TextSize + 1) * 3
        ' Values outside 0 to 2, such as the mixed marker -1, leave the padding that WSText starts
        ' with.
        Select Case TextAlignment
            Case 0
                s.Padding = WSText.TextPadding.BottomLeft
            Case 1
                s.Padding = WSText.TextPadding.BottomCenter
            Case 2
                s.Padding = WSText.TextPadding.BottomRight
        End Select
        s.Value = ""
        s.Color = WSText.ColorType.Yellow
        s.Position = Position
        Return s
    End Function

    Private Sub SetSettings()
        ' With no last selection, neither the fields nor the property boxes are touched.
        Dim SelectedParts As List(Of ISelectable) = m_VM.LastSelection
        If SelectedParts Is Nothing Then
            Return
        End If

        ' 1 Item in Styleable has the same LineStyle
        ' exclude wire
        Dim sis = SelectedParts.OfType(Of IStyleable).Where(Function(x) Not TypeOf (x) Is WSWire).GroupBy(Function(x) x.Style).ToList
        ' Each setting follows one rule: a single group sets that value, several groups set -1,
        ' and no matching items leave the field and raise no event.
        If sis.Count = 1 Then
            m_LineStyle = sis.First.Key
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineStyle"))
        ElseIf sis.Count > 1 Then
            m_LineStyle = -1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineStyle"))
        End If

        ' 1 Item in WSLines has the same WiteStyle
        Dim wls = SelectedParts.OfType(Of WSWire).GroupBy(Function(x) x.Style).ToList
        ' Wires are handled apart from other styleable items, so the wire and line style fields do
        ' not affect each other.
        If wls.Count = 1 Then
            m_WireStyle = wls.First.Key
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WireStyle"))
        ElseIf wls.Count > 1 Then
            m_WireStyle = -1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WireStyle"))
        End If

        ' 1 Item in Styleable has the same Thickness
        ' exclude wire, LineWidth = Thickness - 1
        Dim lws = SelectedParts.OfType(Of IStyleable).Where(Function(x) Not TypeOf (x) Is WSWire).GroupBy(Function(x) x.Thickness).ToList
        If lws.Count = 1 Then
            ' For example, if every selected item has thickness 3, LineWidth becomes 2.
            m_LineWidth = lws.First.Key - 1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineWidth"))
        ElseIf lws.Count > 1 Then
            m_LineWidth = -1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineWidth"))
        End If

        ' 1 Item in WSText has the same Alignment
        Dim tls = SelectedParts.OfType(Of WSText).GroupBy(Function(x) x.Padding).ToList
        If tls.Count = 1 Then
            ' Top, middle and bottom paddings of one column all map to the same alignment; a
            ' padding not listed leaves the field unchanged, though the event is still raised.
            Select Case tls.First.Key
                Case WSText.TextPadding.TopLeft, WSText.TextPadding.Left, WSText.TextPadding.BottomLeft
                    m_TextAlignment = 0
                Case WSText.TextPadding.TopCenter, WSText.TextPadding.Center, WSText.TextPadding.BottomCenter
                    m_TextAlignment = 1
                Case WSText.TextPadding.TopRight, WSText.TextPadding.Right, WSText.TextPadding.BottomRight
                    m_TextAlignment = 2
            End Select
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextAlignment"))
        ElseIf tls.Count > 1 Then
            m_TextAlignment = -1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextAlignment"))
        End If

        ' 1 Item in WSText has the same Orientation
        Dim tos = SelectedParts.OfType(Of WSText).GroupBy(Function(x) x.Orientation).ToList
        If tos.Count = 1 Then
            ' Any orientation other than _0 counts as rotated, 1.
            If tos.First.Key = WSText.TextOrientation._0 Then
                m_TextOrientation = 0
            Else
                m_TextOrientation = 1
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextOrientation"))
        ElseIf tos.Count > 1 Then
            m_TextOrientation = -1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextOrientation"))
        End If

        ' 1 Item in WSText has the same FontSize
        Dim ts = SelectedParts.OfType(Of WSText).GroupBy(Function(x) x.FontSize).ToList
        If ts.Count = 1 Then
            ' Dividing with / gives a Double that is rounded when stored, so FontSize 9 gives 2
            ' and FontSize 10 gives 2.33, stored as 2.
            m_TextSize = (ts.First.Key / 3) - 1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextSize"))
        ElseIf ts.Count > 1 Then
            m_TextSize = -1
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextSize"))
        End If

        ' 1 Item in WSText has the same visibility
        Dim vs = SelectedParts.OfType(Of WSText).GroupBy(Function(x) x.Visible).ToList
        If vs.Count = 1 Then
            m_TextVisibility = vs.First.Key
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextVisibility"))
        ElseIf vs.Count > 1 Then
            ' Several visibility groups mean the texts differ, shown as Nothing.
            m_TextVisibility = Nothing
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextVisibility"))
        End If

        ' The part properties box gets the whole selection, texts and wires included.
        If m_PartProperties IsNot Nothing Then
            m_PartProperties.UpdateToolBox(SelectedParts)
        End If

        If m_PageProperties IsNot Nothing Then
            ' The page properties box gets only the selected parts, or its parameterless refresh
            ' when nothing is selected.
            If SelectedParts.Any Then
                m_PageProperties.UpdateToolBox(SelectedParts.OfType(Of WSPart))
            Else
                m_PageProperties.UpdateToolBox()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces only negative, mixed values with 0 through the property setters; TextVisibility is
    ''' not changed here.
    ''' </summary>
    Private Sub ResetSettings()
        If m_WireStyle < 0 Then
            WireStyle = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WireStyle"))
        End If

        If m_LineStyle < 0 Then
            LineStyle = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineStyle"))
        End If

        If m_LineWidth < 0 Then
            LineWidth = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineWidth"))
        End If

        If m_TextAlignment < 0 Then
            TextAlignment = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextAlignment"))
        End If

        If m_TextOrientation < 0 Then
            TextOrientation = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextOrientation"))
        End If

        If m_TextSize < 0 Then
            TextSize = 0
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TextSize"))
        End If
    End Sub

#End Region
End Class
