Imports System.Text
Imports System.Windows
Imports System.Windows.Media

Public Module StringExtension

    ''' <summary>
    ''' Truncates a string to the given length.
    ''' </summary>
    ''' <param name="value">The string to truncate.</param>
    ''' <param name="maxLength">The length to truncate at.</param>
    ''' <returns>If <paramref name="value" /> is <c>null</c>, <c>null</c>; if <paramref name="value" /> is shorter than <paramref name="maxLength" />, <paramref name="value" />; otherwise, <paramref name="value" /> truncated to <paramref name="maxLength" /> characters.
    ''' </returns>
    <System.Runtime.CompilerServices.Extension> _
    Public Function Truncate(value As String, maxLength As Integer) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        ' A negative maxLength makes Substring throw.
        If value.Length <= maxLength Then
            Return value
        End If

        Return Value.Substring(0, maxLength)
    End Function

    ''' <summary>
    ''' Wraps at the last space in each maxlength window and keeps that space at the line end. A
    ''' window with no space is cut hard. Example with 5: "aaa bbb ccc" gives "aaa ", "bbb ", "ccc".
    ''' </summary>
    <System.Runtime.CompilerServices.Extension> _
    Public Function BreakLine(text As String, maxlength As Integer) As String
        If text Is Nothing Then
            Return Nothing
        End If

        If text.Length <= maxlength Then
            Return text
        End If

        Dim output As New Text.StringBuilder()
        ' A single Replace pass only halves longer runs of spaces, so four spaces become two.
        Dim remaining As String = text.Replace(vbCrLf, " ")
        remaining = remaining.Replace("  ", " ")

        Do While remaining.Length > maxlength
            Dim line As String = remaining.Substring(0, maxlength)
            Dim lastSpace As Integer = line.LastIndexOf(" "c)
            If lastSpace = -1 Then
                output.Append(line)
                output.AppendLine()
                remaining = remaining.Substring(maxlength)
            Else
                output.Append(line.Substring(0, lastSpace + 1))
                output.AppendLine()
                remaining = remaining.Substring(lastSpace + 1)
            End If
        Loop

        output.Append(remaining)
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Once a line reaches maxlength, CRLF is inserted at the last recorded break point, which is a
    ''' space or a mark from DefaultNonWordCharacters. A break at a space drops that space. The line
    ''' may run past maxlength until the next space or mark.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension> _
    Public Function BreakLineEx(Byval text As String, maxlength As Integer) As String
        If text Is Nothing Then
            Return Nothing
        End If

        If text.Length <= maxlength Then
            Return text
        End If

        Dim output As New Text.StringBuilder()
        ' breakpoint is an index into output, and 0 doubles as "none", so a break before the first
        ' character is never used. appendpoint marks a break point on a space, which is removed
        ' when the break is inserted.
        Dim breakpoint As Integer = 0
        Dim appendpoint As Boolean = False
        Dim linelength As Integer = 0

        text = text.Replace(vbCrLf, " ").Replace("  ", " ")

        For i As Integer = 0 To text.Length - 1
            Dim c As Char = text(i)
            If Char.IsWhiteSpace(c) Then
                If (linelength >= maxlength) Then
                    If breakpoint = 0 Then
                        ' With no break point on this line, the space itself is replaced by the
                        ' line break.
                        output.Append(vbCrLf)
                        linelength = 0
                        breakpoint = 0
                        appendpoint = True
                    Else
                        output.Insert(breakpoint, vbCrLf)
                        If appendpoint Then
                            output.Remove(breakpoint + 2, 1)
                        End If
                        ' This counts the characters after the break. Example: "abc def" with
                        ' break point 3 becomes "abc\r\ndef" (length 8), so 8 - 3 - 2 = 3.
                        linelength = output.Length - breakpoint - 2
                        breakpoint = output.Length
                        appendpoint = True
                        output.Append(" "c)
                    End If
                Else
                    breakpoint = output.Length
                    appendpoint = True
                    output.Append(" "c)
                    linelength += 1
                End If
            Else
                If DefaultNonWordCharacters.Contains(c) Then
                    If (linelength >= maxlength) Then
                        If breakpoint = 0 Then
                            output.Append(c)
                            output.Append(vbCrLf)
                            linelength = 0
                            breakpoint = 0
                            appendpoint = False
                        Else
                            output.Insert(breakpoint, vbCrLf)
                            If appendpoint Then
                                output.Remove(breakpoint + 2, 1)
                            End If
                            linelength = output.Length - breakpoint - 2
                            output.Append(c)
                            If breakpoint < output.Length - 2 Then
                                breakpoint = output.Length
                                appendpoint = False
                            End If
                        End If
                    Else
                        output.Append(c)
                        ' A mark within two characters of the last break point does not move it,
                        ' so a dash directly after a space stays with the word that follows.
                        If breakpoint < output.Length - 2 Then
                            breakpoint = output.Length
                            appendpoint = False
                        End If
                        linelength += 1
                    End If
                Else
                    output.Append(c)
                    linelength += 1
                End If
            End If

        Next

        ' Only one more break is added here for the remaining text.
        If (linelength >= maxlength) Then
            If breakpoint > 0 Then
                output.Insert(breakpoint, vbCrLf)
                If appendpoint Then
                    output.Remove(breakpoint + 2, 1)
                End If
            End If
        End If

        Return output.ToString()
    End Function

    ''' <summary>
    ''' Ähnlich BreakLineEx, jedoch wird hier auf eine maximale Textbreite umgebrochen.
    ''' </summary>
    <Runtime.CompilerServices.Extension> _
    Public Function BreakLineToWidth(text As String, Width As Double, Typeface As Windows.Media.Typeface, FontSize As Double) As String
        If text Is Nothing Then
            Return Nothing
        End If

        Dim textExtended As String = text.Replace(vbCrLf, " ").Replace("  ", " ")
        ' The fitting character count is measured on the start of the whole text and then used as
        ' a fixed count for every line. The wrapping below matches BreakLineEx.
        Dim maxCharacters As Integer = GetBreakPoint(textExtended, Width, Typeface, FontSize)

        ' Unlike BreakLineEx, this check runs after line breaks and double spaces are reduced, so
        ' a short text comes back normalised.
        If textExtended.Length <= maxCharacters Then
            Return textExtended
        End If

        Dim output As New Text.StringBuilder()
        Dim breakpoint As Integer = 0
        Dim appendpoint As Boolean = False
        Dim linelength As Integer = 0

        For i As Integer = 0 To textExtended.Length - 1
            Dim c As Char = textExtended(i)
            If Char.IsWhiteSpace(c) Then
                If (linelength >= maxCharacters) Then
                    If breakpoint = 0 Then
                        output.Append(vbCrLf)
                        linelength = 0
                        breakpoint = 0
                        appendpoint = True
                    Else
                        output.Insert(breakpoint, vbCrLf)
                        If appendpoint Then
                            output.Remove(breakpoint + 2, 1)
                        End If
                        linelength = output.Length - breakpoint - 2
                        breakpoint = output.Length
                        appendpoint = True
                        output.Append(" "c)
                    End If
                Else
                    breakpoint = output.Length
                    appendpoint = True
                    output.Append(" "c)
                    linelength += 1
                End If
            Else
                If DefaultNonWordCharacters.Contains(c) Then
                    If (linelength >= maxCharacters) Then
                        If breakpoint = 0 Then
                            output.Append(c)
                            output.Append(vbCrLf)
                            linelength = 0
                            breakpoint = 0
                            appendpoint = False
                        Else
                            output.Insert(breakpoint, vbCrLf)
                            If appendpoint Then
                                output.Remove(breakpoint + 2, 1)
                            End If
                            linelength = output.Length - breakpoint - 2
                            output.Append(c)
                            If breakpoint < output.Length - 2 Then
                                breakpoint = output.Length
                                appendpoint = False
                            End If
                        End If
                    Else
                        output.Append(c)
                        If breakpoint < output.Length - 2 Then
                            breakpoint = output.Length
                            appendpoint = False
                        End If
                        linelength += 1
                    End If
                Else
                    output.Append(c)
                    linelength += 1
                End If
            End If

        Next

        If (linelength >= maxCharacters) Then
            If breakpoint > 0 Then
                output.Insert(breakpoint, vbCrLf)
                If appendpoint Then
                    output.Remove(breakpoint + 2, 1)
                End If
            End If
        End If

        Return output.ToString()
    End Function

    ''' <summary>
    ''' Returns the Last Breakpoint
    ''' </summary>
    Private Function GetBreakPoint(Text As String, Width As Double, Typeface As Windows.Media.Typeface, FontSize As Double) As Integer
        ' Counts the leading characters whose summed widths fit, and gives 0 when even the first
        ' is too wide. Each character is measured alone, so kerning between characters is not
        ' included.
        Dim Currentwidth = 0R
        Dim Lastbreak = 0

        Width = Width * 0.68
        For Each ch In text
            Currentwidth += New FormattedText(ch, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                                                  Typeface, FontSize,
                                                  Brushes.Black).WidthIncludingTrailingWhitespace

            If Currentwidth > Width Then Return Lastbreak
            Lastbreak = Lastbreak + 1
        Next

        Return Lastbreak
    End Function

    ''' <summary>
    ''' Ersetzt alle Zahlen in einem String durch die angegebene Zahl. Dabei wird nur der erste Block ersetzt.
    ''' </summary>
    ''' <param name="Text">String, welcher durchsucht wird.</param>
    ''' <param name="NewNumber">Der String mit der Nummer, welche alle ersetzen wird.</param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension> _
    Public Function ChangeNumber(Text As String, NewNumber As String) As String
        ' Each digit run becomes NewNumber, and everything after it up to the next space is
        ' dropped, including further digits. Example with "5": "Item 12a 7" gives "Item 5 5", and
        ' "a1b2" gives "a5".
        Dim Numeric As Boolean = False
        Dim NewText As Text.StringBuilder = New Text.StringBuilder

        For Each Chr As Char In Text
            If IsNumber(Chr) Then
                If Numeric = False Then 'es ist die erste Zahl
                    NewText.Append(NewNumber)
                End If
                Numeric = True
            ElseIf Numeric = False OrElse Chr = " "c Then
                NewText.Append(Chr)
                Numeric = False
            End If
        Next

        Return NewText.ToString
    End Function

    ''' <summary>
    ''' Fügt eine Offset zur letzten Nummer des Strings.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="intNumeric">Offset, welcher am letzten Block addiert wird.</param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension> _
    Public Function AddNumeric(Text As String, intNumeric As Integer, Optional PadWidth As Integer = 0) As String
        If String.IsNullOrEmpty(Text) Then
            Return Text
        End If

        ' Scans backwards for the last run of ASCII digits. intStart ends at the run's first
        ' digit.
        Dim intEnd As Integer = -1
        Dim intStart As Integer
        For i As Integer = Text.Length - 1 To 0 Step -1
            Dim n As Integer = AscW(Text(i))
            If n >= 48 AndAlso n <= 57 Then
                If intEnd = -1 Then
                    intEnd = i
                End If
                intStart = i
            Else
                If intEnd <> -1 Then
                    Exit For
                End If
            End If
        Next

        If intEnd <> -1 Then
            ' A run longer than Integer allows makes Integer.Parse throw.
            Dim iNum As Integer = Integer.Parse(Text.Substring(intStart, intEnd - intStart + 1)) + intNumeric
            ' A negative result leaves the text unchanged. PadWidth only pads, and the old zeros
            ' are not kept. Example with PadWidth 4: "A/0009" + 1 gives "A/0010". With 0 it gives
            ' "A/10".
            If iNum >= 0 Then
                Return Text.Substring(0, intStart) & iNum.ToString.PadLeft(PadWidth, "0"c) & Text.Substring(intEnd + 1, Text.Length - intEnd - 1)
            End If
        End If

        Return Text
    End Function

    ''' <summary>
    ''' Sets the first numeric part of a Text to the given value.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="intNumeric"></param>
    ''' <param name="PadWidth"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension> _
    Public Function SetFirstNumericPart(Text As String, intNumeric As Integer, Optional PadWidth As Integer = 0) As String
        If String.IsNullOrEmpty(Text) Then
            Return Text
        End If

        ' Only the first run of ASCII digits is replaced, whatever its value. Example: "R7-12"
        ' with 3 and PadWidth 2 gives "R03-12".
        Dim intStart As Integer = -1
        Dim intEnd As Integer
        For i As Integer = 0 To Text.Length - 1
            Dim n As Integer = AscW(Text(i))
            If n >= 48 AndAlso n <= 57 Then
                If intStart = -1 Then
                    intStart = i
                End If
                intEnd = i
            Else
                If intStart <> -1 Then
                    Exit For
                End If
            End If
        Next

        If intStart <> -1 Then
            Return Text.Substring(0, intStart) & intNumeric.ToString.PadLeft(PadWidth, "0"c) & Text.Substring(intEnd + 1, Text.Length - intEnd - 1)
        End If

        Return Text

    End Function

    ''' <summary>
    ''' Ändert den angegebenen Nummernteil um von Text um den gegebenen Wert. Es kann eine Position angegeben werden. Der erste Nummernblock ist 0. Der 2. 1. Usw. Negative Zahlen zählen vom Ende her.
    ''' </summary>
    ''' <param name="Text">Der Text</param>
    ''' <param name="Value">Änderung</param>
    ''' <param name="position">Position des Nummernteiles. Achtung: bei 0 wird der Text Unverändert zurück gegeben.</param>
    ''' <param name="modifyFunc">Funktion, welche für die Veränderung des Nummernteiles aufgereuf wird. Wird der Wert 0 angegeben, wird auch modifyFunc nicht aufgerufen.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension> _
    Public Function ChangeNumericPart(Text As String, Value As Integer, position As Integer,
                                      modifyFunc As Func(Of String, Integer, String)) As String
        If String.IsNullOrEmpty(Text) Then
            Return Text
        End If

        If position = 0 Then
            Return Text
        End If

        ' p counts runs down, or up from the end. 1 selects the first run, 2 the second, -1 the
        ' last and -2 the one before it.
        Dim p As Integer = position
        Dim intEnd As Integer = -1
        Dim intStart As Integer = -1

        If position > 0 Then
            For i As Integer = 0 To Text.Length - 1
                Dim n As Integer = AscW(Text(i))

                If n >= 48 AndAlso n <= 57 Then
                    If intStart = -1 Then
                        intStart = i
                        p -= 1
                    End If
                    intEnd = i
                Else
                    If intStart <> -1 AndAlso p = 0 Then
                        Exit For
                    Else
                        ' A non-digit that does not end the selected run discards the run just
                        ' passed.
                        intStart = -1
                        intEnd = -1
                    End If
                End If
            Next
        Else
            For i As Integer = Text.Length - 1 To 0 Step -1
                Dim n As Integer = AscW(Text(i))

                If n >= 48 AndAlso n <= 57 Then
                    If intEnd = -1 Then
                        intEnd = i
                        p += 1
                    End If
                    intStart = i
                Else
                    If intEnd <> -1 AndAlso p = 0 Then
                        Exit For
                    Else
                        intStart = -1
                        intEnd = -1
                    End If
                End If
            Next
        End If

        If intStart <> -1 AndAlso p = 0 Then
            ' modifyFunc gets the digits as written, leading zeros included, together with Value.
            Return Text.Substring(0, intStart) & modifyFunc.Invoke(Text.Substring(intStart, intEnd - intStart + 1), Value) & Text.Substring(intEnd + 1, Text.Length - intEnd - 1)
        End If

        Return Text
    End Function

    ''' <summary>
    ''' The value of the first numeric part of a Text, so "-12K3" gives 12; 0 when it has none.
    ''' </summary>
    <Runtime.CompilerServices.Extension> _
    Public Function GetIntValue(Text As String) As Integer
        If String.IsNullOrEmpty(Text) Then Return 0
        Dim Digits As New String(Text.SkipWhile(Function(c) c < "0"c OrElse c > "9"c).TakeWhile(Function(c) c >= "0"c AndAlso c <= "9"c).ToArray)
        Return If(Digits.Length = 0, 0, Integer.Parse(Digits))
    End Function

    ''' <summary>
    ''' Liefert die letzte Nummer des Textes. Wird keine gefunden, wird String.Empty zurück gegeben.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension> _
    Public Function GetLastNumericPart(Text As String) As String
        If String.IsNullOrEmpty(Text) Then
            Return String.Empty
        End If

        ' Digits are returned as written with leading zeros kept, so "Pos 007" gives "007".
        Dim intEnd As Integer = -1
        Dim intStart As Integer
        For i As Integer = Text.Length - 1 To 0 Step -1
            Dim n As Integer = AscW(Text(i))
            If n >= 48 AndAlso n <= 57 Then
                If intEnd = -1 Then
                    intEnd = i
                End If
                intStart = i
            Else
                If intEnd <> -1 Then
                    Exit For
                End If
            End If
        Next

        If intEnd <> -1 Then
            Return Text.Substring(intStart, intEnd - intStart + 1)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Dies erstellt einen String, so dass Zahlen immer 4 Stellen umfassen. Dies ermöglicht einen korrekten Sortierung. Zum Beispiel 1/25, 1/8, 1/8/10 werden zu 0100/0025, 0100/0008, 0100/0008/0010 ergänzt. So stehen auch Listeneinträge beim Sortieren am Richtigen Index.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension> _
    Public Function BuildIdSort(Text As String) As String
        ' Runs longer than four digits keep their length, so ordering holds only for runs up to
        ' four digits. Example: "1/8/10" gives "0001/0008/0010".
        Dim numerisch As Boolean = False
        Dim strSort As New StringBuilder
        Dim strTemp As String = String.Empty

        For Each s As Char In Text
            If numerisch Then
                If Not IsNumber(s) Then
                    numerisch = False
                    strSort.Append(strTemp.PadLeft(4, "0"c))
                    strTemp = s
                Else
                    strTemp = String.Concat(strTemp, s)
                End If

            Else
                If IsNumber(s) Then
                    numerisch = True
                    strSort.Append(strTemp)
                    strTemp = s
                Else
                    strTemp = String.Concat(strTemp, s)
                End If
            End If
        Next
        If numerisch Then
            strSort.Append(strTemp.PadLeft(4, "0"c))
        Else
            strSort.Append(strTemp)
        End If

        Return strSort.ToString
    End Function

    ''' <summary>
    ''' Break-after marks for BreakLineEx, BreakLineToWidth and CropWholeWords. This same set
    ''' instance is used when CropWholeWords gets no set.
    ''' </summary>
    Private ReadOnly DefaultNonWordCharacters As HashSet(Of Char) = New HashSet(Of Char)(",.:;-")

    ''' <summary>
    ''' Crops a string to the given length at the end of the nearest word.
    ''' </summary>
    ''' <param name="value">The string to crop.</param>
    ''' <param name="length">The length to crop to.</param>
    ''' <param name="nonWordCharacters">Characters that do not form part of a word.</param>
    ''' <returns>If <paramref name="value" /> is <c>null</c>, <c>null</c>; otherwise, returns <paramref name="value" /> cropped to the given <paramref name="length" /> at the end of the nearest word.</returns>
    ''' <remarks>The method will start at <paramref name="length" /> and then work down the string until it reaches a character in <paramref name="nonWordCharacters" /> (or whitespace).  Should the method reach the beginning of the string, it will go back up returning the entire first word or an empty string if the first character is in <paramref name="nonWordCharacters" />.</remarks>
    <Runtime.CompilerServices.Extension> _
    Public Function CropWholeWords(value As String, length As Integer,
        Optional nonWordCharacters As HashSet(Of Char) = Nothing) As String

        If value Is Nothing Then
            Throw New ArgumentNullException("value")
        End If

        If length < 0 Then
            Throw New ArgumentException("Negative values not allowed.", "length")
        End If

        If nonWordCharacters Is Nothing Then
            nonWordCharacters = DefaultNonWordCharacters
        End If

        If length >= value.Length Then
            Return value
        End If

        ' Indices from length down to 1 are tested, and value(length) exists because length <
        ' value.Length here. A break is whitespace, or a non-word mark followed by whitespace or
        ' the end. The result stops before it, so "ab. cd" cropped to 2 gives "ab".
        Dim breakpoint = length
        For i = breakpoint To 1 Step -1
            If Char.IsWhiteSpace(value(i)) OrElse
              nonWordCharacters.Contains(value(i)) AndAlso
              (value.Length = i + 1 OrElse Char.IsWhiteSpace(value(i + 1))) Then
                Exit For
            Else
                breakpoint -= 1
            End If
        Next
        ' With no break at index 1 or above, the text is cut hard at length, possibly mid-word.
        ' value(0) is never tested, and length 0 gives an empty string.
        If breakpoint = 0 Then
            breakpoint = length
        End If

        Return value.Substring(0, breakpoint)
    End Function

    ''' <summary>
    ''' Only the first character is tested, and only ASCII 0 to 9 count. AscW throws on an empty
    ''' string.
    ''' </summary>
    <Runtime.CompilerServices.Extension> _
    Public Function IsNumber(Value As String) As Boolean
        Dim Chr As Integer = AscW(Value)
        If Chr >= 48 AndAlso Chr <= 57 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Also true for the ASCII hyphen-minus (45), testing the first character only.
    ''' </summary>
    <Runtime.CompilerServices.Extension> _
    Public Function IsNumberOrMinus(Value As String) As Boolean
        Dim Chr As Integer = AscW(Value)
        If Chr = 45 Then
            Return True
        ElseIf Chr >= 48 AndAlso Chr <= 57 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sucht den ersten in TagStart und TagEnd eingeschlossenen Text und gibt ihn zurück. Der Text wird durch Replacement ersetzt.
    ''' </summary>
    ''' <param name="Text">Der Text, welcher durchsucht wird, wirs durch Replacement ersetzt.</param>
    ''' <param name="TagStart">Zeichen, welches das Tag Start Markiert.</param>
    ''' <param name="TagEnd">Zeichen, welches das Tag Ende Markiert.</param>
    ''' <param name="Replacement">Text, welcher gefundener Text ersetzt wird.</param>
    ''' <returns>Der gefundene Text oder Null, wenn der Text nicht gefunden wurde.</returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension> _
    Public Function ExtractFirstTag(ByRef Text As String, TagStart As Char, TagEnd As Char, Replacement As String) As String
        If String.IsNullOrEmpty(Text) Then
            Return Nothing
        End If

        ' The last TagStart before the first TagEnd opens the tag. So "x[a[b]c" yields "b", and
        ' Text becomes "x[a" & Replacement & "c". Text changes only when a tag is found.
        Dim intStartTag As Integer = -1
        Dim intEndTag As Integer = -1
        ' The loop stops at Length - 2 because the end tag is looked for at i + 1. Adjacent
        ' TagStart and TagEnd give an empty string.
        For i As Integer = 0 To Text.Length - 2
            If intEndTag < 0 AndAlso Text(i) = TagStart Then
                intStartTag = i
            End If
            If intStartTag >= 0 AndAlso Text(i + 1) = TagEnd Then
                intEndTag = i + 1

                Dim RetVal As String = Text.Substring(intStartTag + 1, intEndTag - intStartTag - 1)
                Text = Text.Substring(0, intStartTag) & Replacement & Text.Substring(intEndTag + 1)
                Return RetVal
            End If
        Next

        Return Nothing
    End Function

End Module
