Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Public Class CodeTextBox
    Inherits System.Windows.Controls.RichTextBox

    ' Save the set of namespaces that we find.
    ' This will be used for intellisense functionality.
    Private namespaces As New List(Of String)

#Region " Public "

    ''' <summary>
    ''' This property will hold the raw text string that should be compiled.
    ''' </summary>
    Public Overloads Property Text As String
        Get
            If Document Is Nothing Then Return Nothing

            ' Get the TextRange of the content visible in this rich textbox
            Dim contentRange = New TextRange(Document.ContentStart, Document.ContentEnd)

            ' Get the text of the entire content, we need to account for a potential problem with the rich textbox:
            ' the last line in the textbox always contains 2 empty characters. So we need to substract 2 from the length
            ' There is one exception however, if length - 2 < 0 (that happens when the user has deleted all of his characters
            ' from the textbox), then we want an empty string.
            Dim content = contentRange.Text
            ' The content text ends with two extra characters. For example, "abc" plus those two
            ' characters has length 5 and returns "abc". An emptied box gives length 2, and
            ' Math.Max turns that into "" instead of a negative length.
            Return content.Substring(0, (Math.Max(content.Length - 2, 0)))
        End Get
        Set(value As String)
            ' Assigning Text replaces the whole document and re-highlights it from scratch.
            LoadSource(value)
        End Set
    End Property

    Private Sub LoadSource(ByVal source As String)
        ' What we will be doing here is to loop through all the words in the document.
        ' We will then create highlighting for those words that are in some way relevant.

        Document.Blocks.Clear()

        ' namespaces is rebuilt on every load, so it holds only the Imports of the current text.
        namespaces.Clear()
        ' Nothing leaves the document empty instead of throwing in Split.
        If source Is Nothing Then
            Return
        End If
        Dim paragraphs = CheckWordsInRange(source)
        Document.Blocks.AddRange(paragraphs)
    End Sub

    ''' <summary>
    ''' Intercepts the Tab keydown event (and other key down events).
    ''' </summary>
    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        MyBase.OnPreviewKeyDown(e)
        Select Case e.Key
            Case Key.Tab
                ' Tab inserts four spaces, not a tab character. The Backspace branch below removes
                ' those four spaces as one unit.
                Dim insertString = New String(" "c, 4)
                CaretPosition.InsertTextInRun(insertString)
                e.Handled = True
            Case Key.Back
                Dim removeString = New String(" "c, 4)
                Dim currLineStartPos = CaretPosition.GetLineStartPosition(0)
                Dim inRunTextBeforeCaret = CaretPosition.GetTextInRun(LogicalDirection.Backward)
                ' When the caret sits at the start of a run, the spaces to remove lie at the end
                ' of the previous inline.
                If inRunTextBeforeCaret.Length = 0 Then
                    If TypeOf CaretPosition.Parent Is Run Then
                        Dim run = DirectCast(CaretPosition.Parent, Run)
                        Dim prevInline = run.PreviousInline
                        ' After a non-Run inline, such as a Bold keyword wrapper, the character
                        ' before the caret is the keyword's, so the normal backspace runs.
                        If TypeOf prevInline Is Run Then
                            inRunTextBeforeCaret = (CType(prevInline, Run)).Text
                            ' This takes up to the last four characters. For example, "ab    "
                            ' (length 6) gives Substring(2, 4) = "    ", and "ab" gives
                            ' Substring(0, 2).
                            Dim t = inRunTextBeforeCaret.Substring(Math.Max(0, inRunTextBeforeCaret.Length - 4), inRunTextBeforeCaret.Length - Math.Max(0, inRunTextBeforeCaret.Length - 4))
                            If t = removeString Then
                                CaretPosition = prevInline.ContentEnd
                                ' This moves back to where the four spaces begin.
                                CaretPosition = CaretPosition.GetPositionAtOffset(-4)
                                Dim offset = CaretPosition.GetTextInRun(LogicalDirection.Forward).Length
                                ' When fewer than four characters follow in this run, the spaces
                                ' span a run boundary. Stepping back by the shortfall lets
                                ' DeleteTextInRun cover all four.
                                If offset < 4 Then
                                    CaretPosition = CaretPosition.GetPositionAtOffset(offset - 4)
                                End If
                                CaretPosition.DeleteTextInRun(4)
                                ' The key is handled only when four spaces were removed. Otherwise
                                ' the normal single-character backspace runs.
                                e.Handled = True
                            End If
                        End If
                    End If
                Else
                    ' This takes the last up to four characters before the caret inside the
                    ' current run.
                    Dim s = inRunTextBeforeCaret.Substring(Math.Max(0, inRunTextBeforeCaret.Length - 4), inRunTextBeforeCaret.Length - Math.Max(0, inRunTextBeforeCaret.Length - 4))
                    If s = removeString Then
                        CaretPosition = CaretPosition.GetPositionAtOffset(-4)
                        Dim offset = CaretPosition.GetLineStartPosition(0).GetOffsetToPosition(CaretPosition)
                        Dim o = CaretPosition.GetTextInRun(LogicalDirection.Forward).Length
                        If o < 4 Then
                            CaretPosition = CaretPosition.GetPositionAtOffset(o - 4)
                        End If
                        CaretPosition.DeleteTextInRun(4)
                        e.Handled = True
                    End If
                End If
            Case Key.Enter, Key.Return
                ' When we press enter in the text editor, we want to add a newline and whatever whitespace characters
                ' where in front of the text input on the previous line
                ' First, get the textpointer of the caret, we will use this to extract the string from the beginning of the line
                ' to the position of the caret
                Dim endOfLine = CaretPosition
                ' Get the pointer to the starting position of the current paragraph, which is where we will
                ' start the extraction of the previous text
                Dim startOfline = CaretPosition.GetLineStartPosition(0)
                ' Extract the text from the previous line from its start to the end position of the caret
                Dim textRange = New TextRange(startOfline, endOfLine)
                Dim previousText = textRange.Text
                ' Next, we need to find the first character in the row which is not whitespace
                ' we will use this information to decide how many whitespace characters we need to add
                Dim firstNonWhitespace = 0
                ' An all-whitespace line leaves firstNonWhitespace at 0 and copies no indent. For
                ' example, "    Dim x" gives 4, and the new line starts with four spaces.
                For index = 0 To previousText.Length - 1
                    If Not Char.IsWhiteSpace(previousText(index)) Then
                        firstNonWhitespace = index
                        Exit For
                    End If
                Next

                ' OK, now we have the information required to find out how many whitespaces to add.
                ' But we have an additional requirement: If we are adding a new line in the middle of the current
                ' line, then we don't want to move the text at the end of the current line to the beginning of the new line
                ' To check for this, we need to investigate if we are adding the new line at the end of the current line
                Dim endOfLineTextRange = New TextRange(endOfLine, endOfLine.Paragraph.ContentEnd)
                ' A new paragraph is built only when the caret is at the paragraph end. In the
                ' middle of a line, a LineBreak keeps the trailing text in the same paragraph.
                If endOfLineTextRange.Text.Length = 0 Then
                    ' the text between the end of the current line and the end of the document is empty
                    ' which means that no text would be moved, so lets add a new line by inserting a new paragraph
                    ' with some spaces equal to the number of spaces the line above had
                    Dim p As New Paragraph
                    p.Inlines.Add(New Run(previousText.Substring(0, firstNonWhitespace)))
                    Dim current = endOfLine.Paragraph
                    current.SiblingBlocks.InsertAfter(endOfLine.Paragraph, p)
                    ' The caret is placed after the copied indent.
                    CaretPosition = p.ContentEnd
                    ' The line just left is re-highlighted, since keystrokes typed into it were
                    ' not coloured.
                    CheckWordsInParagraph(current, New TextRange(current.ContentStart, current.ContentEnd).Text)
                Else
                    ' The newline will insert some text that the user has already typed down on the previous
                    ' line to the newly added line
                    endOfLine.InsertLineBreak()
                End If
                ' Enter is always marked handled, so the default newline is never inserted as
                ' well.
                e.Handled = True
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Creates a list of paragraphs from a range of text.
    ''' </summary>
    Private Function CheckWordsInRange2(range As TextRange) As Paragraph
        Dim text = range.Text
        Dim paragraph = New Paragraph()

        Dim knownTagColour = Brushes.Blue

        ' Scan through the entire range of text...
        Dim wordStart = 0
        Dim wordEnd = 0

        Dim quoteStart = 0
        Dim commentStart = 0

        For index = 1 To text.Length - 1
            ' Check for comments!
            If commentStart <> 0 OrElse text(index - 1) = "'"c Then
                If commentStart = 0 Then commentStart = index - 1

                ' Check if at end of comment
                If text(index) = Microsoft.VisualBasic.ControlChars.Cr Then
                    Dim span = New Span() With { _
                        .Foreground = Brushes.Green _
                    }
                    span.Inlines.Add(text.Substring(commentStart, index - commentStart))
                    paragraph.Inlines.Add(span)
                    commentStart = 0
                    wordStart = index
                End If

                ' Check for double quotations!
            ElseIf quoteStart <> 0 OrElse text(index - 1) = """"c Then
                If quoteStart = 0 Then quoteStart = index - 1

                ' Check if at end of quotes
                If text(index) = """"c Then
                    Dim span = New Span() With { _
                        .Foreground = Brushes.DarkRed _
                    }
                    span.Inlines.Add(text.Substring(quoteStart, index - quoteStart + 1))
                    paragraph.Inlines.Add(span)
                    quoteStart = 0
                    index += 1
                    wordStart = index
                End If

            ElseIf Char.IsWhiteSpace(text(index)) OrElse VBSyntaxProvider.GetSpecials.Contains(text(index)) Then
                ' Check if previous tag belongs to a special
                If Not (Char.IsWhiteSpace(text(index - 1)) OrElse VBSyntaxProvider.GetSpecials.Contains(text(index - 1))) Then

                    wordEnd = index - 1
                    Dim tmpTag = text.Substring(wordStart, wordEnd - wordStart + 1)

                    Dim other = VBSyntaxProvider.GetKnownTag(tmpTag)
                    If other IsNot Nothing Then
                        Dim span = New Span() With { _
                            .Foreground = knownTagColour _
                        }
                        Dim bold = New Bold()
                        span.Inlines.Add(other)
                        bold.Inlines.Add(span)
                        paragraph.Inlines.Add(bold)
                    Else
                        paragraph.Inlines.Add(tmpTag)
                    End If

                    wordStart = index
                End If

            ElseIf Char.IsWhiteSpace(text(index - 1)) OrElse VBSyntaxProvider.GetSpecials.Contains(text(index - 1)) Then

                wordEnd = index - 1
                Dim tmpTag = text.Substring(wordStart, wordEnd - wordStart + 1)
                paragraph.Inlines.Add(tmpTag)
                wordStart = index
            End If
        Next
        Dim lastTag = text.Substring(wordStart, text.Length - wordStart - 2)
        If VBSyntaxProvider.IsKnownTag(lastTag) Then
            Dim span = New Span() With { _
                .Foreground = knownTagColour _
            }
            Dim bold = New Bold()
            span.Inlines.Add(lastTag)
            bold.Inlines.Add(span)
            paragraph.Inlines.Add(bold)
        ElseIf lastTag.Length > 0 Then
            paragraph.Inlines.Add(lastTag)
        End If
        Return paragraph

    End Function

    ''' <summary>
    ''' Creates a list of paragraphs from a text string.
    ''' </summary>
    Private Function CheckWordsInRange(source As String) As List(Of Paragraph)
        Dim separator = New String() {Microsoft.VisualBasic.ControlChars.CrLf}
        ' Lines split only on CrLf. A lone LF or CR stays inside one paragraph. Empty source still
        ' yields one empty paragraph.
        Dim lines = source.Split(separator, StringSplitOptions.None)
        Dim list = New List(Of Paragraph)()
        For Each line In lines
            Dim para = New Paragraph()
            CheckWordsInParagraph(para, line)
            list.Add(para)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Creates a collection of inlines from a text string to 
    ''' be added to a paragraph.
    ''' </summary>
    Private Sub CheckWordsInParagraph(para As Paragraph, text As String)
        Dim wordStart = 0
        Dim wordEnd = 0

        Dim quoteStart = 0

        ' Clear previous formatting
        para.Inlines.Clear()

        ' Scan through the entire range of text...
        For index = 1 To text.Length - 1
            ' Check for comments!
            If quoteStart = 0 AndAlso text(index - 1) = "'"c Then
                Dim span = New Span() With {
                    .Foreground = Brushes.Green _
                }
                span.Inlines.Add((text.Substring(index - 1, text.Length - index + 1)))
                para.Inlines.Add(span)
                ' Moving wordStart to the end makes the tail step below add nothing after a
                ' comment.
                wordStart = text.Length
                Exit For

                ' Check for double quotations!
            ElseIf quoteStart <> 0 OrElse text(index - 1) = """"c Then
                If quoteStart = 0 Then
                    quoteStart = index - 1

                    ' Add normal formatting for the word that just ended
                    If index > 1 AndAlso Not Char.IsWhiteSpace(text(index - 2)) AndAlso Not VBSyntaxProvider.GetSpecials.Contains(text(index - 2)) Then
                        wordEnd = index - 2
                        Dim ss = text.Substring(wordStart, wordEnd - wordStart + 1)
                        para.Inlines.Add(ss)
                        wordStart = index - 1
                    End If
                End If


                ' Check if at end of quotes
                If text(index) = """"c Then
                    Dim span = New Span() With { _
                        .Foreground = Brushes.DarkRed _
                    }
                    span.Inlines.Add(text.Substring(quoteStart, index - quoteStart + 1))
                    para.Inlines.Add(span)
                    quoteStart = 0
                    ' Advancing index means the closing quote is not read as text(index - 1) on
                    ' the next pass, which would reopen a string.
                    index += 1
                    wordStart = index
                End If

            ElseIf Char.IsWhiteSpace(text(index)) OrElse VBSyntaxProvider.GetSpecials.Contains(text(index)) Then
                ' Check if previous tag belongs to a special
                If Not (Char.IsWhiteSpace(text(index - 1)) OrElse VBSyntaxProvider.GetSpecials.Contains(text(index - 1))) Then

                    wordEnd = index - 1
                    Dim tmpTag = text.Substring(wordStart, wordEnd - wordStart + 1)

                    Dim knownStr = VBSyntaxProvider.GetKnownTag(tmpTag)
                    If knownStr IsNot Nothing Then
                        Dim span = New Span() With { _
                            .Foreground = Brushes.Blue _
                        }
                        Dim bold = New Bold()
                        span.Inlines.Add(knownStr)
                        bold.Inlines.Add(span)
                        para.Inlines.Add(bold)


                        ' Save the imported NameSpaces for intellisense purposes
                        If knownStr = "Imports" Then
                            Dim ss = text.Substring(wordEnd + 1)
                            Dim nmsp = System.Text.RegularExpressions.Regex.Replace(ss, "\s+", "")
                            If Not namespaces.Contains(nmsp) Then
                                namespaces.Add(nmsp)
                            End If
                        End If
                    Else
                        para.Inlines.Add(tmpTag)
                    End If

                    wordStart = index
                End If

            ElseIf Char.IsWhiteSpace(text(index - 1)) OrElse VBSyntaxProvider.GetSpecials.Contains(text(index - 1)) Then

                ' The run of separators ending here is added without highlighting, and the next
                ' word starts at index.
                wordEnd = index - 1
                Dim tmpTag = text.Substring(wordStart, wordEnd - wordStart + 1)
                para.Inlines.Add(tmpTag)
                wordStart = index
            End If
        Next

        ' Add whatever we have left
        Dim lastTag = text.Substring(wordStart, text.Length - wordStart)

        Dim knownStr2 = VBSyntaxProvider.GetKnownTag(lastTag)
        If knownStr2 IsNot Nothing Then
            Dim span = New Span() With { _
                .Foreground = Brushes.Blue _
            }
            Dim bold = New Bold()
            span.Inlines.Add(knownStr2)
            bold.Inlines.Add(span)
            para.Inlines.Add(bold)
        ElseIf lastTag.Length > 0 Then
            para.Inlines.Add(lastTag)
        End If
    End Sub

    ''' <summary>
    ''' Returns all the text before the caret on the same line.
    ''' </summary>
    Private Function GetTextBeforeCaret() As String
        Dim currLineStartPos = CaretPosition.GetLineStartPosition(0)
        Dim currentTextRange = New TextRange(currLineStartPos, CaretPosition)
        Return currentTextRange.Text
    End Function

    ''' <summary>
    ''' Return just the last word of a piece of text.
    ''' </summary>
    Private Function GetLastWord(text As String) As String
        If text Is Nothing Then
            Return Nothing
        End If
        For index = text.Length - 1 To 0 Step -1
            ' Scanning backwards stops at the first whitespace, special or operator character. For
            ' example, "Dim abc" gives "abc", text ending in a space gives "", and text with no
            ' such character is returned whole.
            If Char.IsWhiteSpace(text(index)) OrElse VBSyntaxProvider.IsSpecial(text(index)) OrElse VBSyntaxProvider.IsOperator(text(index)) Then
                Return text.Substring(index + 1, text.Length - index - 1)
            End If
        Next
        Return text
    End Function

#End Region

End Class
