' Stand-in for the cell range object of the spreadsheet program ("Excel.Application", not served).
' Only the members that 004_CyteVik calls, late-bound: Value, Cells(row, column), Insert, FillDown,
' HasFormula, FormulaLocal. The stand-in calculates no formulas: a formula cell keeps the value
' read from the file.
Imports System.Globalization

Namespace Excel

    ''' <summary>
    ''' A rectangle of cells on a worksheet, rows and columns from 1.
    ''' </summary>
    Public Class Range
        Private ReadOnly m_Sheet As Worksheet
        Private ReadOnly m_Top As Integer
        Private ReadOnly m_Left As Integer
        Private ReadOnly m_Bottom As Integer
        Private ReadOnly m_Right As Integer

        Friend Sub New(sheet As Worksheet, top As Integer, left As Integer, bottom As Integer, right As Integer)
            m_Sheet = sheet
            m_Top = top
            m_Left = left
            m_Bottom = bottom
            m_Right = right
        End Sub

        ''' <summary>
        ''' Reads an A1 address: "D45", "$A$21:$F$2000", "25:25" (whole rows) or "A:C" (whole columns).
        ''' </summary>
        Friend Shared Function Parse(sheet As Worksheet, address As String) As Range
            Dim parts = address.Replace("$", "").ToUpperInvariant.Split(":"c)
            Dim first = ParseCell(parts(0))
            Dim last = If(parts.Length > 1, ParseCell(parts(1)), first)
            Dim top = If(first.Row = 0, 1, first.Row)
            Dim bottom = If(last.Row = 0, Worksheet.MaxRow, last.Row)
            Dim left = If(first.Column = 0, 1, first.Column)
            Dim right = If(last.Column = 0, Worksheet.MaxColumn, last.Column)
            Return New Range(sheet, Math.Min(top, bottom), Math.Min(left, right), Math.Max(top, bottom), Math.Max(left, right))
        End Function

        ''' <summary>
        ''' Column letters and row digits of one address part; a missing part gives 0.
        ''' </summary>
        Private Shared Function ParseCell(text As String) As (Row As Integer, Column As Integer)
            Dim column = 0
            Dim i = 0
            While i < text.Length AndAlso Char.IsLetter(text(i))
                column = column * 26 + (AscW(text(i)) - AscW("A"c) + 1)
                i += 1
            End While
            If i = 0 AndAlso text.Length = 0 OrElse (i < text.Length AndAlso Not Char.IsDigit(text(i))) Then
                Throw New ArgumentException("Not a cell address: " & text)
            End If
            Dim row = If(i < text.Length, Integer.Parse(text.Substring(i), CultureInfo.InvariantCulture), 0)
            Return (row, column)
        End Function

        Private ReadOnly Property RowCount As Integer
            Get
                Return m_Bottom - m_Top + 1
            End Get
        End Property

        Private ReadOnly Property ColumnCount As Integer
            Get
                Return m_Right - m_Left + 1
            End Get
        End Property

        ''' <summary>
        ''' One cell counted from the range's top left cell (from 1); it may lie outside the range.
        ''' </summary>
        Default Public ReadOnly Property Item(RowIndex As Integer, ColumnIndex As Integer) As Range
            Get
                Dim row = m_Top + RowIndex - 1
                Dim column = m_Left + ColumnIndex - 1
                Return New Range(m_Sheet, row, column, row, column)
            End Get
        End Property

        ''' <summary>
        ''' The same cells; Cells(row, column) picks one of them.
        ''' </summary>
        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' A single cell gives its value (Nothing when empty); more cells give an array (1 To rows,
        ''' 1 To columns). Setting a single value fills every cell; an array fills cell by cell. A
        ''' number is kept as Double, and a text starting with "=" becomes a formula.
        ''' </summary>
        Public Property Value As Object
            Get
                If RowCount = 1 AndAlso ColumnCount = 1 Then Return CellValue(m_Top, m_Left)
                Dim values = Array.CreateInstance(GetType(Object), {RowCount, ColumnCount}, {1, 1})
                For row = 1 To RowCount
                    For column = 1 To ColumnCount
                        values.SetValue(CellValue(m_Top + row - 1, m_Left + column - 1), row, column)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                Dim values = TryCast(value, Array)
                If values IsNot Nothing AndAlso values.Rank = 2 Then
                    Dim firstRow = values.GetLowerBound(0)
                    Dim firstColumn = values.GetLowerBound(1)
                    For row = 0 To Math.Min(RowCount, values.GetLength(0)) - 1
                        For column = 0 To Math.Min(ColumnCount, values.GetLength(1)) - 1
                            SetValue(m_Top + row, m_Left + column, values.GetValue(firstRow + row, firstColumn + column))
                        Next
                    Next
                Else
                    For row = m_Top To m_Bottom
                        For column = m_Left To m_Right
                            SetValue(row, column, value)
                        Next
                    Next
                End If
            End Set
        End Property

        Private Function CellValue(row As Integer, column As Integer) As Object
            Dim cell = m_Sheet.GetCell(row, column)
            Return If(cell Is Nothing, Nothing, cell.Value)
        End Function

        Private Sub SetValue(row As Integer, column As Integer, value As Object)
            Dim text = TryCast(value, String)
            If text IsNot Nothing AndAlso text.StartsWith("=") Then
                m_Sheet.SetCell(row, column, Nothing, text)
            ElseIf text = "" AndAlso TypeOf value Is String Then
                m_Sheet.SetCell(row, column, Nothing, Nothing)
            ElseIf value IsNot Nothing AndAlso TypeOf value IsNot String AndAlso TypeOf value IsNot Boolean AndAlso TypeOf value IsNot DateTime AndAlso
                   TypeOf value Is IConvertible AndAlso IsNumeric(value) Then
                m_Sheet.SetCell(row, column, Convert.ToDouble(value, CultureInfo.InvariantCulture), Nothing)
            Else
                m_Sheet.SetCell(row, column, value, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' True when every cell of the range holds a formula.
        ''' </summary>
        Public ReadOnly Property HasFormula As Boolean
            Get
                For row = m_Top To m_Bottom
                    For column = m_Left To m_Right
                        Dim cell = m_Sheet.GetCell(row, column)
                        If cell Is Nothing OrElse String.IsNullOrEmpty(cell.Formula) Then Return False
                    Next
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The top left cell's formula as written, else its value as text ("" when empty).
        ''' </summary>
        Public ReadOnly Property FormulaLocal As String
            Get
                Dim cell = m_Sheet.GetCell(m_Top, m_Left)
                If cell Is Nothing Then Return String.Empty
                If Not String.IsNullOrEmpty(cell.Formula) Then Return cell.Formula
                Return If(cell.Value Is Nothing, String.Empty, Convert.ToString(cell.Value, CultureInfo.CurrentCulture))
            End Get
        End Property

        ''' <summary>
        ''' Inserts empty cells in the place of the range and moves the cells there and below it down
        ''' (for whole rows: all cells of those rows and below).
        ''' </summary>
        Public Function Insert(Shift As Object, CopyOrigin As Object) As Boolean
            m_Sheet.ShiftDown(m_Top, RowCount, m_Left, m_Right)
            Return True
        End Function

        ''' <summary>
        ''' Copies the range's top row into its other rows; a one-row range takes the row above it.
        ''' Formulas are copied as written.
        ''' </summary>
        Public Function FillDown() As Boolean
            Dim source = If(RowCount = 1, m_Top - 1, m_Top)
            If source < 1 Then Return True
            For row = Math.Max(m_Top, source + 1) To m_Bottom
                For column = m_Left To m_Right
                    Dim cell = m_Sheet.GetCell(source, column)
                    If cell Is Nothing Then
                        m_Sheet.SetCell(row, column, Nothing, Nothing)
                    Else
                        m_Sheet.SetCell(row, column, cell.Value, cell.Formula)
                    End If
                Next
            Next
            Return True
        End Function
    End Class

End Namespace
