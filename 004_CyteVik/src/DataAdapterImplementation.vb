' Both adapters fill their own collection with named data point lists; each data point holds a
' data point text, a description and an optional symbol. BRDataAdapter walks the text chunks of
' every PDF page that contains "I/O-Typ". It groups them into one collection per code by their x
' and y positions, then splits each group into rows and reads fixed positions of each row.
' JCDataAdapter reads a workbook over OleDb: .xlsm files go to LoadCGM, which groups the rows of
' "Belegung$", while other files take list names from "Projektdaten$" and group the rows of
' "'IP-Liste$'" by module address. Every load clears the collection first, and workbook errors end
' in a message box rather than reaching the caller.
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser
Imports System.IO

Public Class BRDataAdapter
    Inherits PDFDataAdapter

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(config As Xml.XmlNode, XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    ' Einlesen der Signale aus einem PDF
    ' Das Auslesen ist extrem komplex, da der
    ' Sinn des pdf Formates in der Anzeige
    ' und nicht in einem Auslesen besteht.
    ' Der Text wird nach Zeile sortiert ausgegeben,
    ' Obwohl ein waagerechtes Lesen wesentlich
    ' natürlicher wäre. Dies bedeutet, dass alle
    ' Felder wieder neu zusammengesetzt werden muessen
    ' und einzeln auszulesen sind.
    ' Die Zeile selber ist nicht als Einheit bekannt,
    ' so dass die X-Position in der Zeile erst nach
    ' der vollstaendigen Analyse bekannt ist.

    Protected Overrides Sub Load(reader As PdfReader)
        ' Works in two passes. The page loop builds one ChunkCollection per code, found as a
        ' non-empty chunk at x 231 (±2). The loop after it cuts each collection into rows and
        ' turns it into one XLDataPointList. Chunks are taken only from pages holding a chunk with
        ' the text "I/O-Typ", and only with a y strictly between 85 and 791.
        Dim parser As New PdfReaderContentParser(reader)
        Dim lines As New List(Of ChunkCollection)
        ' isIOTyp is True while chunks belong to the current code; it carries over from one page
        ' to the next and is reset by any chunk left of x 106 after rounding.
        Dim isIOTyp As Boolean
        Dim line As ChunkCollection = Nothing
        ' lastText holds the code plus suffix of the last opened collection, so the same code read
        ' again in a row does not open a second collection.
        Dim lastText As String = String.Empty
        Dim lastKnz As String = String.Empty
        Me.Clear()

        For pageNumber As Integer = 1 To reader.NumberOfPages
            Dim contentText = parser.ProcessContent(Of LocationTextExtractionStrategy)(pageNumber, New LocationTextExtractionStrategy(), New Dictionary(Of String, IContentOperator)).GetResultantList()
            ' Einlesen Seiteninhalt
            If contentText.Any(Function(x) x.Text = "I/O-Typ") Then
                For Each chunk As LocationTextExtractionStrategy.TextChunk In From x In contentText Where (x.Location.StartLocation(1) < 791.0 And x.Location.StartLocation(1) > 85.0) Select x
                    If CInt(chunk.Location.StartLocation(0)) < 106 Then
                        isIOTyp = False
                    End If
                    ' A chunk at x 106 (±2, after rounding) holds the suffix for the following
                    ' codes. The suffix is its text from the last '-' onward, with the dash
                    ' included, and empty for a text without a dash.
                    If Not isIOTyp AndAlso Math.Abs(CInt(chunk.Location.StartLocation(0)) - 106) <= 2 Then
                        Dim index = chunk.Text.LastIndexOf("-"c)
                        lastKnz = If(index < 0, String.Empty, chunk.Text.Substring(index))
                    End If
                    ' A code is only recognised while isIOTyp is False, so once a code is open,
                    ' further chunks near x 231 are added as content until a chunk left of x 106
                    ' resets the flag.
                    If Not isIOTyp AndAlso Math.Abs(CInt(chunk.Location.StartLocation(0)) - 231) <= 2 AndAlso chunk.Text <> "" Then
                        Dim text = chunk.Text & lastKnz
                        ' nur einmal pro Code
                        If lastText <> text Then
                            lastText = text
                            ' The previous collection is stored only now, when the next code
                            ' starts; the last one is stored after the page loop.
                            If line IsNot Nothing Then
                                lines.Add(line)
                            End If
                            ' The head keeps the code and appends only what follows the last space
                            ' of the suffix, if that space is not its first character: code "K1"
                            ' with suffix "-A 3" gives "K13", with suffix "-A3" just "K1". The
                            ' comparison above still used the full suffix.
                            Dim index = lastKnz.LastIndexOf(" "c)
                            If index > 0 Then
                                text = chunk.Text & lastKnz.Substring(index + 1)
                            Else
                                text = chunk.Text
                            End If
                            ' The head chunk keeps its original page coordinates; only the chunks
                            ' added below are shifted.
                            line = New ChunkCollection(New LocationTextExtractionStrategy.TextChunk(text, chunk.Location.StartLocation, chunk.Location.EndLocation, chunk.CharSpaceWidth), Me)
                        End If
                        ' Set even when the code repeated lastText, so the following chunks go on
                        ' into the collection already open.
                        isIOTyp = True
                    End If
                    If isIOTyp AndAlso line IsNot Nothing Then
                        ' Each added chunk's y is lowered by 1000 per page number, so rows from
                        ' different pages get different y values: y 500 becomes -500 on page 1 and
                        ' -1500 on page 2. The code chunk that opened the collection is added here
                        ' as well, shifted like the rest.
                        line.Add(New LocationTextExtractionStrategy.TextChunk(chunk.Text, New Vector(chunk.Location.StartLocation(0), chunk.Location.StartLocation(1) - pageNumber * 1000, chunk.Location.StartLocation(2)), New Vector(chunk.Location.EndLocation(0), chunk.Location.EndLocation(1) - pageNumber * 1000, chunk.Location.EndLocation(2)), chunk.CharSpaceWidth))
                    End If
                Next
            End If
        Next

        ' Stores the collection still open after the last page.
        If line IsNot Nothing Then
            lines.Add(line)
        End If

        For Each ls In lines
            ' Within one collection, every chunk at x 231 (±2) starts a row, which gathers the
            ' chunks whose y lies strictly within 2 of the row's starting chunk and whose x is
            ' below 900.
            Dim heads = From x In ls Where Math.Abs(CInt(x.Location.StartLocation(0)) - 231) <= 2 Select x
            Dim cols As New List(Of ChunkCollection)

            For Each h In heads
                cols.Add(New ChunkCollection(h, Me))
            Next
            For Each col In cols
                col.AddRange(From x In ls Where x.Location.StartLocation(1) < col.Line.Location.StartLocation(1) + 2 AndAlso x.Location.StartLocation(1) > col.Line.Location.StartLocation(1) - 2 AndAlso x.Location.StartLocation(0) < 900 Select x)
            Next
            ' The list is named by the head text built in the first pass, and is added even when
            ' no row yields a data point.
            Dim pdl As New XLDataPointList(ls.Line.Text)
            Dim i = 0

            For Each l In cols
                i += 1
                ' Rows with a single element are skipped. Element 1 becomes the data point,
                ' element 5 the text and element 4 the symbol, each only when the row is long
                ' enough, with empty text otherwise; the symbol also stays empty when ImportSymbol
                ' is False.
                If l.Count > 1 Then
                    Dim dp As New XLDataPoint(Me)

                    dp.DataPoint = l(1).Text
                    If l.Count > 5 Then
                        dp.Text = l(5).Text
                    Else
                        dp.Text = String.Empty
                    End If
                    If ImportSymbol AndAlso l.Count > 4 Then
                        dp.Symbol = l(4).Text
                    Else
                        dp.Symbol = String.Empty
                    End If
                    pdl.Add(dp)
                End If
            Next
            Me.Add(pdl)
        Next
    End Sub
End Class

Public Class JCDataAdapter
    Inherits XLDataAdapter

    Public Sub New(config As Xml.XmlNode, XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub


    ''' <summary>
    ''' Files ending in .xlsm, in any letter case, go to LoadCGM. Any other existing file must hold
    ''' both the "Projektdaten$" and "'IP-Liste$'" tables, otherwise the collection stays empty
    ''' without a message.
    ''' </summary>
    Overrides Sub Load(strFile As String)
        Dim cn As OleDb.OleDbConnection = Nothing

        If System.IO.Path.GetExtension(strFile).ToLower() = ".xlsm" Then
            LoadCGM(strFile)
            Return
        End If
        Me.Clear()
        Try
            If File.Exists(strFile) Then
                cn = strFile.GetExcelConnection()
                cn.Open()
                ' adrz maps module address to list name; its first entry, keyed "main", takes its
                ' name from cell B30 and names the first list.
                Dim adrz As New List(Of KeyValuePair(Of String, String))
                Dim tableTrans = cn.GetExcelTables()
                Dim tableMain = (From x In tableTrans Where x = "Projektdaten$").FirstOrDefault()
                Dim tableIP = (From x In tableTrans Where x = "'IP-Liste$'").FirstOrDefault()

                If tableMain IsNot Nothing AndAlso tableIP IsNot Nothing Then
                    Dim cmdM As New OleDb.OleDbCommand("SELECT * FROM [" & tableMain & "B30:B30]", cn)
                    Dim rw = cmdM.ExecuteScalar()
                    adrz.Add(New KeyValuePair(Of String, String)("main", CStr(rw)))
                    ' Erst alle Moduladressen als Schlüsselverzeichnis einlesen.
                    Dim cmdA As New OleDb.OleDbCommand("SELECT * FROM [" & tableMain & "F26:G35]", cn)
                    Dim row As IDataRecord
                    Dim dr = cmdA.ExecuteReader()

                    ' Column G (row(1)) is the address key and column F (row(0)) the list name;
                    ' the scan stops at the first empty or null key, so rows after a gap in
                    ' F26:G35 are ignored.
                    For Each row In dr
                        If IsDBNull(row(1)) OrElse String.IsNullOrEmpty(CStr(row(1))) Then
                            Exit For
                        End If
                        adrz.Add(New KeyValuePair(Of String, String)(CStr(row(1)), CStr(row(0))))
                    Next
                    dr.Close()
                    ' Starte neue Liste
                    cmdA = New OleDb.OleDbCommand("SELECT * FROM [" & tableIP & "]", cn)
                    Dim id As Integer = 1
                    ' The first list, with Id 1, is added before any row is read, so rows before
                    ' the first address change land in the list named from B30.
                    Dim adre = adrz(0)
                    Dim pdl = New XLDataPointList(adre.Value)

                    pdl.Id = id
                    Me.Add(pdl)
                    ' lastAdress starts empty, so a row whose address is an empty string stays in
                    ' the current list, as a null one does.
                    Dim lastAdress = ""
                    Dim Ip As Integer = 0

                    dr = cmdA.ExecuteReader()
                    For Each row In dr
                        ' Ip counts every row read; the first nine are skipped, and rows with a
                        ' null column 7 add nothing.
                        Ip += 1
                        If Ip > 9 Then
                            If Not IsDBNull(row(7)) Then
                                ' Consecutive rows with the same address, or with none, stay in
                                ' the current list; column 7 gives the data point, column 8 the
                                ' text and column 12 the symbol.
                                If IsDBNull(row(2)) OrElse row(2).ToString() = lastAdress Then
                                    ' Alle DP die direkt nach einander mit gleicher Adresse kommen.
                                    If ImportSymbol Then
                                        pdl.Add(New XLDataPoint(Me) With {.DataPoint = row(7).ToString(), .Text = row(8).ToString(), .Symbol = row(12).ToString()})
                                    Else
                                        pdl.Add(New XLDataPoint(Me) With {.DataPoint = row(7).ToString(), .Text = row(8).ToString(), .Symbol = ""})
                                    End If
                                Else
                                    ' alle Dp, die woanders auftauchen
                                    Dim nAdre = (From x In adrz Where x.Key = row(2).ToString()).FirstOrDefault()

                                    If nAdre.Key IsNot Nothing Then
                                        ' A new address opens a new list with the next Id; an
                                        ' address that returns after another one gets a further
                                        ' list instead of rejoining its earlier one.
                                        id += 1
                                        pdl = New XLDataPointList(nAdre.Value)
                                        pdl.Id = id
                                        Me.Add(pdl)
                                        lastAdress = nAdre.Key
                                        If ImportSymbol Then
                                            pdl.Add(New XLDataPoint(Me) With {.DataPoint = row(7).ToString(), .Text = row(8).ToString(), .Symbol = row(12).ToString()})
                                        Else
                                            pdl.Add(New XLDataPoint(Me) With {.DataPoint = row(7).ToString(), .Text = row(8).ToString(), .Symbol = ""})
                                        End If
                                    Else
                                        Throw New ArgumentException("Die Moduladresse '" & row(2).ToString() & " war unerwartet.")
                                    End If
                                End If
                            End If
                            ' Checked after the row is handled, so at most rows 10 up to 501 are
                            ' read.
                            If Ip > 500 Then
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors are shown to the user and not passed on; the Finally block closes and
            ' disposes the connection in either case.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Importfehler")
        Finally
            If cn IsNot Nothing Then
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
                cn.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lade Signale aus einem CGM-File 
    ''' </summary>
    ''' <param name="strFile"></param>
    Private Sub LoadCGM(strFile As String)
        ' Reads "Belegung$", skips its first two rows and stops at the first row with a null
        ' column 0. Column 2 holds a sequence key: a new value opens a new list named by column 0
        ' with the next Id, while a repeated or null key keeps the current list. Column 3 gives
        ' the data point, column 5 the text, and the symbol is always empty, whatever ImportSymbol
        ' says.
        Dim cn As OleDb.OleDbConnection = Nothing

        Me.Clear()
        Try
            If File.Exists(strFile) Then
                cn = strFile.GetExcelConnection()
                cn.Open()
                Dim tableTrans = cn.GetExcelTables()
                Dim table = (From x In tableTrans Where x = "Belegung$").FirstOrDefault()

                If table IsNot Nothing Then
                    Dim cmd As New OleDb.OleDbCommand("SELECT * FROM [" & table & "]", cn)
                    Dim cnt As Integer = 0
                    Dim pdl As XLDataPointList = Nothing
                    Dim lastSeq As String = ""
                    Dim l As Integer = 0

                    For Each row In cmd.ExecuteReader()
                        l += 1
                        If l > 2 Then
                            If IsDBNull(row(0)) Then
                                Exit For
                            ElseIf IsDBNull(row(2)) OrElse row(2).ToString() = lastSeq Then
                                ' Alle DP die direkt nach einander mit gleicher Adresse kommen.
                                If pdl Is Nothing Then
                                    cnt += 1
                                    pdl = New XLDataPointList(row(0).ToString())
                                    pdl.Id = cnt
                                    Me.Add(pdl)
                                End If
                                pdl.Add(New XLDataPoint(Me) With {.DataPoint = row(3).ToString(), .Text = row(5).ToString(), .Symbol = ""})
                            Else
                                cnt += 1
                                pdl = New XLDataPointList(row(0).ToString())
                                pdl.Id = cnt
                                Me.Add(pdl)
                                lastSeq = row(2).ToString()
                                pdl.Add(New XLDataPoint(Me) With {.DataPoint = row(3).ToString(), .Text = row(5).ToString(), .Symbol = ""})
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' As in Load, errors end in a message box and the connection is released in Finally.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Importfehler")
        Finally
            If cn IsNot Nothing Then
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
                cn.Dispose()
            End If
        End Try
    End Sub
End Class
