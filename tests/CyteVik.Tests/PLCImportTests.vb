' Tests of reading PLC signal lists and drawing zips from PDF files that BuildPdf writes in
' memory. Text cells are placed by x and y, so the adapters must find rows and columns from
' positions alone. ShippedSystem builds the adapters from the config file the program ships, so
' Import chooses among the same adapters as at run time. The drawing tests embed a zip under a
' given name and expect only the one named Dokumentation to be read.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports CyteVik
Imports Xunit

' The PLC signal import: a PLC system picks the adapter for a file by its extension, and the PDF
' adapters turn a terminal list into data point lists. PDF drawing sources read the drawing zip
' embedded in a PDF.
Public Class PLCImportTests

    ''' <summary>
    ''' A PLC system as the shipped SPS\config.xml describes its first system (CreateList itself
    ''' reads the file as WPF content).
    ''' </summary>
    Private Shared Function ShippedSystem() As PLCSystem
        Dim doc As New Xml.XmlDocument
        doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SPS", "config.xml"))
        Dim node = DirectCast(doc.SelectSingleNode("/configuration/plcsystems/system"), Xml.XmlElement)
        ' The True argument lets Activator use a non-public parameterless constructor.
        Dim sys = DirectCast(Activator.CreateInstance(GetType(PLCSystem), True), PLCSystem)
        For Each adapter As Xml.XmlElement In node.SelectNodes("adapters/adapter")
            ' Each adapter type is looked up by the element's namespace and class attributes in
            ' PLCSystem's assembly; the True argument makes a missing type throw instead of giving
            ' Nothing.
            Dim t = GetType(PLCSystem).Assembly.GetType(adapter.GetAttribute("namespace") & "." & adapter.GetAttribute("class"), True)
            ' Each adapter is built from its own XML element and the system's file attribute.
            sys.Adapters.Add(DirectCast(Activator.CreateInstance(t, adapter, node.GetAttribute("file")), BaseAdapter))
        Next
        Return sys
    End Function

    <Fact>
    Public Sub BeckhoffTerminalListGivesDataPointsWithTextAndSymbol()
        ' Each cell is one shown string at its x position, as the PDF exports write them.
        Dim content As New StringBuilder
        ' Each call adds one text object: font F1 at 8 points, moved to (px, py), showing the
        ' text.
        Dim show = Sub(px As Integer, py As Integer, text As String) content.AppendFormat("BT /F1 8 Tf {0} {1} Td ({2}) Tj ET" & vbLf, px, py, text)
        show(52, 700, "Term 1 KL1104")
        Dim y = 680
        ' Rows go down from y 680 in steps of 15 (680, 665, 650), so End lands at 635.
        For Each row In {({"Input", "Taster Start", "S1"}), ({"Input", "Taster Stop", "S2"}), ({"Reserve"})}
            show(52, y, row(0))
            If row.Length > 1 Then
                ' Five filler cells at x 100 to 260 stand between the label and the text at 330
                ' and the symbol at 450; the Reserve row has only its label.
                For c = 1 To 5
                    show(60 + c * 40, y, "c" & c)
                Next
                show(330, y, row(1))
                show(450, y, row(2))
            End If
            y -= 15
        Next
        show(52, y, "End")
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".PDF")
        IO.File.WriteAllBytes(file, BuildPdf(content.ToString, Nothing, Nothing))
        Try
            Dim adapter = ShippedSystem().Import(file)

            Assert.IsType(Of BeckhoffDataAdapter)(adapter)
            Dim list = Assert.Single(adapter)
            Assert.Equal("KL1104", list.Name)
            ' Keys join the row label with its row number counted from 1: Input1, Input2 and
            ' Reserve3; the Reserve row has no text.
            Assert.Equal("Taster Start", list.GetDPText("Input1"))
            Assert.Equal("S2", list.GetDPSymbol("Input2"))
            Assert.Null(list.GetDPText("Reserve3"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub BAndRSignalListGivesAListPerCodeNamedWithItsSuffix()
        Dim content As New StringBuilder
        Dim show = Sub(px As Integer, py As Integer, text As String) content.AppendFormat("BT /F1 8 Tf {0} {1} Td ({2}) Tj ET" & vbLf, px, py, text)
        ' A header cell above the rows, at the x of the data point column.
        show(300, 780, "I/O-Typ")
        ' A suffix with a space names the list "E13"; one without a dash gives no suffix.
        For Each row In {({"760", "=A1-K 3", "E1", "DI1"}), ({"720", "A2", "E2", "DI2"})}
            ' Each row has cells at x 106, 231 and 300, and an Ende cell 20 below it; each
            ' expected list takes its base name from the x 231 cell and its point from the x 300
            ' cell.
            show(106, CInt(row(0)), row(1))
            show(231, CInt(row(0)), row(2))
            show(300, CInt(row(0)), row(3))
            show(50, CInt(row(0)) - 20, "Ende")
        Next
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".PDF")
        IO.File.WriteAllBytes(file, BuildPdf(content.ToString, Nothing, Nothing))
        Try
            Dim adapter As New BRDataAdapter
            adapter.Load(file)
            Assert.Equal({"E13:DI1", "E2:DI2"}, adapter.Cast(Of XLDataPointList).Select(Function(l) l.Name & ":" & String.Join(",", l.Select(Function(d) d.DataPoint))))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AKeyWithoutDigitsMatchesNoRowOfAListWithoutIdentifiers()
        Dim list As New XMLDataPointList("Data") From {New XMLDataPoint With {.Row = 0, .Text = "Start"}}
        ' The key R0 holds the digit 0 and finds row 0; Reserve holds none and finds nothing.
        Assert.Equal("Start", list.GetDPText("R0"))
        Assert.Null(list.GetDPText("Reserve"))
    End Sub

    <Fact>
    Public Sub AFileNoAdapterReadsGivesNothing()
        ' No adapter takes a .txt file, so Import gives Nothing; the file need not exist.
        Assert.Null(ShippedSystem().Import("Signale.txt"))
    End Sub

    ''' <summary>
    ''' A one-page PDF with the given page content (Helvetica as /F1) and, if Name is given, Data
    ''' as the embedded file Name.
    ''' </summary>
    Private Shared Function BuildPdf(Content As String, Name As String, Data As Byte()) As Byte()
        ' The catalog points a name tree entry at object 4 only when Name is given; objects 4 and
        ' 5 are written either way.
        Dim names = If(Name Is Nothing, "", " /Names << /EmbeddedFiles << /Names [(" & Name & ") 4 0 R] >> >>")
        ' Objects 5 and 7 carry streams: the embedded data, empty when Data is Nothing, and the
        ' page content.
        Dim streams As New Dictionary(Of Integer, Byte()) From {{5, If(Data, {})}, {7, Encoding.ASCII.GetBytes(Content)}}
        ' Objects 1 to 7 in order: catalog, page tree, page, file spec, embedded file, font and
        ' content; the two stream objects are left open here and closed by the /Length text.
        Dim objects = {
            "<< /Type /Catalog /Pages 2 0 R" & names & " >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 6 0 R >> >> /Contents 7 0 R >>",
            "<< /Type /Filespec /F (" & Name & ") /EF << /F 5 0 R >> >>",
            "<< /Type /EmbeddedFile",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<<"}
        Dim ms As New MemoryStream
        Dim write = Sub(s As String)
                        Dim b = Encoding.ASCII.GetBytes(s)
                        ms.Write(b, 0, b.Length)
                    End Sub
        write("%PDF-1.7" & vbLf)
        Dim offsets As New List(Of Long)
        For i = 1 To objects.Length
            ' Each object's byte offset is kept for the cross-reference table; ASCII output keeps
            ' byte and character counts equal.
            offsets.Add(ms.Position)
            write(i & " 0 obj" & vbLf & objects(i - 1))
            If streams.ContainsKey(i) Then
                write(" /Length " & streams(i).Length & " >>" & vbLf & "stream" & vbLf)
                ms.Write(streams(i), 0, streams(i).Length)
                write(vbLf & "endstream")
            End If
            write(vbLf & "endobj" & vbLf)
        Next
        Dim xref = ms.Position
        ' The table starts with the free entry 0, then lists objects 1 to 7; each entry is 10
        ' offset digits, a space, a 5-digit generation, a space, n, a space and a line break, the
        ' 20 bytes the PDF format fixes.
        write("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            write(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        ' startxref gives the table's offset, so a reader can find the table from the end of the
        ' file.
        write("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        Return ms.ToArray
    End Function

    <Fact>
    Public Sub PagesComeFromTheZipEmbeddedAsDokumentation()
        Dim zip As New MemoryStream
        ' True keeps the memory stream open when the archive is disposed, which writes the zip's
        ' directory.
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True)
            Using s = archive.CreateEntry("Plan.001").Open
                s.Write({1, 2, 3}, 0, 3)
            End Using
        End Using
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".pdf")
        IO.File.WriteAllBytes(file, BuildPdf("", "Dokumentation", zip.ToArray))
        Try
            ' GetStream gives the zip stored under Dokumentation, and the page comes back from it
            ' byte for byte.
            Using archive As New ZipArchive(PdfFileGroupEnumerator.GetStream(file))
                Dim page As New MemoryStream
                archive.GetEntry("Plan.001").Open.CopyTo(page)
                Assert.Equal(New Byte() {1, 2, 3}, page.ToArray)
            End Using
            IO.File.WriteAllBytes(file, BuildPdf("", "Anhang", zip.ToArray))
            ' The same zip under Anhang is not found, so GetStream gives Nothing.
            Assert.Null(PdfFileGroupEnumerator.GetStream(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub APdfWithoutTheDokumentationZipListsNoGroupsAndNoPages()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".pdf")
        ' The bytes under Anhang are no zip and are not named Dokumentation, so both enumerators
        ' start with no current group or page.
        IO.File.WriteAllBytes(file, BuildPdf("", "Anhang", New Byte() {1, 2, 3}))
        Try
            Assert.Null(New PdfFileGroupEnumerator(file).Current)
            Assert.Null(New PdfPageEnumerator(file, "Plan").Current)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
