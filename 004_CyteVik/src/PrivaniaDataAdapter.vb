Imports iTextSharp.text.pdf.parser
Imports System.Security.Permissions
Imports iTextSharp.text.pdf


Public Class PrivaniaDataAdapter
    Inherits PDFDataAdapter

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal config As Xml.XmlNode, ByVal XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub


    Protected Overrides Sub Load(reader As PdfReader)
        Dim parser As New PdfReaderContentParser(reader)
        Dim curChunkList As New List(Of ChunkCollection)
        Dim curChunk As ChunkCollection = Nothing
        Clear()

        'Go through and extract all the data from the document
        '(Just do it in memory, assume there aren't more than 1000 links or screens per drawing)
        Dim findNext As Boolean
        Dim readingData As Boolean
        For pageinc As Integer = 1 To reader.NumberOfPages
            Dim strategy As LocationTextExtractionStrategy = parser.ProcessContent(pageinc, New LocationTextExtractionStrategy, New Dictionary(Of String, IContentOperator))
            Dim curPageChunks As List(Of LocationTextExtractionStrategy.TextChunk) = strategy.GetResultantList

            ' Only chunks whose baseline y lies strictly between 40 and 780 are read; any text
            ' above or below that band is skipped on every page.
            For Each c As LocationTextExtractionStrategy.TextChunk In (From x In curPageChunks Where x.Location.StartLocation(1) < 780 And x.Location.StartLocation(1) > 40 Select x)
                ' Rounded x minus 52 at most 8 means x up to about 60, so anything at or left of
                ' that counts as the left column, e.g. x 58.6 rounds to 59 and passes.
                If (CInt(c.Location.StartLocation(0)) - 52 <= 8) Then
                    'Both the link name and the info start with Term
                    If c.Text.StartsWith("Term") Then
                        'The link definition; find the 3rd value in the form "Term 56280 02 pw"
                        Dim temp() As String = c.Text.Split(" "c)
                        ' "Term 56280 02 pw" splits into four words, so temp(2) is "02"; a Term
                        ' line with fewer than three words gives no name, and the name is looked
                        ' for further right instead.
                        If (temp.GetUpperBound(0) >= 2) Then
                            'All good, have a link name, so assume that is its own line
                            findNext = False
                            If curChunk IsNot Nothing Then
                                curChunkList.Add(curChunk)
                            End If
                            ' The collection is named by the third word only, kept at the Term
                            ' chunk's position.
                            curChunk = New ChunkCollection(New LocationTextExtractionStrategy.TextChunk(temp(2), c.Location.StartLocation, c.Location.EndLocation, c.CharSpaceWidth), Me)
                        Else
                            'Find the next link name equivalent
                            findNext = True
                        End If
                        'Either way, we have reached a set of info, so just stop it.
                        readingData = False
                    ElseIf c.Text.StartsWith("End") Then
                        'Have reached the end
                        GoTo DocumentEnd
                    Else
                        'Not link def so turn off searching for it
                        findNext = False
                        ' This chunk is stored by the readingData check below in this same pass;
                        ' Term lines never are, because that check follows the reset to False.
                        readingData = True
                    End If
                ElseIf (findNext) AndAlso CInt(c.Location.StartLocation(0)) - 94 <= 8 Then
                    'Not link def so turn off searching for it
                    findNext = False
                    'Found the first value in the equivalent link name loc
                    If curChunk IsNot Nothing Then
                        curChunkList.Add(curChunk)
                    End If
                    ' Reached only when the x test above failed, so this chunk lies right of the
                    ' left column, roughly x 61 to 102.
                    curChunk = New ChunkCollection(c, Me)
                End If
                If readingData Then
                    'in the process of loading the data
                    If curChunk IsNot Nothing Then
                        ' Shifting y down by 1000 per page keeps rows from different pages out of
                        ' each other's ±2 row band later, e.g. y 500 on page 2 becomes -1500.
                        curChunk.Add(New LocationTextExtractionStrategy.TextChunk(c.Text,
                                                                                 New Vector(c.Location.StartLocation(0), c.Location.StartLocation(1) - pageinc * 1000, c.Location.StartLocation(2)),
                                                                                 New Vector(c.Location.EndLocation(0), c.Location.EndLocation(1) - pageinc * 1000, c.Location.EndLocation(2)), c.CharSpaceWidth))

                    End If
                End If
            Next
        Next
DocumentEnd:
        ' The last collection has no following Term line to add it.
        If curChunk IsNot Nothing Then
            curChunkList.Add(curChunk)
        End If

        'Now process each link into an XLDataList
        For Each linkData In curChunkList
            'The link name and the first line of data are on the same line, due to offset on the left side
            Dim lineStart = (From x In linkData Where CInt(x.Location.StartLocation(0)) - 52 <= 8 Select x)
            'Chunks in the form of chunk collections; It is needed as a chunk collection may contain cr for word wrap
            Dim chunks As New List(Of ChunkCollection)
            For Each startLine As LocationTextExtractionStrategy.TextChunk In lineStart
                'in each line, For Each textchunk
                chunks.Add(New ChunkCollection(startLine, Me))
            Next
            For Each chunk In chunks
                'Grab all the data that lies on the same line as the line start
                chunk.AddRange(From x In linkData Where x.Location.StartLocation(1) < chunk.Line.Location.StartLocation(1) + 2 And x.Location.StartLocation(1) > chunk.Line.Location.StartLocation(1) - 2 Select x)
            Next
            Dim tmpXLDataList As New XLDataPointList(linkData.Line.Text)
            'Again need to count iterations due to lines being CR'ed
            Dim counter As Integer = 0
            For Each chunk In chunks
                counter = counter + 1
                'Found data in the line, so author data value and data text and then add to list
                If chunk.Count > 1 Then
                    Dim tmpData As New XLDataPoint(Me)
                    ' The row counter counts rows skipped below too, so the name is positional:
                    ' first text "X" on the third row gives "X3".
                    tmpData.DataPoint = chunk(0).Text & counter.ToString
                    ' Rows with fewer than seven chunks get an empty description.
                    If chunk.Count > 6 Then
                        tmpData.Text = chunk(6).Text
                    Else
                        tmpData.Text = String.Empty
                    End If
                    If ImportSymbol AndAlso chunk.Count > 7 Then
                        tmpData.Symbol = chunk(7).Text
                    Else
                        tmpData.Symbol = String.Empty
                    End If
                    tmpXLDataList.Add(tmpData)
                End If
            Next
            'Add the XL list 
            Add(tmpXLDataList)
        Next

    End Sub
End Class
