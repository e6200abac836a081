' Implements interpreter commands for the drawing board. They search for comment texts and jump to
' them, place a PLC part on the next free input socket, find the next open end, align pins,
' renumber PLC byte addresses and spread selected part columns apart. The commands reach the
' drawing through GetDrawboard and act on its ViewModel. Multi-page scans go through
' CadAutomatics.Parse and walk its PageFile list in the returned order. Jumps run
' CadEditorCommands.Goto before MarkPoint, so the target page is shown before its point is marked.
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class InterpreterBase

#Region "AltDrawingActions"

#End Region

#Region "ObjectActions"


    <Description("ShowComments [StartSeite] [Enter] (Zeigt die Kommentare im Schaltplan ab der Startseite)")>
    Public Function ShowComments(Param As String) As Integer
        Dim Drawboard As WSCDrawBoard = GetDrawboard()
        ' The drawing is saved before parsing, so the parsed pages include edits not yet written.
        ApplicationCommands.Save.Execute(Nothing, Drawboard)
        Dim StartPage As PageUri

        Dim Pages As List(Of PageFile)
        ' A numeric parameter starts the scan at that page; anything else, including an empty
        ' string, scans from the project's start.
        If IsNumeric(Param) Then
            StartPage = New PageUri(Param)
            Pages = CadAutomatics.Parse(Drawboard.Project, Config.CadDefaultFile, StartPage)
        Else
            StartPage = Nothing
            Pages = CadAutomatics.Parse(Drawboard.Project, Config.CadDefaultFile)
        End If


        Dim Comments As New Dictionary(Of String, List(Of PageUri))
        ' The first parsed page is left out of the scan; the guard keeps an empty result from
        ' throwing.
        If Pages.Count > 0 Then
            Pages.RemoveAt(0)
        End If

        For Each Page In Pages
            With Page
                With Page.Page
                    ' Collects free texts whose Id is TextParameters.None, excluding wire texts,
                    ' together with every text inside a part.
                    Dim Writings As IEnumerable(Of WSText) = .Children.OfType(Of WSText).Where(Function(x) x.Id = TextParameters.None AndAlso Not TypeOf x Is WSWireText).Concat(.Children.OfType(Of WSPart).SelectMany(Function(q) q.Children.OfType(Of WSText)))
                    ' The prefix test runs on the untrimmed text, which is case-sensitive, so a
                    ' leading space or a lowercase "c" excludes a text. The key is trimmed, so
                    ' "C12 " and "C12" share one entry.
                    For Each Title In Writings.Where(Function(x) x.Text.StartsWith("C") AndAlso
                        Not (x.Text.StartsWith("CAB") OrElse x.Text.StartsWith("CAT"))).Select(Function(r) New Tuple(Of String, PageUri)(r.Text.Trim, r.GetPageUri))
                        ' Each occurrence adds its location, so the same text twice on one page is
                        ' listed twice in the second dialog.
                        If Comments.ContainsKey(Title.Item1) Then
                            Comments(Title.Item1).Add(Title.Item2)
                        Else
                            Comments.Add(Title.Item1, New PageUri() {Title.Item2}.ToList)
                        End If
                    Next
                End With
            End With
        Next

        Dim Selector As New Selector(Of KeyValuePair(Of String, List(Of PageUri)))
        Dim Selection As KeyValuePair(Of String, List(Of PageUri))
        ' The first dialog lists the distinct texts sorted by key; the second lists one "Seite n"
        ' entry per place the chosen text occurs.
        If Selector.ShowDialog("Kommentare", Comments.OrderBy(Function(x) x.Key), Selection, "Key", SelectorBase.UserInputOptions.None).GetValueOrDefault Then
            Dim SelectedPage As Tuple(Of String, PageUri) = Nothing
            Dim Choices = (From x In Selection.Value Select New Tuple(Of String, PageUri)("Seite " & x.GetPageId(), x))
            Dim PageSelector As New Selector(Of Tuple(Of String, PageUri))
            ' A result of Nothing counts as False here, so cancelling either dialog leaves the
            ' view unchanged.
            If PageSelector.ShowDialog("Auswahl: " & Selection.Key, Choices, SelectedPage, "Item1", SelectorBase.UserInputOptions.None) Then
                CadEditorCommands.Goto.Execute(SelectedPage.Item2, Drawboard)
                Drawboard.ViewModel.MarkPoint(SelectedPage.Item2.Point)
            End If
        End If

        ' Returns the number of distinct comment texts, whatever the user picked.
        Return Comments.Count
    End Function

    <Description("InsertNextDP [Match Y/N] [Filter] (Plaziert das Element aus Filter auf dem nächsten Sockel ab dieser Seite)")>
    Public Function InsertNextDP(Param As String, Source As IEnumerable(Of ISelectable)) As Integer
        Dim Filter As New WireSocket.FilterInfo
        Filter.IsOutputOnly = False
        ' Any "y" or "Y" in the parameter turns on MatchY; without one, the filter keeps its other
        ' settings.
        If Not String.IsNullOrEmpty(Param) AndAlso Param.ToUpper.Contains("Y") Then
            Filter.MatchY = True
        End If
        ' Only the first selected PLC sub-part and its first socket are used; without either the
        ' command returns 0.
        Dim PLCPart As WSPart = GetSource(Source).OfType(Of WSPart).Where(Function(x) x.IsPLCSubPart).FirstOrDefault
        If PLCPart IsNot Nothing Then
            Dim SourceSocket As WireSocket = WireSocket.FromWSPart(PLCPart).FirstOrDefault
            If SourceSocket IsNot Nothing Then
                Dim Drawboard As WSCDrawBoard = GetDrawboard()
                Dim DestinationSocket As WireSocket = WireSocket.FromWSPage(Drawboard.ViewModel.Page).Where(Function(x) x.IsInput).Where(Filter.Matches).FirstOrDefault
                If DestinationSocket IsNot Nothing Then 'Only add a part to the current page if there is a possible connection available on the current page
                    Dim NewPart As WSPart = CType(WSDataObject.Create(SourceSocket.Part.ToArray, 0), WSPart)
                    ' The copy is shifted by the offset between the source socket and the
                    ' destination socket, so its socket lands on the free input.
                    NewPart.Move(DestinationSocket.Position.Relative(SourceSocket.Position))
                    ' The copy is wrapped in a fresh page built from the current page and inserted
                    ' through the drawboard.
                    Dim tempPage As WSPage = WSPage.CreateNew(Drawboard.ViewModel.Page)
                    tempPage.Insert(NewPart)
                    Drawboard.Insert(tempPage, Nothing)
                    Return 1 'Available socket found, done!
                Else
                    Dim CurrentPage As WSPage = Drawboard.ViewModel.Page
                    ' The search continues from the page after the current one, within the same
                    ' file name.
                    Dim Pages As List(Of PageFile) = CadAutomatics.Parse(Drawboard.Project, IO.Path.GetFileNameWithoutExtension(CurrentPage.Name), CurrentPage.Id.GetNextPage, True)
                    For Each Page In Pages
                        DestinationSocket = WireSocket.FromWSPage(Page.Page).Where(Function(x) x.IsInput).Where(Filter.Matches).FirstOrDefault
                        If DestinationSocket IsNot Nothing Then
                            Dim NewPart As WSPart = CType(WSDataObject.Create(SourceSocket.Part.ToArray, 0), WSPart)
                            NewPart.Move(DestinationSocket.Position.Relative(SourceSocket.Position))
                            CadEditorCommands.Goto.Execute(Page.Page.Id, Drawboard)
                            ' If Goto did not switch to the target page, nothing is inserted, so
                            ' the part never lands on the wrong page.
                            If Drawboard.ViewModel.Page.Id.ToUInt64 <> Page.Page.Id.ToUInt64 Then
                                Return 0
                            End If
                            Dim tempPage As WSPage = WSPage.CreateNew(Drawboard.ViewModel.Page)
                            tempPage.Insert(NewPart)
                            Drawboard.Insert(tempPage, Nothing)
                            Return 1 'Available socket found, done!
                        End If
                    Next
                End If
            End If
        End If
        Return 0
    End Function

    <Description("FindNextSocket [Enter] (Sucht im Plan nach dem nächsten Sockel und markiert ihn.)")>
    Public Function FindNextSocket(Param As String) As Integer
        Dim Drawboard As WSCDrawBoard = GetDrawboard()
        Dim CurrentPage As WSPage = Drawboard.ViewModel.Page
        ' The scan starts at the current page itself, unlike InsertNextDP, which skips it.
        Dim Pages As List(Of PageFile) = CadAutomatics.Parse(Drawboard.Project, IO.Path.GetFileNameWithoutExtension(CurrentPage.Name), CurrentPage.Id, True)
        For Each Page In Pages
            With Page
                Dim PageUri As PageUri = .Page.Id
                Dim IsCurrentPage As Boolean = Page.Page.Id.ToUInt64 = CurrentPage.Id.ToUInt64
                If IsCurrentPage Then
                    ' Only on the current page does the reference point become the current
                    ' position; the X filter below compares against it.
                    PageUri.Point = CurrentPage.Position
                End If
                ' On the current page only open ends after the current position are taken.
                Dim InputList As List(Of OpenEnd) = (From x In WSPageExtension.GetVerticalOpenEnds(Page.Page) Where x.Position.X >= PageUri.X AndAlso (Not IsCurrentPage OrElse x.Position.ToLinear > CurrentPage.Position.ToLinear) Order By x.Position.ToLinear).ToList
                ' The first page with a matching open end wins; its lowest ToLinear position is
                ' selected and marked, and the scan stops. The result is 0 whether or not one is
                ' found.
                If InputList.Count > 0 Then
                    CadEditorCommands.Goto.Execute(Page.Page.Id, Drawboard)
                    CurrentPage = Drawboard.ViewModel.Page
                    CurrentPage.Position = InputList.First.Position
                    Drawboard.ViewModel.MarkPoint(CurrentPage.Position)
                    Exit For
                End If
            End With
        Next
        Return 0
    End Function
    Public Function SocketType(Param As String) As Integer
        Dim Drawboard As WSCDrawBoard = GetDrawboard()
        ' Takes the first socket on the current page, marks it and shows its name; it returns 0 in
        ' both cases.
        Dim NextSocket As WireSocket = WireSocket.FromWSPage(Drawboard.ViewModel.Page).FirstOrDefault
        If NextSocket Is Nothing Then
            Return 0
        End If
        Drawboard.ViewModel.MarkPoint(NextSocket.Position)
        MsgBox(NextSocket.Name)
        Return 0
    End Function

    <Description("AlignPins [Pinausrichtung][Enter] (Richtet die Pins in der Selektion wie angegeben aus)")>
    Public Function AlignPins(Orientation As WSPin.PinOrientation) As Integer
        Dim ViewModel As WSCViewModel = GetDrawboard.ViewModel
        Dim PinGroups = ViewModel.GetSelectedPinGroups
        Dim I As Integer
        ' Every pin of every selected group gets the orientation, and the returned count is the
        ' number of pins changed.
        For Each Pin In PinGroups.SelectMany(Function(x) x)
            I += 1
            Pin.Orientation = Orientation
        Next
        ' Redraws only when at least one pin changed.
        If I > 0 Then
            ViewModel.Render()
        End If
        Return I
    End Function

    <Description("SetPLCByte [PLCByte][Enter] (Stellt das SPS-Byte der Pins in der Selektion wie angegeben ein)")>
    Public Function SetPLCByte(PLCByte As String) As Integer
        Dim ByteValue As Integer
        ' A parameter that is not an integer leaves all pins untouched.
        If Not Integer.TryParse(PLCByte, ByteValue) Then
            Return 0
        End If

        Dim PinGroups = GetDrawboard.ViewModel.GetSelectedPinGroups
        ' Pins are grouped by their parent part. Groups keep the order in which each part first
        ' appears, and numbering runs on across parts in that order.
        Dim ByteGroups = PinGroups.SelectMany(Function(x) x).GroupBy(Function(x) CType(x.Parent, WSPart))

        Dim ByteCalculation As Integer = ByteValue

        For Each MainPart In ByteGroups
            If MainPart.Key.IsPLCMainPart Then
                Dim DrawnPins As Integer = 0
                For Each Pin In MainPart
                    ' Pins without a name are neither renamed nor counted.
                    If Pin.Name <> String.Empty Then
                        DrawnPins += 1
                        Pin.Name = StringExtension.SetFirstNumericPart(Pin.Name, ByteCalculation, 0)
                        ' The check runs on the renamed pin. A dotted, bit-style name advances the
                        ' byte after every eighth named pin. Any other name advances the byte by 2
                        ' and restarts the bit count. Example: start 4, ten bit pins give pins 1-8
                        ' byte 4 and pins 9-10 byte 5.
                        If Pin.Name.Contains(".") Then
                            If DrawnPins Mod 8 = 0 Then
                                ByteCalculation += 1
                            End If
                        Else
                            ByteCalculation += 2
                            DrawnPins = 0
                        End If
                    End If
                Next
                ' A part that ends partway through a byte rounds up. In the example above, 10 Mod
                ' 8 = 2, so the next part starts at byte 6.
                If DrawnPins Mod 8 <> 0 Then
                    ByteCalculation += 1
                End If

            End If
        Next
        Return 0
    End Function

    <Description("Stretch [ElementStretch][Enter] (Zieht die Elemente der Selektion um den angegebenen Wert auseinander)")>
    Public Function Stretch(Param As String) As Integer
        Dim SelectedObjects As List(Of ISelectable) = GetSelection()
        Dim Drawboard As WSCDrawBoard = GetDrawboard()
        Dim ViewModel As WSCViewModel = Drawboard.ViewModel
        Dim SelectionRect As Rect = ViewModel.GetSelectionRect

        If SelectionRect.Width = 0 OrElse SelectionRect.Height = 0 Then
            Return 0
        End If
        Dim StretchValue As Integer
        If Not Integer.TryParse(Param, StretchValue) Then
            Return 0
        End If
        ' Division gives a Double, and CInt rounds half to even. So 25 becomes 20, 35 becomes 40,
        ' and anything from -5 to 5 becomes 0 and ends the command.
        StretchValue = CInt(StretchValue / 10) * 10
        If StretchValue = 0 Then
            Return 0
        End If

        Dim Parts As List(Of WSPart) = SelectedObjects.OfType(Of WSPart).ToList
        If Parts.Count = 0 Then
            Return 0
        End If

        Dim Pins As List(Of WSPin) = Parts.SelectMany(Function(x) x.Pins).ToList

        Dim FoundGroups As New List(Of List(Of WSPart))

        ' Each pass starts a group at the first remaining part. The loop ends only once
        ' FindPartConnections has emptied Parts.
        Do While Parts.Count > 0
            Dim Found As New List(Of WSPart)
            FoundGroups.Add(Found)
            Dim StartPart As WSPart = Parts.First
            FindPartConnections(SelectedObjects, Parts, Pins, Found, StartPart)
        Loop

        Dim PartBounds As New List(Of Rect)

        For Each Group In FoundGroups
            ' Each group's column runs from its leftmost part position to its rightmost part edge.
            Dim ColumnStartX As Integer = Integer.MaxValue
            Dim ColumnEndX As Integer = Integer.MinValue
            For Each Part In Group
                ColumnStartX = Math.Min(ColumnStartX, Part.AbsolutePosition.X)
                ColumnEndX = Math.Max(ColumnEndX, Part.AbsolutePosition.X + Part.Size.X)
            Next
            ' The column is widened by 5 on each side and spans the full selection height, so the
            ' intersection selection also catches elements that touch its edges. Its page units are
            ' turned into the screen units of SelectionRect, which New WSPoint(Point) turns back.
            PartBounds.Add(New Rect(New Point((ColumnStartX - 5) * WSCViewModel.cCoordFactor, SelectionRect.Top), New Point((ColumnEndX + 5) * WSCViewModel.cCoordFactor, SelectionRect.Bottom)))
        Next
        ' Positive values move columns from right to left, so a moved column never lands in a
        ' column still to be selected. With three columns and 20, the rightmost moves 40 and the
        ' middle 20, and the leftmost stays.
        If StretchValue > 0 Then
            Dim Index As Integer = PartBounds.Count - 1
            For Each PartBound In (From Element In PartBounds Order By -Element.Left)
                ViewModel.SetSelectionRect(New WSPoint(PartBound.TopLeft), New WSPoint(PartBound.BottomRight), SelectionMode.Intersection)
                ViewModel.MoveSelection(New WSPoint(CShort(Index * StretchValue), CShort(0)), True)
                Index -= 1
                If Index = 0 Then
                    Exit For
                End If
            Next
        Else
            ' Negative values move columns from left to right, skipping the leftmost. With three
            ' columns and -20, the middle moves -20 and the rightmost -40.
            Dim Index As Integer = 1
            For Each PartBound In (From Element In PartBounds Order By Element.Left Ascending).Skip(1)
                ViewModel.SetSelectionRect(New WSPoint(PartBound.TopLeft), New WSPoint(PartBound.BottomRight), SelectionMode.Intersection)
                ViewModel.MoveSelection(New WSPoint(CShort(Index * StretchValue), CShort(0)), True)
                Index += 1
            Next
        End If

        ' The whole selection is selected again, with its right edge widened by the total shift of
        ' the rightmost column (in page units, added after the corner is turned into them).
        ViewModel.SetSelectionRect(New WSPoint(SelectionRect.TopLeft), New WSPoint(SelectionRect.BottomRight).Absolute(New WSPoint(CShort((PartBounds.Count - 1) * StretchValue), CShort(0))), SelectionMode.Intersection)

        ViewModel.Render()
        ' Focus returns to the drawboard so keyboard input reaches the drawing after the command.
        GetDrawboard.Focus()
        Return 0
    End Function

#End Region

End Class
