' Extension methods on WSPart that find PLC marker texts, read a comma-separated address table and
' turn a part's input pins into PLCData records bound to reference texts. GetMyPLCData builds on
' GetPLCText, GetPLCSym and GetPLCAdress, and it adds missing reference texts to the part it
' reads, so calling it changes the part. Other helpers build a detached, rotated reference copy of
' a contact, a ten-entry numeric fingerprint used for similarity scoring, and text parameter
' updates from an article row. CompareRating relies on GetRating, and UpdateFromRow writes through
' SetTextParameter.
Imports Teldatra.CadLib
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Data.SQLite
Imports ImageLib

Public Module WSPartExtension
    ''' <summary>
    ''' Highest index of every rating array, so GetRating fills ten entries (0 to 9) and
    ''' CompareRating reads ten.
    ''' </summary>
    Const RatingLength As Integer = 9
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.IsPLCMainPart
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function IsPLCMainPart(ByVal Part As WSPart) As Boolean
        ' Only schema parts qualify, and any text child whose value merely begins with the marker
        ' counts, so longer values with that prefix also match.
        If Part.Mode <> WSPart.PartMode.Schema Then Return False
        Return Part.Children.Where(Function(x) TypeOf (x) Is WSText AndAlso DirectCast(x, WSText).Value.StartsWith("#lsps-m")).Any
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.IsPLCSubPart
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function IsPLCSubPart(ByVal Part As WSPart) As Boolean
        If Part.Mode <> WSPart.PartMode.SubPart Then Return False
        ' Unlike the main-part check, the marker text must match exactly.
        Return Part.Children.Where(Function(x) TypeOf (x) Is WSText AndAlso DirectCast(x, WSText).Value = "#lsps-s").Any
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetPLCAdress
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetPLCAdress(ByVal Part As WSPart) As Integer(,)
        ' IndexOf = 0 means the value begins with the marker; the first such text wins, and
        ' without one the caller gets Nothing.
        Dim AdrText As WSText = (From x In Part.Children.OfType(Of WSText)() Where x.Value.IndexOf("#lsps-adr") = 0).FirstOrDefault
        If AdrText Is Nothing Then Return Nothing
        ' Substring(9) skips the nine-character marker, and the remainder is split on commas into
        ' values grouped three per row.
        Dim AdrValues() As String = AdrText.Value.Substring(9).Split(",")
        ' Row count from the last index: six values give upper bound 5, 5/3 + 0.49 = 2.16, rounded
        ' to 2, minus 1, so rows 0 to 1; three values give exactly one row.
        Dim res_data(Math.Round((AdrValues.GetUpperBound(0) / 3) + 0.49) - 1, 2) As Integer
        Dim ap As Integer = -1
        Dim iMax As Integer = AdrValues.GetUpperBound(0)
        For n As Integer = 0 To res_data.GetUpperBound(0)
            For n1 As Integer = 0 To 2
                ap += 1
                If ap > iMax Then Exit For
                ' Each string is converted to Integer on assignment, so a non-numeric entry
                ' throws; cells left when values run out stay 0.
                res_data(n, n1) = AdrValues(ap)
            Next
        Next
        Return res_data
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetPLCText
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetPLCText(ByVal Part As WSPart) As WSText
        ' Matches a text whose "sps-text" starts at index 2, i.e. after a two-character prefix;
        ' returns the first match or Nothing.
        Return (From x As WSDataObject In Part.Children Where TypeOf (x) Is WSText AndAlso DirectCast(x, WSText).Value.IndexOf("sps-text") = 2 Select CType(x, WSText)).FirstOrDefault
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetPLCSym
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetPLCSym(ByVal Part As WSPart) As WSText
        ' Same rule as GetPLCText, but for "sps-sym".
        Return (From x As WSDataObject In Part.Children Where TypeOf (x) Is WSText AndAlso DirectCast(x, WSText).Value.IndexOf("sps-sym") = 2 Select CType(x, WSText)).FirstOrDefault
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetMyPLCData
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetMyPLCData(ByVal Part As WSPart) As List(Of PLCData)
        If Part Is Nothing Then Return Nothing
        Dim Lines = From pins In Part.Pins Where pins.Mode = WSPin.PinMode.Input Select pins
        ' Returns Nothing when the part has no input pins, no PLC text template (checked next) or
        ' no address table.
        If Lines.Any = False Then Return Nothing
        Dim myText = GetPLCText(Part)
        If myText Is Nothing Then Return Nothing
        Dim myStream As New MemoryStream
        Dim Writer As New BinaryWriter(myStream)
        ' The template is serialized to bytes so that each missing reference text below can be
        ' built as a new WSText from the same data.
        myText.WriteSubPart(Writer)
        Writer.Flush()
        Dim myTextObj As Byte() = myStream.ToArray()
        Writer.Close()
        myStream.Close()
        ' Offset of the template from the first input pin; it is reapplied to every pin to find or
        ' place that pin's text.
        Dim myDeltaPosition = myText.Position.Relative(Lines.First.Position)
        Dim TextMax As Integer = WSTextExtension.TextLength(myText)
        Dim MultiLine As Boolean = WSTextExtension.MultiLine(myText)
        Dim AlignCenter As Boolean = WSTextExtension.AlignCenter(myText)
        Dim Datas As New List(Of PLCData)
        '----------- Suche nach SYM-Text
        Dim mySYM = GetPLCSym(Part)
        Dim myTextSym() As Byte = Nothing
        Dim mySYMDeltaPosition As WSDataObject.WSPoint
        ' The symbol text is optional; its offset is only assigned here and only read when mySYM
        ' is present.
        If mySYM IsNot Nothing Then
            myStream = New MemoryStream
            Writer = New BinaryWriter(myStream)
            mySYM.WriteSubPart(Writer)
            Writer.Flush()
            myTextSym = myStream.ToArray()
            Writer.Close()
            myStream.Close()
            mySYMDeltaPosition = mySYM.Position.Relative(Lines.First.Position)
        End If
        '-----------------------------------------------------------------------
        Dim AdrTable = GetPLCAdress(Part)
        If AdrTable IsNot Nothing Then
            Dim EnumLine As System.Collections.Generic.IEnumerator(Of WSPin) = Lines.GetEnumerator
            If Not EnumLine.MoveNext Then Return Nothing
            For Adr As Integer = 0 To AdrTable.GetUpperBound(0)
                ' Column 0 of a row is how many records that row yields, column 1 how many pins
                ' each takes; column 2 is not read here.
                For n As Integer = 1 To AdrTable(Adr, 0)
                    ' A reference text already sitting at the template offset from the current pin
                    ' is reused, so repeated calls do not add duplicates.
                    Dim myTextOld As WSText = (From text As WSDataObject In Part.Children Where TypeOf text Is WSText AndAlso DirectCast(text, WSText).Id = WSDataObject.TextParameters.Reference AndAlso text.Position.Equals(myDeltaPosition.Absolute(EnumLine.Current.Position))).Select(Function(x) DirectCast(x, WSText)).FirstOrDefault
                    Dim mySymOld As WSText = Nothing
                    If mySYM IsNot Nothing Then
                        mySymOld = (From text As WSDataObject In Part.Children Where TypeOf text Is WSText AndAlso DirectCast(text, WSText).Id = WSDataObject.TextParameters.Reference AndAlso text.Position.Equals(mySYMDeltaPosition.Absolute(EnumLine.Current.Position))).Select(Function(x) DirectCast(x, WSText)).FirstOrDefault
                    End If
                    Dim myPLCData As PLCData
                    If myTextOld Is Nothing Then
                        ' When no text exists at that spot, a blank visible reference text is
                        ' built from the template bytes and added to the part's children.
                        myTextOld = New WSText(Part.Position, myTextObj, 0)
                        myTextOld.Id = WSDataObject.TextParameters.Reference
                        myTextOld.Position = EnumLine.Current.Position.Absolute(myDeltaPosition)
                        myTextOld.Visible = True
                        myTextOld.Value = ""
                        Part.Children.Add(myTextOld)
                    End If
                    If mySymOld Is Nothing AndAlso mySYM IsNot Nothing Then
                        mySymOld = New WSText(Part.Position, myTextSym, 0)
                        mySymOld.Id = WSDataObject.TextParameters.Reference
                        mySymOld.Position = EnumLine.Current.Position.Absolute(mySYMDeltaPosition)
                        mySymOld.Visible = True
                        mySymOld.Value = ""
                        Part.Children.Add(mySymOld)
                    End If
                    ' MemberCount counts down within a row: for a row (3, 2, 0) the three records
                    ' get 3, 2 and 1.
                    myPLCData = New PLCData(Part, myTextOld, mySymOld) With {.TextLength = TextMax, .MultiLine = MultiLine, .AlignCenter = AlignCenter, .MemberCount = AdrTable(Adr, 0) - n + 1}
                    ' One record takes the next AdrTable(Adr, 1) input pins in order. If that count is
                    ' 0, the pin does not advance and the next record lands on the same pin.
                    For ap As Integer = 1 To AdrTable(Adr, 1)
                        myPLCData.Pins.Add(EnumLine.Current)
                        If EnumLine.MoveNext = False Then
                            Datas.Add(myPLCData)
                            ' Running out of input pins ends the whole method early, after keeping
                            ' the record being filled.
                            Return Datas
                        End If
                    Next
                    Datas.Add(myPLCData)
                Next
            Next
            ' Example: row (2, 4, 0) with ten input pins gives records on pins 1-4 and 5-8; pins 9
            ' and 10 get no record.
            Return Datas
        End If
        Return Nothing
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetTargetText
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetTargetText(ByVal Part As WSPart) As String
        ' The cast throws if the part's parent is not a WSPage.
        Dim myPage As WSPage = DirectCast(Part.Parent, WSPage)
        Dim myTarget As WSDataObject.PageUri = myPage.Id
        ' The target point is the part's reference point made absolute, so the path points at that
        ' spot on the page.
        myTarget.Point = Part.Position.Absolute(Part.Reference)
        Return myTarget.GetPagePath(myPage)
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.SetTextParameter
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Sub SetTextParameter(ByVal Obj As WSPart, ByVal Parameter As WSDataObject.TextParameters, ByVal NewValue As String)
        Dim myText As WSText = Obj.GetTextParameter(Parameter)
        If myText IsNot Nothing Then
            ' An empty or missing value on an existing text becomes a hidden "-" rather than an
            ' empty string.
            If NewValue Is Nothing OrElse NewValue.Length = 0 Then
                myText.Value = "-"
                myText.Visible = False
            Else
                ' "\n" here is the two characters backslash and n, not a line break; each such
                ' pair becomes CRLF.
                myText.Value = NewValue.Replace("\n", vbCrLf)
            End If
        Else
            ' A newly created parameter always starts hidden; a null value is stored as an empty
            ' string, not "-".
            myText = Obj.CreateTextParameter(Parameter)
            myText.Value = If(NewValue, String.Empty).Replace("\n", vbCrLf)
            myText.Visible = False
        End If
    End Sub
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetContactMirror
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetContactMirror(ByVal Part As WSPart, ByVal PagePath As String) As WSPart
        Dim myPage As WSPage = WSPage.CreateNew()
        ' Writing the part into a new page and reopening it from bytes yields a copy, so the
        ' changes below never touch the caller's part.
        myPage = WSPage.Open(New MemoryStream(myPage.ToArray({Part})))
        ' If the reopened page holds no part, the mirror cannot be built and Nothing is returned.
        Part = myPage.Children.OfType(Of WSPart)().FirstOrDefault
        If Part Is Nothing Then Return Nothing
        ' Rotates around the middle of the part's right edge.
        Part.Rotate(Part.Position.Absolute(New WSDataObject.WSPoint(Part.Size.X, Part.Size.Y / 2)))
        ' The label is pushed left by 6 units per character plus 12, e.g. a five-character path
        ' puts it at X = -42, vertically centred.
        Part.Id.Position = New WSDataObject.WSPoint(-12 - PagePath.Length * 6, CShort(Part.Size.Y / 2))
        Part.Id.FontSize = 6
        Part.Id.Padding = WSText.TextPadding.Left_and_Right
        Part.Id.Orientation = WSText.TextOrientation.Horizontal
        Part.Id.Value = PagePath
        Part.Name.Visible = True
        Part.Name.Value = String.Empty
        Part.Mode = WSPart.PartMode.ReferencePart
        ' Every plain text child is dropped, so only the Id and Name settings above carry text
        ' into the mirror.
        Part.Children.RemoveAll(Function(x) TypeOf (x) Is WSText)
        Dim NumberOffset As New WSDataObject.WSPoint(-6, -2)
        For Each pin In Part.Pins
            pin.Orientation = WSPin.PinOrientation.Right
            ' All pin number texts share the same fixed offset once every pin faces right.
            pin.GetNumberText.Position = NumberOffset
            pin.GetNameText.Visible = True
            pin.GetNameText.Value = String.Empty
        Next
        ' Taking the part off the scratch page before returning it.
        myPage.Children.Remove(Part)
        Return Part
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.CompareRating
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function CompareRating(ByVal Part As WSPart, ByVal Array As Integer()) As Double
        Dim PartRating() As Integer = GetRating(Part)
        Dim myRating As Double
        ' Runs from 0 to RatingLength inclusive, i.e. ten entries, so the passed array needs at
        ' least ten elements.
        For n As Integer = 0 To RatingLength
            If Array(n) > PartRating(n) Then
                '0 .. 10000
                myRating += (Array(n) - PartRating(n))
            Else
                myRating += (PartRating(n) - Array(n))
            End If
        Next
        ' The ten differences are summed and divided by RatingLength (9); e.g. a single difference
        ' of 18 gives 2.0, and identical fingerprints give 0, so smaller means more alike.
        Return myRating / RatingLength
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.GetRating
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Function GetRating(ByVal Part As WSPart) As Integer()
        Dim myRating(RatingLength) As Integer
        '0     .. 10000   Größe X
        myRating(0) = Part.Size.X >> 2
        '1     .. 5000    Größe Y
        myRating(1) = Part.Size.Y >> 2
        '2     .. 25500   Id
        myRating(2) = AscW(Regex.Replace(Part.Id.Value, "[\.\-\da-z]", "") & " ")
        '3     .. 255     Name
        myRating(3) = Part.Name.Value.Length
        '4     .. 255*2   Rechtecke
        myRating(4) = (From obj In Part.Children Where TypeOf (obj) Is WSRect Select obj).Count << 1
        '5     .. 255*2   Linien
        myRating(5) = (From obj In Part.Children Where TypeOf (obj) Is WSLine Select obj).Count << 1
        '6     .. 255     Texte
        myRating(6) = (From obj In Part.Children Where TypeOf (obj) Is WSText Select obj).Count
        '7     .. 255     Pins
        myRating(7) = Part.Pins.Count >> 1
        '8     .. 255     x-Pos
        myRating(8) = Part.Position.X >> 7
        '9     .. 255     y-pos
        myRating(9) = Part.Position.Y >> 7
        Return myRating
    End Function
    '--------------------------------------------------------------------------------------------------------------------
    '   WSPart.UpdateFromRow
    '--------------------------------------------------------------------------------------------------------------------
    <Runtime.CompilerServices.Extension()>
    Public Sub UpdateFromRow(ByVal Part As WSPart, ByVal Row As Cables.ArticleFilterRow)
        ' Name text gets the same backslash-n to CRLF replacement as SetTextParameter.
        Part.Name.Value = Row.Bauteilname.Replace("\n", vbCrLf)
        If Row.IsArtikelNull = False Then
            SetTextParameter(Part, WSDataObject.TextParameters.Article, Row.Artikel)
        Else
            ' Passing "-" instead of an empty string keeps an existing text's visibility, whereas
            ' an empty value would hide it; a newly created text is hidden either way.
            SetTextParameter(Part, WSDataObject.TextParameters.Article, "-")
        End If
        If Row.IsText2Null = False Then
            SetTextParameter(Part, WSDataObject.TextParameters.ArtikelText, Row.Text2)
        Else
            SetTextParameter(Part, WSDataObject.TextParameters.ArtikelText, "-")
        End If
    End Sub

End Module
