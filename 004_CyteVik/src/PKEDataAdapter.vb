' Reads a PDF table into groups of data points, one group per block that starts with a chunk at
' x≈101. Load first walks each page's positioned text chunks and gathers the chunks after each
' opening chunk into one ChunkCollection. It then splits each collection into rows, keyed by
' chunks at x≈159 and matched by height. Each row with more than one chunk becomes an XLDataPoint,
' and each block's list goes to Add after Clear has emptied earlier results.
Imports CyteVik.Settings
Imports iTextSharp.text.pdf

Public Class PKEDataAdapter
    Inherits PDFDataAdapter

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal config As System.Xml.XmlNode, ByVal XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    ''' <summary>
    ''' LineOpen marks that an opening chunk was just seen. ValuesLine turns on at the next chunk
    ''' and stays on until another opening chunk, so the opening chunk is never added to its own
    ''' collection.
    ''' </summary>
    Protected Overrides Sub Load(ByVal reader As PdfReader)
        Dim parser = New iTextSharp.text.pdf.parser.PdfReaderContentParser(reader)
        Dim LineCollections = New List(Of ChunkCollection)
        Dim LineOpen = False
        Dim ValuesLine = False
        Dim CurrentLine As ChunkCollection = Nothing

        ' Reset so a repeated load does not append to earlier data.
        Call Clear()

        For i = 1 To reader.NumberOfPages
            ' Only chunks right of x=100 and above y=40 are used. A block may run across a page
            ' break, since CurrentLine is kept from one page to the next.
            Dim chunks = parser.ProcessContent(i, New iTextSharp.text.pdf.parser.LocationTextExtractionStrategy(), New Dictionary(Of String, iTextSharp.text.pdf.parser.IContentOperator)()).GetResultantList()
            ' Group chunk collections which each represent a table row
            For Each chunk In chunks.Where(Function(x) x.Location.StartLocation(0) > 100 AndAlso x.Location.StartLocation(1) > 40)
                ' starting new collection
                If Math.Abs(chunk.Location.StartLocation(0) - 101) <= 1 Then
                    ' Close the previous block before starting a new one; the first opening chunk
                    ' finds nothing to close.
                    If CurrentLine IsNot Nothing Then
                        LineCollections.Add(CurrentLine)
                    End If
                    CurrentLine = New ChunkCollection(chunk, Me)
                    LineOpen = True
                    ValuesLine = False
                ElseIf LineOpen Then
                    LineOpen = False
                    ValuesLine = True
                End If

                ' Add chunk to collection
                If ValuesLine AndAlso Math.Abs(chunk.Location.StartLocation(0) - 176) > 1 AndAlso
                  CurrentLine IsNot Nothing Then
                    ' Chunks at x≈176 are dropped. Each y is lowered by the page number times
                    ' 1000, so y=500 becomes -500 on page 1 and -1500 on page 2, which keeps rows
                    ' from different pages apart in the ±2 height match below.
                    CurrentLine.Add(New iTextSharp.text.pdf.parser.LocationTextExtractionStrategy.TextChunk(
                          chunk.Text,
                          New iTextSharp.text.pdf.parser.Vector(
                            chunk.Location.StartLocation(0),
                            chunk.Location.StartLocation(1) - i * 1000,
                            chunk.Location.StartLocation(2)),
                          New iTextSharp.text.pdf.parser.Vector(
                            chunk.Location.EndLocation(0),
                            chunk.Location.EndLocation(1) - i * 1000,
                            chunk.Location.EndLocation(2)),
                          chunk.CharSpaceWidth
                      ))
                End If
            Next
        Next

        ' The last block has no later opening chunk to close it.
        If CurrentLine IsNot Nothing Then
            LineCollections.Add(CurrentLine)
        End If

        For Each LineCollection In LineCollections
            ' CInt rounds x before the ±2 test, so x from about 156.5 to 161.5 counts as a row
            ' key.
            Dim HeaderChunks = LineCollection.
              Where(Function(x) Math.Abs(CInt(x.Location.StartLocation(0)) - 159) <= 2).
              Select(Function(x) x)

            Dim RowCollections = New List(Of ChunkCollection)
            For Each t In HeaderChunks
                RowCollections.Add(New ChunkCollection(t, Me))
            Next

            For Each RowCollection In RowCollections
                ' Takes every chunk in the block whose y lies strictly within 2 of the key chunk's
                ' y, which includes the key chunk itself.
                Dim Values = LineCollection.
                  Where(Function(x) (x.Location.StartLocation(1) < RowCollection.Line.Location.StartLocation(1) + 2) And
                                    (x.Location.StartLocation(1) > RowCollection.Line.Location.StartLocation(1) - 2)).
                  Select(Function(x) x)

                RowCollection.AddRange(Values)
            Next

            ' Add Points to the line
            Dim DataPoints As XLDataPointList = New XLDataPointList(LineCollection.Line.Text)

            Dim cnt As Integer = 0
            For Each RowCollection In RowCollections
                cnt = cnt + 1
                ' Rows with one chunk or none give no data point.
                If (RowCollection.Count > 1) Then
                    Dim datapoint As XLDataPoint = New XLDataPoint(Me)

                    datapoint.DataPoint = RowCollection(0).Text

                    ' Text joins items 1 and 3 only when a fourth item exists; otherwise it stays
                    ' empty.
                    If RowCollection.Count > 3 Then
                        datapoint.Text = RowCollection(1).Text & " " & RowCollection(3).Text
                    Else
                        datapoint.Text = String.Empty
                    End If

                    ' Symbol joins items 1 and 2 with a hyphen only when ImportSymbol is set and a
                    ' third item exists.
                    If ImportSymbol AndAlso RowCollection.Count > 2 Then
                        datapoint.Symbol = RowCollection(1).Text & "-" & RowCollection(2).Text
                    Else
                        datapoint.Symbol = String.Empty
                    End If

                    DataPoints.Add(datapoint)
                End If
            Next

            ' One list is added per block, even when no row produced a point.
            Call Add(DataPoints)
        Next
    End Sub
End Class
