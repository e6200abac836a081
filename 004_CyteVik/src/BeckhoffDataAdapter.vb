' Reads a PDF page by page, splits its positioned text into blocks that begin at "Term" markers in
' the left column, and adds one data point list per block to this adapter. The first pass filters
' each page's chunks to a vertical band and steps through them with two flags. The capture flag
' makes the next chunk near x 94 the block header. The haltCapture flag copies following chunks
' into the open block. The second pass groups each block's chunks into rows by y position and
' turns rows with more than one chunk into data points.
Imports iTextSharp.text.exceptions
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser

Public Class BeckhoffDataAdapter
    Inherits PDFDataAdapter

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal config As Xml.XmlNode, ByVal XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    Protected Overrides Sub Load(ByVal reader As PdfReader)

        Dim parser As New PdfReaderContentParser(reader)
        Dim blocks As List(Of ChunkCollection) = New List(Of ChunkCollection)
        Dim tempChunkCollection As ChunkCollection = Nothing
        Dim capture As Boolean = False
        Dim haltCapture As Boolean = False

        ' Clears earlier content so a reload does not append to old data.
        Me.Clear()

        For i As Integer = 1 To reader.NumberOfPages
            Dim strategy = parser.ProcessContent(i, New LocationTextExtractionStrategy, New Dictionary(Of String, IContentOperator))
            Dim sortedList = strategy.GetResultantList
            ' Only chunks whose y lies strictly between 40 and 780 are read, so text above and
            ' below that band is ignored.
            For Each chunk As LocationTextExtractionStrategy.TextChunk In From x1 In sortedList Where x1.Location.StartLocation(1) < 780 And x1.Location.StartLocation(1) > 40 Select x1
                ' Holds for any chunk whose rounded x is at most 54, which is the left marker
                ' column.
                If CInt(chunk.Location.StartLocation(0)) - 52 <= 2 Then
                    If chunk.Text.StartsWith("Term") Then
                        Dim sa() As String = chunk.Text.Split(" "c)
                        ' A "Term" line with three or more words starts a block at once, using its
                        ' third word as the block's line text. A shorter one instead arms capture
                        ' of the next header chunk.
                        If sa.GetUpperBound(0) >= 2 Then
                            capture = False
                            If tempChunkCollection IsNot Nothing Then
                                blocks.Add(tempChunkCollection)
                            End If
                            tempChunkCollection = New ChunkCollection(New LocationTextExtractionStrategy.TextChunk(sa(2), chunk.Location.StartLocation, chunk.Location.EndLocation, chunk.CharSpaceWidth), Me)
                        Else
                            capture = True
                        End If
                        haltCapture = False
                    ElseIf chunk.Text.StartsWith("End") Then
                        ' Leaves only this page's chunk loop, so the next page is still read.
                        Exit For
                    Else
                        capture = False
                        haltCapture = True
                    End If
                ElseIf capture AndAlso CInt(chunk.Location.StartLocation(0)) - 94 <= 2 Then
                    capture = False
                    If tempChunkCollection IsNot Nothing Then
                        blocks.Add(tempChunkCollection)
                    End If
                    tempChunkCollection = New ChunkCollection(chunk, Me)
                End If
                If haltCapture AndAlso tempChunkCollection IsNot Nothing Then
                    ' Shifts y down by page times 1000, so y 500 on page 2 becomes -1500 and rows
                    ' from different pages never fall within the ±2 row match.
                    tempChunkCollection.Add(New LocationTextExtractionStrategy.TextChunk(chunk.Text, New Vector(chunk.Location.StartLocation(0), chunk.Location.StartLocation(1) - (i * 1000), chunk.Location.StartLocation(2)), New Vector(chunk.Location.EndLocation(0), chunk.Location.EndLocation(1) - (i * 1000), chunk.Location.EndLocation(2)), chunk.CharSpaceWidth))
                End If

            Next
        Next

        ' Stores the last block, which no later marker closes.
        If tempChunkCollection IsNot Nothing Then
            blocks.Add(tempChunkCollection)
        End If

        For Each chunkLine In blocks
            Dim lineChunks As New List(Of ChunkCollection)
            For Each chunk In From x1 In chunkLine Where CInt(x1.Location.StartLocation(0)) - 52 <= 2 Select x1
                lineChunks.Add(New ChunkCollection(chunk, Me))
            Next
            For Each lineChunk In lineChunks
                ' Collects chunks whose y is within 2 units of the row's start y.
                lineChunk.AddRange(From x1 In chunkLine Where x1.Location.StartLocation(1) < lineChunk.Line.Location.StartLocation(1) + 2 And x1.Location.StartLocation(1) > lineChunk.Line.Location.StartLocation(1) - 2 Select x1)
            Next
            Dim dp As New XLDataPointList(chunkLine.Line.Text)
            Dim i As Integer = 0
            For Each chunk In lineChunks
                ' Counts every row, including skipped ones, so names keep row position: rows 1 and
                ' 3 give suffixes "1" and "3".
                i += 1
                If chunk.Count > 1 Then
                    Dim mdp As XLDataPoint
                    mdp = New XLDataPoint(Me)
                    mdp.DataPoint = chunk(0).Text & i.ToString
                    ' Index 6 holds the text and index 7 the symbol, each blank when the row is
                    ' too short.
                    If chunk.Count > 6 Then
                        mdp.Text = chunk(6).Text
                    Else
                        mdp.Text = String.Empty
                    End If
                    If Me.ImportSymbol AndAlso chunk.Count > 7 Then
                        mdp.Symbol = chunk(7).Text
                    Else
                        mdp.Symbol = String.Empty
                    End If
                    dp.Add(mdp)
                End If

            Next
            Me.Add(dp)
        Next
    End Sub


End Class
