' Keeps a file-backed CAD clipboard at Config.CadClipboard, plus an in-memory history of at most
' 20 byte buffers that can be walked backwards. It also reads and writes the system clipboard as
' CSV rows, HTML tables, XML Spreadsheet data and VB array source text. WriteClipboard is the
' single path that writes the file. It also records the buffer in the history and resets the pop
' cursor. The nested command classes route through it: Write, and also ExpandPart and CombinePart,
' which read the file, rebuild the page and write it back. Read loads the file into a view model.
Imports Teldatra.CadLib
Imports System.IO
Imports System.Windows
Imports System.Text
Imports System.Xml


''' <summary>
''' All members are shared, so the history, the pop cursor and the command instances exist once for
''' the whole process, whatever the number of Clip instances.
''' </summary>
Public Class Clip
    ''' <summary>
    ''' Each command is created once, and the four read-only properties below hand out these same
    ''' instances for binding.
    ''' </summary>
    Private Shared m_Write As System.Windows.Input.ICommand = New Write()
    Private Shared m_Read As System.Windows.Input.ICommand = New Read()
    Private Shared m_Expand As System.Windows.Input.ICommand = New ExpandPart
    Private Shared m_Combine As System.Windows.Input.ICommand = New CombinePart
    ''' <summary>
    ''' Index into m_Clip of the entry PopClipboard stepped from last; -1 while the history is
    ''' empty, and reset to the newest entry by every read, write and push.
    ''' </summary>
    Private Shared m_LastRead As Integer = -1
    ''' <summary>
    ''' Buffer history, oldest at index 0 and newest at the end; WriteClipboard and PushClipboard
    ''' trim it to 20 entries by dropping index 0.
    ''' </summary>
    Private Shared m_Clip As List(Of Byte()) = New List(Of Byte())

    Public Sub New()
        'Do nothing
    End Sub

    Public Shared ReadOnly Property WriteCommand() As System.Windows.Input.ICommand
        Get
            Return m_Write
        End Get
    End Property
    Public Shared ReadOnly Property ReadCommand() As System.Windows.Input.ICommand
        Get
            Return m_Read
        End Get
    End Property
    Public Shared ReadOnly Property ExpandCommand() As System.Windows.Input.ICommand
        Get
            Return m_Expand
        End Get
    End Property
    Public Shared ReadOnly Property CombineCommand() As System.Windows.Input.ICommand
        Get
            Return m_Combine
        End Get
    End Property


    ''' <summary>
    ''' Returns the whole clipboard file, or Nothing when the file is missing or empty; the buffer
    ''' is sized from the file length and filled by one Read call.
    ''' </summary>
    Public Shared Function ReadClipboard() As Byte()
        ' Resets the pop cursor before touching the file, so after three writes the cursor is 2
        ' and the next PopClipboard returns m_Clip(1).
        m_LastRead = m_Clip.Count - 1
        Dim FI As FileInfo = New FileInfo(Config.CadClipboard)
        If FI.Exists Then
            If FI.Length > 0 Then
                Dim FS As FileStream = New FileStream(Config.CadClipboard, FileMode.Open, FileAccess.Read)
                Dim Buffer(FI.Length - 1) As Byte
                FS.Read(Buffer, 0, Buffer.Length)
                FS.Close()
                Return Buffer
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each call moves the cursor one entry older and returns that entry; at cursor 0 or -1 it
    ''' falls back to ReadClipboard, which also resets the cursor to the newest entry. With three
    ''' entries and cursor 2, calls return m_Clip(1), then m_Clip(0), then the file contents.
    ''' </summary>
    Public Shared Function PopClipboard() As Byte()
        If m_LastRead > 0 Then
            m_LastRead -= 1
            Return m_Clip(m_LastRead)
        End If

        Return ReadClipboard()
    End Function

    ''' <summary>
    ''' Reads the CSV data from the clipboard (works with Excel/Word)
    ''' </summary>
    Public Shared Function ReadCSVClipboard() As List(Of String())
        ' Rows are split at CRLF with empty lines dropped, and each row is split at every comma,
        ' with quotes left uninterpreted; Nothing is returned when no CSV data is present.
        Dim srcStr As String = Clipboard.GetData("CSV")

        If srcStr IsNot Nothing Then
            Dim Result As List(Of String()) = New List(Of String())
            For Each str As String In srcStr.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Result.Add(str.Split(New Char() {","}))
            Next
            Return Result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts the HTML fragment out of the HTML clipboard format, parses it as XML and lays the text
    ''' of every TD element row-major into a rows-by-columns array; any parse or conversion failure
    ''' yields Nothing.
    ''' </summary>
    Public Shared Function ReadHtmlClipboard() As String(,)
        Dim str As String = Clipboard.GetData(DataFormats.Html)
        If str IsNot Nothing Then
            Try
                'read the StartHTML & EndHTML
                Dim startPos As Integer = Clip.GetNumeric("StartHTML:", str)
                ' Both header values are byte offsets, which is why the slice is taken from the
                ' UTF-8 bytes of the string rather than from its characters.
                Dim endPos As Integer = Clip.GetNumeric("EndHTML:", str)
                ' Entities other than &amp; and &lt; are decoded, and an XML declaration is prepended
                ' so that XmlDocument can load the fragment. Markup that is not well-formed XML
                ' throws, and the method returns Nothing.
                str = System.Net.WebUtility.HtmlDecode(Encoding.UTF8.GetString(Encoding.UTF8.GetBytes(str), startPos, endPos - startPos).Replace("&amp;", "&amp;amp;").Replace("&lt;", "&amp;lt;"))
                str = "<?xml version=""1.0""?>" + vbCrLf + str

                Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(str)
                Dim M As MemoryStream = New MemoryStream(buffer)
                Dim xDoc As Xml.XmlDocument = New Xml.XmlDocument()
                ' Without a resolver, Load does not fetch external DTDs or entities referenced by
                ' the pasted markup.
                xDoc.XmlResolver = Nothing
                xDoc.Load(M)
                ' Tag lookup in an XmlDocument is case-sensitive, so only uppercase TR and TD
                ' elements are counted.
                Dim rowCount As Integer = xDoc.GetElementsByTagName("TR").Count
                Dim ColList As XmlNodeList = xDoc.GetElementsByTagName("TD")
                ' Cells per row are rounded up: 12 TD elements in 3 TR rows give 4 columns, 5 in 2
                ' give 3. With no TR at all, the division result cannot convert to Integer, and
                ' the Catch turns that into Nothing.
                Dim ColCount As Integer = Math.Ceiling(ColList.Count / rowCount)
                ' Both conditions are evaluated; a table with TR rows but no TD cells gives
                ' ColCount 0 and falls through to Nothing.
                If rowCount > 0 And ColCount > 0 Then
                    Dim Result(rowCount - 1, ColCount - 1) As String
                    Dim R As Integer = 0
                    Dim C As Integer = 0
                    ' Cells are placed by a running counter that ignores TR boundaries, so 5 TD
                    ' elements in 2 rows with ColCount 3 fill row 0 completely, put two cells in
                    ' row 1 and leave Result(1, 2) as Nothing.
                    For Each node As XmlNode In ColList
                        Result(R, C) = node.InnerText
                        C += 1
                        If C = ColCount Then
                            C = 0
                            R += 1
                        End If
                    Next
                    M.Close()
                    Return Result
                End If
            Catch ex As Exception

            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the header key, takes the text after it up to the next CR and returns it as an Integer
    ''' when IsNumeric accepts it. The key "StartHTML:" followed by "0000000105" and a CR gives 105.
    ''' A missing key, a missing CR or non-numeric text gives -1.
    ''' </summary>
    Private Shared Function GetNumeric(ByVal strSearch As String, ByVal strSource As String) As Integer
        If strSource Is Nothing Or strSearch Is Nothing Then Return -1
        Dim Pos As Integer = strSource.IndexOf(strSearch)
        If Pos >= 0 Then
            Dim szTmp As String = strSource.Substring(Pos + strSearch.Length)
            Pos = szTmp.IndexOf(vbCr)
            If Pos >= 0 Then
                szTmp = szTmp.Substring(0, Pos)
                If IsNumeric(szTmp) Then Return szTmp
            End If
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Turns objects into a table for the array overload: row 0 holds the property names of the
    ''' first object and row i holds the values of the i-th object. Properties whose value is
    ''' Nothing leave their cell as Nothing.
    ''' </summary>
    Public Shared Sub WriteXMLClipboard(ByVal List As IEnumerable(Of Object))
        Dim TableData(,) As String = Nothing
        Dim Row As Integer = 0
        For Each M In List
            Row += 1
            Dim P As List(Of PropertyObject) = PropertyObject.GetProperties(M)
            Dim Col As Integer = 0

            For Each PP As PropertyObject In P
                ' The array is dimensioned once, at the first property seen, because only then is
                ' the column count known; it has List.Count + 1 rows and as many columns as the
                ' first object has properties. An empty list leaves it Nothing.
                If TableData Is Nothing Then ReDim TableData(List.Count, P.Count - 1)
                If Row = 1 Then
                    TableData(0, Col) = PP.Name
                End If
                Dim objValue As Object = PP.Value
                If objValue IsNot Nothing Then
                    TableData(Row, Col) = objValue.ToString
                End If
                Col += 1
            Next
        Next

        WriteXMLClipboard(TableData)
    End Sub

    ''' <summary>
    ''' Writes the table as a single-sheet XML Spreadsheet under the "XML Spreadsheet" clipboard
    ''' format, with one Row per first index and one Cell per second index; a Nothing table clears
    ''' the clipboard to empty text instead.
    ''' </summary>
    Public Shared Sub WriteXMLClipboard(ByVal TableData(,) As String)
        If TableData Is Nothing Then
            Clipboard.SetText("")
            Exit Sub
        End If
        Dim XMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode = XMLDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        ' DocumentElement is still Nothing here, so the declaration becomes the first node and the
        ' Workbook root is appended after it later.
        XMLDoc.InsertBefore(xmlNode, XMLDoc.DocumentElement)
        Dim Workbook As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Workbook", "urn:schemas-microsoft-com:office:spreadsheet")
        Dim Worksheet As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Worksheet", "urn:schemas-microsoft-com:office:spreadsheet")
        Dim N As Xml.XmlNode = Worksheet.Attributes.Append(XMLDoc.CreateAttribute("ss", "Name", "urn:schemas-microsoft-com:office:spreadsheet"))
        N.Value = "Tabelle1"
        Dim WTable As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Table", "urn:schemas-microsoft-com:office:spreadsheet")
        For Row = 0 To TableData.GetUpperBound(0)
            Dim WRow As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Row", "urn:schemas-microsoft-com:office:spreadsheet")
            For Col = 0 To TableData.GetUpperBound(1)
                Dim WCell As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Cell", "urn:schemas-microsoft-com:office:spreadsheet")
                Dim WData As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Data", "urn:schemas-microsoft-com:office:spreadsheet")
                If TableData(Row, Col) IsNot Nothing Then
                    ' A cell is typed Number only when IsNumeric and Integer.TryParse both accept
                    ' it; " 42" becomes Number with text "42", while "99999999999", which exceeds
                    ' Integer, stays a String with its text unchanged.
                    If IsNumeric(TableData(Row, Col)) Then

                        'Meine Postleitzahlen sind leider mit 1, 2 oder sogar 3 führenden Zeichen gespeichert!
                        Dim Tmp As String = TableData(Row, Col)
                        Dim Numeric As Integer = 0
                        If Integer.TryParse(Tmp, Numeric) Then
                            N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                            N.Value = "Number"
                            WData.InnerText = TableData(Row, Col).Trim
                        Else
                            N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                            N.Value = "String"
                            WData.InnerText = TableData(Row, Col)
                        End If
                    Else
                        N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "String"
                        WData.InnerText = TableData(Row, Col)

                    End If
                Else
                    ' Nothing cells still get a Data element typed String with no text, so every
                    ' row carries the full column count.
                    N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                    N.Value = "String"

                End If
                WCell.AppendChild(WData)
                WRow.AppendChild(WCell)
            Next
            WTable.AppendChild(WRow)
        Next
        ' The tree is attached only after all rows are built, nested Workbook, Worksheet, Table.
        XMLDoc.AppendChild(Workbook)
        Workbook.AppendChild(Worksheet)
        Worksheet.AppendChild(WTable)

        Dim M As MemoryStream = New MemoryStream()
        XMLDoc.Save(M)
        M.Seek(0, SeekOrigin.Begin)
        Clipboard.SetData("XML Spreadsheet", M)
        M.Close()

    End Sub

    ''' <summary>
    ''' Same layout as the overload above, with three differences. The root declares the o, x and ss
    ''' namespace prefixes itself. A copy of Format is placed before the worksheet. Cells get
    ''' StyleIDs. Here every IsNumeric value becomes a Number, and its text is not trimmed.
    ''' </summary>
    Public Shared Sub WriteXMLClipboard(ByVal TableData(,) As String, ByVal Format As Xml.XmlNode)
        If TableData Is Nothing Then
            Clipboard.SetText("")
            Exit Sub
        End If
        Dim XMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode = XMLDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        XMLDoc.InsertBefore(xmlNode, XMLDoc.DocumentElement)
        ' Created with a namespace but no prefix, so Workbook sits in the default namespace, while
        ' its children use the ss prefix declared just below.
        Dim Workbook As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "Workbook", "urn:schemas-microsoft-com:office:spreadsheet")
        Dim N As Xml.XmlNode = Workbook.Attributes.Append(XMLDoc.CreateAttribute("xmlns:o"))
        N.Value = "urn:schemas-microsoft-com:office:office"
        N = Workbook.Attributes.Append(XMLDoc.CreateAttribute("xmlns:x"))
        N.Value = "urn:schemas-microsoft-com:office:excel"
        N = Workbook.Attributes.Append(XMLDoc.CreateAttribute("xmlns:ss"))
        N.Value = "urn:schemas-microsoft-com:office:spreadsheet"

        Dim Worksheet As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Worksheet", "urn:schemas-microsoft-com:office:spreadsheet")
        N = Worksheet.Attributes.Append(XMLDoc.CreateAttribute("ss", "Name", "urn:schemas-microsoft-com:office:spreadsheet"))
        N.Value = "Tabelle1"

        Dim WTable As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Table", "urn:schemas-microsoft-com:office:spreadsheet")
        ' The table carries a fixed StyleID, and the Select below gives columns 0 to 4 their own
        ' StyleIDs; column 5 and beyond get none.
        N = WTable.Attributes.Append(XMLDoc.CreateAttribute("ss", "StyleID", "urn:schemas-microsoft-com:office:spreadsheet"))
        N.Value = "s69"

        For Row = 0 To TableData.GetUpperBound(0)
            Dim WRow As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Row", "urn:schemas-microsoft-com:office:spreadsheet")
            For Col = 0 To TableData.GetUpperBound(1)
                Dim WCell As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Cell", "urn:schemas-microsoft-com:office:spreadsheet")
                Select Case Col
                    Case 0
                        N = WCell.Attributes.Append(XMLDoc.CreateAttribute("ss", "StyleID", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "s397"
                    Case 1
                        N = WCell.Attributes.Append(XMLDoc.CreateAttribute("ss", "StyleID", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "s789"
                    Case 2
                        N = WCell.Attributes.Append(XMLDoc.CreateAttribute("ss", "StyleID", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "s926"
                    Case 3
                        N = WCell.Attributes.Append(XMLDoc.CreateAttribute("ss", "StyleID", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "s468"
                    Case 4
                        N = WCell.Attributes.Append(XMLDoc.CreateAttribute("ss", "StyleID", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "s474"
                End Select

                Dim WData As Xml.XmlNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, "ss", "Data", "urn:schemas-microsoft-com:office:spreadsheet")
                If TableData(Row, Col) IsNot Nothing Then
                    If IsNumeric(TableData(Row, Col)) Then
                        N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "Number"
                        WData.InnerText = TableData(Row, Col)
                    Else
                        N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                        N.Value = "String"
                        WData.InnerText = TableData(Row, Col)

                    End If
                Else
                    N = WData.Attributes.Append(XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet"))
                    N.Value = "String"

                End If
                WCell.AppendChild(WData)
                WRow.AppendChild(WCell)
            Next
            WTable.AppendChild(WRow)
        Next

        XMLDoc.AppendChild(Workbook)
        ' ImportNode with deep set to True copies Format and its whole subtree into XMLDoc; a node
        ' owned by another document cannot be appended directly.
        Workbook.AppendChild(XMLDoc.ImportNode(Format, True))
        Workbook.AppendChild(Worksheet)
        Worksheet.AppendChild(WTable)

        Dim M As MemoryStream = New MemoryStream()
        XMLDoc.Save(M)
        M.Seek(0, SeekOrigin.Begin)
        Clipboard.SetData("XML Spreadsheet", M)
        M.Close()

    End Sub

    ''' <summary>
    ''' Puts VB source on the clipboard declaring the buffer as a Byte array literal, 16 values per
    ''' line. A line break ends each line with the continuation "_" and indents the next one. Bytes
    ''' 1, 2, 3 give "Dim buffer() As Byte = {1, 2, 3}". An empty buffer leaves the clipboard
    ''' untouched.
    ''' </summary>
    Public Shared Sub WriteVBArray(ByVal buffer() As Byte)
        If buffer.Length = 0 Then Exit Sub
        Dim SB As StringBuilder = New StringBuilder
        Dim Zeile As Integer = 0
        SB.Append("Dim buffer() As Byte = {")
        For Each B As Byte In buffer
            If Zeile = 16 Then
                SB.AppendLine("_")
                SB.Append("                        ")
                Zeile = 0
            End If
            SB.Append(B.ToString)
            SB.Append(", ")
            Zeile += 1
        Next
        ' Drops the ", " that follows the last value; the length check at the top guarantees there
        ' is one to remove.
        SB.Remove(SB.Length - 2, 2)
        SB.AppendLine("}")
        Clipboard.SetText(SB.ToString)
    End Sub
    ''' <summary>
    ''' Overwrites the clipboard file and appends the buffer as the newest history entry; a Nothing
    ''' buffer changes nothing. The 21st write removes index 0, leaving 20 entries with the cursor
    ''' at 19.
    ''' </summary>
    Public Shared Sub WriteClipboard(ByVal Buffer() As Byte)
        If Buffer Is Nothing = False Then
            Dim FS As FileStream = New FileStream(Config.CadClipboard, FileMode.Create)
            FS.Write(Buffer, 0, Buffer.Length)
            FS.Close()
            m_Clip.Add(Buffer)
            If m_Clip.Count > 20 Then m_Clip.RemoveAt(0)
            m_LastRead = m_Clip.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Adds to the history without touching the file. The buffer is inserted just before the newest
    ''' entry and the cursor is set to the newest, so it is what the next PopClipboard returns. For
    ''' example, history A, B plus push C gives A, C, B, and the pop returns C.
    ''' </summary>
    Public Shared Sub PushClipboard(ByVal Buffer() As Byte)
        If Buffer Is Nothing = False Then
            Dim n As Integer = m_Clip.Count
            If n > 0 Then
                m_Clip.Insert(n - 1, Buffer)
            Else
                m_Clip.Add(Buffer)
            End If
            If m_Clip.Count > 20 Then m_Clip.RemoveAt(0)
            m_LastRead = m_Clip.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Copies either a raw byte array or the page of a WSCViewModel, serialized by ToArray, through
    ''' WriteClipboard; a view model without a page writes nothing.
    ''' </summary>
    Public Class Write
        Implements System.Windows.Input.ICommand
        Private m_CanExecute As Boolean
        Private m_Raising As Boolean


        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            ' TypeName yields "Byte()" only for a byte array and "Nothing" for a missing
            ' parameter, so Nothing disables the command.
            Dim NewValue As Boolean = TypeName(parameter) = "Byte()" OrElse TypeOf parameter Is WSCViewModel
            ' The event is not raised again while it is being raised, so the re-queries it
            ' triggers end.
            If NewValue <> m_CanExecute Then
                m_CanExecute = NewValue
                If Not m_Raising Then
                    m_Raising = True
                    Try
                        RaiseEvent CanExecuteChanged(Me, New EventArgs)
                    Finally
                        m_Raising = False
                    End Try
                End If
            End If
            Return NewValue
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            If TypeName(parameter) = "Byte()" Then
                WriteClipboard(parameter)
            Else
                If TypeOf parameter Is WSCViewModel Then
                    Dim Page As WSPage = DirectCast(parameter, WSCViewModel).Page
                    If Page IsNot Nothing Then
                        WriteClipboard(Page.ToArray)
                    End If
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Loads the clipboard file into a WSCViewModel through a memory stream; the command is enabled
    ''' only for that parameter type, and ReadClipboard also resets the pop cursor.
    ''' </summary>
    Public Class Read
        Implements System.Windows.Input.ICommand
        Private m_CanExecute As Boolean
        Private m_Raising As Boolean

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Dim NewValue As Boolean = TypeOf parameter Is WSCViewModel

            If NewValue <> m_CanExecute Then
                m_CanExecute = NewValue
                If Not m_Raising Then
                    m_Raising = True
                    Try
                        RaiseEvent CanExecuteChanged(Me, New EventArgs)
                    Finally
                        m_Raising = False
                    End Try
                End If
            End If
            Return NewValue
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            If TypeOf parameter Is WSCViewModel Then
                Dim WSC As WSCViewModel = parameter
                Dim Buffer() As Byte = ReadClipboard()
                If Buffer Is Nothing = False Then
                    Using M As MemoryStream = New MemoryStream(Buffer)
                        WSC.Load(M)
                        M.Close()
                    End Using
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Always enabled, and it ignores its parameter. It opens the page stored in the clipboard file
    ''' and takes the part with the smallest Position.ToLinear. It puts that part's Split pieces
    ''' into a page made by CreateNew from the original, then writes the result back. An empty file,
    ''' an unopenable page or a page without parts changes nothing.
    ''' </summary>
    Public Class ExpandPart
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Dim Buffer() As Byte = ReadClipboard()
            If Buffer Is Nothing = False Then
                Dim M As MemoryStream = New MemoryStream(Buffer)
                Dim Page As WSPage = WSPage.Open(M)
                M.Close()
                If Page Is Nothing = False Then
                    ' OrderBy is a stable sort, so among parts with equal linear positions the one
                    ' earliest in Children wins.
                    Dim FirstPart As WSPart = Page.Children.OfType(Of WSPart).OrderBy(Function(T) T.Position.ToLinear).FirstOrDefault
                    If FirstPart Is Nothing = False Then
                        Page = WSPage.CreateNew(Page)
                        Page.Children.AddRange(FirstPart.Split)
                        WriteClipboard(Page.ToArray)
                    End If
                End If
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Always enabled, and it ignores its parameter. It reads the page from the clipboard file,
    ''' converts the whole page into one part with ToWSPart, and puts that single part on a page
    ''' made by CreateNew from the original. It writes the result back, which also records it in the
    ''' history.
    ''' </summary>
    Public Class CombinePart
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Dim Buffer() As Byte = ReadClipboard()
            If Buffer Is Nothing = False Then
                Dim M As MemoryStream = New MemoryStream(Buffer)
                Dim Page As WSPage = WSPage.Open(M)
                M.Close()

                If Page Is Nothing = False Then
                    Dim Part As WSPart = Page.ToWSPart
                    Page = WSPage.CreateNew(Page)
                    Page.Children.Add(Part)
                    WriteClipboard(Page.ToArray)
                End If
            End If
        End Sub
    End Class
End Class
