' Stand-in for the workbook and worksheet objects of the spreadsheet program ("Excel.Application",
' not served). Only the members that 004_CyteVik calls. A workbook file is SpreadsheetML 2003 XML
' (Workbook/Worksheet ss:Name/Table/Row/Cell ss:Index ss:Formula/Data ss:Type), which the stand-in
' reads and writes; it keeps cell values and formulas, not formats.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace Excel

    ''' <summary>
    ''' One open workbook file.
    ''' </summary>
    Public Class Workbook
        Friend Shared ReadOnly ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

        Private ReadOnly m_Owner As Workbooks
        Private ReadOnly m_FullName As String
        Private ReadOnly m_ReadOnly As Boolean
        Private ReadOnly m_Sheets As New Sheets

        Friend Sub New(owner As Workbooks, fullName As String, asReadOnly As Boolean)
            m_Owner = owner
            m_FullName = fullName
            m_ReadOnly = asReadOnly OrElse (File.GetAttributes(fullName) And FileAttributes.ReadOnly) <> 0
            Load()
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(m_FullName)
            End Get
        End Property

        Friend ReadOnly Property FullName As String
            Get
                Return m_FullName
            End Get
        End Property

        ''' <summary>
        ''' True when the workbook was opened read-only or its file is read-only.
        ''' </summary>
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return m_ReadOnly
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return m_Sheets
            End Get
        End Property

        ''' <summary>
        ''' Writes the workbook back to its file.
        ''' </summary>
        Public Sub Save()
            If m_ReadOnly Then Throw New IOException(Name & " is open read-only and cannot be saved.")
            Dim root = New XElement(ss + "Workbook",
                                    New XAttribute(XNamespace.Xmlns + "ss", ss.NamespaceName),
                                    New XAttribute("xmlns", ss.NamespaceName))
            For Each sheet In m_Sheets.List
                root.Add(sheet.ToXml)
            Next
            Dim doc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                                    New XProcessingInstruction("mso-application", "progid=""Excel.Sheet"""),
                                    root)
            doc.Save(m_FullName)
        End Sub

        ''' <summary>
        ''' Closes the workbook; it is saved first only when SaveChanges is True.
        ''' </summary>
        Public Sub Close(SaveChanges As Boolean)
            If SaveChanges Then Save()
            m_Owner.Remove(Me)
        End Sub

        Private Sub Load()
            Dim doc = XDocument.Load(m_FullName)
            For Each element In doc.Root.Elements(ss + "Worksheet")
                m_Sheets.Add(Worksheet.FromXml(element))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The worksheets of a workbook, counted from 1 or found by name.
    ''' </summary>
    Public Class Sheets
        Friend ReadOnly List As New List(Of Worksheet)

        Friend Sub New()
        End Sub

        Friend Sub Add(sheet As Worksheet)
            List.Add(sheet)
        End Sub

        ''' <summary>
        ''' A worksheet by its number (from 1) or by its name, ignoring case.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    Dim found = List.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No worksheet is named " & CStr(Index) & ".", NameOf(Index))
                    Return found
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One worksheet: its cells by row and column (both from 1).
    ''' </summary>
    Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384

        Friend Class Cell
            Public Value As Object
            Public Formula As String
        End Class

        Private ReadOnly m_Name As String
        Private m_Cells As New Dictionary(Of Long, Cell)

        Friend Sub New(name As String)
            m_Name = name
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' The cells named by an A1 address: "D45", "A21:F2000", "25:25" (whole rows) or "A:C".
        ''' </summary>
        Public ReadOnly Property Range(Address As String) As Range
            Get
                Return Excel.Range.Parse(Me, Address)
            End Get
        End Property

        ''' <summary>
        ''' All cells of the sheet; Cells(row, column) picks one.
        ''' </summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn)
            End Get
        End Property

        Private Shared Function Key(row As Integer, column As Integer) As Long
            Return CLng(row) * (MaxColumn + 1) + column
        End Function

        Friend Function GetCell(row As Integer, column As Integer) As Cell
            Dim cell As Cell = Nothing
            m_Cells.TryGetValue(Key(row, column), cell)
            Return cell
        End Function

        ''' <summary>
        ''' Stores a cell; an empty one (no value, no formula) is removed.
        ''' </summary>
        Friend Sub SetCell(row As Integer, column As Integer, value As Object, formula As String)
            If value Is Nothing AndAlso String.IsNullOrEmpty(formula) Then
                m_Cells.Remove(Key(row, column))
            Else
                m_Cells(Key(row, column)) = New Cell With {.Value = value, .Formula = formula}
            End If
        End Sub

        ''' <summary>
        ''' Moves the cells of the columns first to last at or below row fromRow down by count rows;
        ''' cells pushed past the last row are lost.
        ''' </summary>
        Friend Sub ShiftDown(fromRow As Integer, count As Integer, firstColumn As Integer, lastColumn As Integer)
            Dim moved As New Dictionary(Of Long, Cell)
            For Each entry In m_Cells
                Dim row = CInt(entry.Key \ (MaxColumn + 1))
                Dim column = CInt(entry.Key Mod (MaxColumn + 1))
                If row >= fromRow AndAlso column >= firstColumn AndAlso column <= lastColumn Then
                    If row + count <= MaxRow Then moved(Key(row + count, column)) = entry.Value
                Else
                    moved(entry.Key) = entry.Value
                End If
            Next
            m_Cells = moved
        End Sub

        Friend Shared Function FromXml(element As XElement) As Worksheet
            Dim ss = Workbook.ss
            Dim sheet As New Worksheet(CStr(element.Attribute(ss + "Name")))
            Dim table = element.Element(ss + "Table")
            If table Is Nothing Then Return sheet

            Dim row = 0
            For Each rowElement In table.Elements(ss + "Row")
                row = If(rowElement.Attribute(ss + "Index") IsNot Nothing, CInt(rowElement.Attribute(ss + "Index")), row + 1)
                Dim column = 0
                For Each cellElement In rowElement.Elements(ss + "Cell")
                    column = If(cellElement.Attribute(ss + "Index") IsNot Nothing, CInt(cellElement.Attribute(ss + "Index")), column + 1)
                    sheet.SetCell(row, column, ReadData(cellElement.Element(ss + "Data")), CStr(cellElement.Attribute(ss + "Formula")))
                    ' A merged cell covers the next MergeAcross columns too.
                    If cellElement.Attribute(ss + "MergeAcross") IsNot Nothing Then column += CInt(cellElement.Attribute(ss + "MergeAcross"))
                Next
            Next
            Return sheet
        End Function

        Private Shared Function ReadData(data As XElement) As Object
            If data Is Nothing Then Return Nothing
            Dim text = data.Value
            Select Case CStr(data.Attribute(Workbook.ss + "Type"))
                Case "Number"
                    Return Double.Parse(text, CultureInfo.InvariantCulture)
                Case "DateTime"
                    Return DateTime.Parse(text, CultureInfo.InvariantCulture)
                Case "Boolean"
                    Return text = "1"
                Case Else
                    Return text
            End Select
        End Function

        Friend Function ToXml() As XElement
            Dim ss = Workbook.ss
            Dim table As New XElement(ss + "Table")
            For Each rowGroup In m_Cells.GroupBy(Function(x) x.Key \ (MaxColumn + 1)).OrderBy(Function(x) x.Key)
                Dim rowElement As New XElement(ss + "Row", New XAttribute(ss + "Index", rowGroup.Key))
                For Each entry In rowGroup.OrderBy(Function(x) x.Key)
                    Dim cellElement As New XElement(ss + "Cell", New XAttribute(ss + "Index", entry.Key Mod (MaxColumn + 1)))
                    If Not String.IsNullOrEmpty(entry.Value.Formula) Then cellElement.Add(New XAttribute(ss + "Formula", entry.Value.Formula))
                    If entry.Value.Value IsNot Nothing Then cellElement.Add(WriteData(entry.Value.Value))
                    rowElement.Add(cellElement)
                Next
                table.Add(rowElement)
            Next
            Return New XElement(ss + "Worksheet", New XAttribute(ss + "Name", m_Name), table)
        End Function

        Private Shared Function WriteData(value As Object) As XElement
            Dim ss = Workbook.ss
            If TypeOf value Is Double Then
                Return New XElement(ss + "Data", New XAttribute(ss + "Type", "Number"), DirectCast(value, Double).ToString("R", CultureInfo.InvariantCulture))
            ElseIf TypeOf value Is DateTime Then
                Return New XElement(ss + "Data", New XAttribute(ss + "Type", "DateTime"), DirectCast(value, DateTime).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture))
            ElseIf TypeOf value Is Boolean Then
                Return New XElement(ss + "Data", New XAttribute(ss + "Type", "Boolean"), If(DirectCast(value, Boolean), "1", "0"))
            Else
                Return New XElement(ss + "Data", New XAttribute(ss + "Type", "String"), value.ToString)
            End If
        End Function
    End Class

End Namespace
