''' <summary>
''' Builds a named list of data points from table cells copied to the clipboard, and looks up a
''' point's text or symbol by its identifier. CreateFromClipboard gets a two-dimensional string
''' table from GetExcelTableFromClipboard. That method tries the XML Spreadsheet format first, then
''' Clip's HTML reader, then Clip's CSV reader. The number of columns then decides which columns
''' become the identifier, the text and the symbol. Lookups scan the list in order and match with
''' XMLDataPoint.Equals, which compares the identifier or, when a point has none, its row number.
''' </summary>
Public Class XMLDataPointList
    Inherits List(Of XMLDataPoint)
    Implements IDataPointList
    Public Property Name As String Implements IDataPointList.Name
    Public Property Id As Integer Implements IDataPointList.Id
    Public Sub New(strName As String)
        Me.Name = strName
    End Sub
    Public Function GetDPText(strDP As String) As String Implements IDataPointList.GetDPText
        If strDP Is Nothing Then Return Nothing
        ' The first matching point wins, so a duplicate identifier later in the list is never
        ' returned, and no match gives Nothing.
        For Each DP As XMLDataPoint In Me
            If DP.Equals(strDP) Then
                Return DP.Text
            End If
        Next
        Return Nothing
    End Function

    Public Function GetDPSymbol(strDP As String) As String Implements IDataPointList.GetDPSymbol
        If strDP Is Nothing Then Return Nothing
        For Each DP As XMLDataPoint In Me
            If DP.Equals(strDP) Then
                Return DP.Symbol
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function CreateFromClipboard(strName As String) As XMLDataPointList
        'paste the excel table into
        Dim strExcelTable(,) As String = GetExcelTableFromClipboard()
        ' When no table is recognised on the clipboard, the result is Nothing rather than an empty
        ' list.
        If strExcelTable Is Nothing Then Return Nothing


        Dim list As New XMLDataPointList(strName)
        ' GetUpperBound(1) is the column count minus one. One column gives text only, two give
        ' identifier and text, and three add the symbol.
        Select Case strExcelTable.GetUpperBound(1)
            Case 0
                For r As Integer = 0 To strExcelTable.GetUpperBound(0)
                    ' Row is the zero-based array index. Equals compares against it when DataPoint
                    ' is left unset, as it is here.
                    Dim DP As New XMLDataPoint With {.Row = r, .Text = strExcelTable(r, 0)}
                    list.Add(DP)
                Next
            Case 1
                For r As Integer = 0 To strExcelTable.GetUpperBound(0)
                    Dim DP As New XMLDataPoint With {.Row = r, .DataPoint = strExcelTable(r, 0), .Text = strExcelTable(r, 1)}
                    list.Add(DP)
                Next
            Case 2
                For r As Integer = 0 To strExcelTable.GetUpperBound(0)
                    Dim DP As New XMLDataPoint With {.Row = r, .DataPoint = strExcelTable(r, 0), .Text = strExcelTable(r, 1), .Symbol = strExcelTable(r, 2)}
                    list.Add(DP)
                Next
            Case 3
                For r As Integer = 0 To strExcelTable.GetUpperBound(0)
                    ' With four columns the first one is ignored, so a row of A, B, C, D yields
                    ' identifier B, text C and symbol D.
                    Dim DP As New XMLDataPoint With {.Row = r, .DataPoint = strExcelTable(r, 1), .Text = strExcelTable(r, 2), .Symbol = strExcelTable(r, 3)}
                    list.Add(DP)
                Next
            ' Five or more columns are not mapped at all, so the whole paste gives Nothing.
            Case Else
                Return Nothing
        End Select

        Return list
    End Function


    ''' <summary>
    ''' Read cells copied from excel into a table
    ''' </summary>
    Private Shared Function GetExcelTableFromClipboard() As String(,)
        'Determine if it's a table cells that are copied from excel, "XML Spreadsheet" format
        Dim stream As System.IO.MemoryStream = CType(System.Windows.Clipboard.GetDataObject().GetData("XML Spreadsheet"), System.IO.MemoryStream)
        If stream IsNot Nothing Then 'yes
            stream.SetLength(stream.Length - 1)
            Dim ns As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim Workbook As XElement = XElement.Load(stream)
            stream.Close()

            'Find the first table
            Dim Table As XElement = Workbook.Descendants(ns + "Table").First()
            ' The array is sized from the table's declared expanded counts, not from the Row and
            ' Cell elements present. Rows and cells that the XML skips therefore still have a
            ' slot.
            Dim columnCount As Integer = Integer.Parse(Table.Attribute(ns + "ExpandedColumnCount").Value)
            Dim rowCount As Integer = Integer.Parse(Table.Attribute(ns + "ExpandedRowCount").Value)
            Dim content(rowCount - 1, columnCount - 1) As String
            'Read all cells
            Dim r As Integer = 0
            For Each Row As XElement In Table.Descendants(ns + "Row")
                ' Row and cell positions are one-based counters. An Index attribute moves the
                ' counter to that position, and later siblings continue from there. For example,
                ' two rows without Index followed by one with Index 5 fill array rows 0, 1 and 4.
                r += 1

                'Maybe a empty row is skipped, adjust the row index
                Dim rowIndex As XAttribute = Row.Attribute(ns + "Index")
                If rowIndex IsNot Nothing Then
                    r = Integer.Parse(rowIndex.Value)
                End If

                Dim cellCount As Integer = 0
                For Each Cell As XElement In Row.Descendants(ns + "Cell")
                    cellCount += 1
                    'Maybe a empty cell is skipped, adjust the cell index
                    Dim cellIndex As XAttribute = Cell.Attribute(ns + "Index")
                    If cellIndex IsNot Nothing Then
                        cellCount = Integer.Parse(cellIndex.Value)
                    End If
                    ' A cell without a Data element stays empty.
                    Dim data As XElement = Cell.Descendants(ns + "Data").FirstOrDefault()
                    'And now insert the data in the cell
                    If data IsNot Nothing Then content(r - 1, cellCount - 1) = data.Value
                Next
            Next
            Return content

        End If

        'regular excel cells, in "HTML" format
        Dim HtmlTable(,) As String = Clip.ReadHtmlClipboard()
        If HtmlTable IsNot Nothing Then Return HtmlTable

        'regular excel cells, in text "CSV" format
        Dim CSVTable As List(Of String()) = Clip.ReadCSVClipboard()
        If CSVTable IsNot Nothing AndAlso CSVTable.Count > 0 Then
            ' The first row's length sets the width. Longer later rows are cut at that width, and
            ' shorter ones leave their remaining cells as Nothing.
            Dim columnCount As Integer = CSVTable(0).GetUpperBound(0) + 1
            Dim rowCount As Integer = CSVTable.Count
            Dim strTable(rowCount - 1, columnCount - 1) As String
            For r As Integer = 0 To CSVTable.Count - 1
                For c As Integer = 0 To Math.Min(CSVTable(r).GetUpperBound(0), strTable.GetUpperBound(1))
                    strTable(r, c) = CSVTable(r)(c)
                Next
            Next
            Return strTable
        End If


        Return Nothing
    End Function

End Class

Public Class XMLDataPoint
    Public Property Row As Integer
    Public Property DataPoint As String
    Public Property Text As String
    Public Property Symbol As String

    Public Function Equals(strDP As String) As Boolean
        If DataPoint IsNot Nothing Then
            ' With an identifier present, only exact string equality matches, and the row is not
            ' consulted.
            Return DataPoint = strDP
        Else
            ' Without an identifier, the digits of the query are compared with the row. For
            ' example, "R12" becomes 12 and matches Row 12, the thirteenth row. A query without
            ' digits matches no row.
            Dim number As Integer
            Return Integer.TryParse(System.Text.RegularExpressions.Regex.Replace(strDP, "[^\d]", ""), number) AndAlso number = Row
        End If
    End Function
End Class
