' Drives a spreadsheet program through late-bound COM automation to read and write a parts table
' on the sheet named by cTable. The constructor starts the application and Open loads a workbook.
' Every later read, write and Close works on workbook 1, so Open must succeed first. GetPartList
' turns range rows into TableRow objects that remember their index within the range. SavePartList
' writes values and comments back through that index and inserts new rows above a marker line.
' Dispose closes all books without saving, quits the application and releases the COM objects.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Excel
    Implements IDisposable

    Private Const cTable As String = "W01_02_VERDRAHTUNG"
    Private Const cRange As String = "A21:F2000"
    ''' <summary>
    ''' 1980 is the row count of A21:F2000 (2000 - 21 + 1), so the loops below cover every row of
    ''' the range.
    ''' </summary>
    Private Const cmaxRows As Integer = 1980

    ''' <summary>
    ''' The application and its Workbooks collection are held until Dispose releases them.
    ''' </summary>
    Private m_excel As Object
    Private m_workbooks As Object
    Private disposedValue As Boolean

    Public Sub New()
        m_excel = CreateObject("Excel.Application")
        m_excel.AutomationSecurity = 3
        m_excel.DisplayAlerts = False

        m_workbooks = m_excel.Workbooks
    End Sub

    ''' <summary>
    ''' Returns the opened workbook, or Nothing if opening throws, so callers must check the result.
    ''' </summary>
    Public Function Open(Path As String)
        Try
            Return m_workbooks.Open(FileName:=Path, UpdateLinks:=False, ReadOnly:=False)
        Catch ex As Exception

        End Try
        Return Nothing

    End Function

    Public Sub Close(DoSave As Boolean)
        Dim book As Object = Nothing
        Try
            ' Only the first open workbook is closed, and any error from getting or closing it is
            ' swallowed; the object is still released if it was obtained.
            book = m_workbooks(1)
            book.Close(DoSave)
        Catch ex As Exception

        End Try
        If Not book Is Nothing Then
            Release(book)
        End If

    End Sub

    Public Function GetPartList() As List(Of TableRow)
        Return m_GetPartList()
    End Function

    Public Sub SavePartList(list As List(Of TableRow))
        ' Existing rows (Row > 0) are written first, which clears their Dirty flag, so the second
        ' pass hands only new dirty rows (Row = 0) to m_AddRows.
        If Not (From x In list Where x.Dirty).FirstOrDefault Is Nothing Then
            m_SavePartList(list)
        End If
        If Not (From x In list Where x.Dirty).FirstOrDefault Is Nothing Then
            m_AddRows(From x In list Where x.Dirty AndAlso x.Row = 0)
        End If
    End Sub

    Public Sub AddRows(list As List(Of TableRow))
        If Not (From x In list).FirstOrDefault Is Nothing Then
            m_AddRows(list)
        End If
    End Sub

    Private Function m_GetPartList() As IEnumerable(Of TableRow)
        Dim lst As New List(Of TableRow)

        Dim worksheet As Object = m_workbooks(1).Worksheets(cTable)


        Dim rng As Object = worksheet.Range(cRange)
        ' Reading Value once gives a 1-based two-dimensional array indexed as value(row, column),
        ' so the loop makes no per-cell COM calls.
        Dim value As Object = rng.value

        Try
            For i As Integer = 1 To cmaxRows

                Dim row As New TableRow
                If Not String.IsNullOrEmpty(value(i, 1)) Then
                    ' The marker text ends the table, and every row before it becomes a TableRow,
                    ' blank rows included.
                    If value(i, 1).ToString = "Nachfolgende Zeilen nur für Bestellung" Then
                        Exit For
                    End If
                End If


                ' Row is the index within the range, so Row 1 is sheet row 21; m_SavePartList and
                ' m_AddRows use the same numbering.
                row.Row = i


                row.Param1 = value(i, 1)
                row.Param2 = value(i, 2)
                row.Param3 = value(i, 3)
                row.Param4 = value(i, 4)

                ' Empty value and comment cells become 0 and an empty string.
                If value(i, 5) IsNot Nothing Then
                    row.Value = value(i, 5)
                Else
                    row.Value = 0
                End If

                If value(i, 6) IsNot Nothing Then
                    row.Comment = value(i, 6).ToString
                Else
                    row.Comment = String.Empty
                End If

                row.Initialize()

                lst.Add(row)

            Next
        Finally
            Release(rng)
            Release(worksheet)

            value = Nothing
            rng = Nothing
            worksheet = Nothing
        End Try

        Return lst
    End Function

    Private Sub m_SavePartList(list As IEnumerable(Of TableRow))

        Dim book As Object = m_workbooks.Item(1)
        Dim worksheet As Object = book.Worksheets(cTable)
        Dim rng As Object = worksheet.Range(cRange)

        Try

            ' A read-only workbook is refused before any row is written or marked as saved.
            If book.ReadOnly Then
                Throw New IOException("File could not be saved because its Read-Only")
            End If

            ' Cells is relative to the range, so a row with Row 3 writes columns E and F of sheet
            ' row 23; rows with Row 0 are not in the sheet yet and are skipped.
            For Each row In (From x In list Where x.Row > 0)


                With rng.Cells(row.Row, 5)
                    .Value = row.Value
                End With
                With rng.Cells(row.Row, 6)
                    .Value = row.Comment
                End With

                row.Dirty = False

            Next

            book.Save()
        Finally
            Release(rng)
            Release(worksheet)
            Release(book)


            rng = Nothing
            worksheet = Nothing
            book = Nothing
        End Try

    End Sub

    Private Sub m_AddRows(list As IEnumerable(Of TableRow))

        Dim book As Object = m_workbooks(1)
        Dim worksheet As Object = book.Worksheets(cTable)
        Dim rng As Object = worksheet.Range(cRange)

        Dim value As Object = rng.value

        Try
            For i As Integer = 1 To cmaxRows

                ' The marker is looked up in the snapshot read above; if no marker is found,
                ' nothing is inserted but the book is still saved.
                If Not String.IsNullOrEmpty(value(i, 1)) Then
                    If value(i, 1).ToString = "Nachfolgende Zeilen nur für Bestellung" Then

                        For Each row In list

                            ' Range index i maps to sheet row i + 20, and the whole row there is
                            ' inserted; FillDown then copies the row above into it before its six
                            ' cells are overwritten.
                            Dim rowRange As Object = worksheet.Range((i + 20).ToString & ":" & (i + 20).ToString)
                            rowRange.Insert(Shift:=-4121, CopyOrigin:=Nothing)
                            Release(rowRange)

                            rowRange = worksheet.Range((i + 20).ToString & ":" & (i + 20).ToString)
                            rowRange.FillDown()

                            Dim cell As Object = rowRange.Cells(1, 1)
                            cell.Value = row.Param1
                            Release(cell)

                            cell = rowRange.Cells(1, 2)
                            cell.Value = row.Param2
                            Release(cell)

                            cell = rowRange.Cells(1, 3)
                            cell.Value = row.Param3
                            Release(cell)

                            cell = rowRange.Cells(1, 4)
                            cell.Value = row.Param4
                            Release(cell)

                            cell = rowRange.Cells(1, 5)
                            cell.Value = row.Value
                            Release(cell)

                            cell = rowRange.Cells(1, 6)
                            cell.Value = row.Comment
                            Release(cell)
                            cell = Nothing

                            ' Each new row takes the marker's current index, and i then moves one
                            ' row down to where the marker now sits. With the marker at i = 10
                            ' (sheet row 30), two rows get Row 10 and 11, and the marker ends at
                            ' sheet row 32.
                            row.Row = i
                            Release(rowRange)
                            rowRange = Nothing
                            i += 1

                        Next


                        ' The outer scan stops here because i has moved past the positions in the
                        ' snapshot.
                        Exit For

                    End If
                End If
            Next

            ' This check runs after the rows are inserted, so in a read-only book they stay in the
            ' open workbook but are never saved.
            If book.ReadOnly Then
                Throw New IOException("File could not be saved because its Read-Only")
            End If

            book.Save()
        Finally
            Release(rng)
            Release(worksheet)
            Release(book)


            value = Nothing
            rng = Nothing
            worksheet = Nothing
            book = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Releases a COM object of the spreadsheet program. An object that CreateObject made from a .NET
    ''' class holds no COM reference, and Marshal.ReleaseComObject would throw on it.
    ''' </summary>
    Private Shared Sub Release(o As Object)
        If Marshal.IsComObject(o) Then Marshal.ReleaseComObject(o)
    End Sub

#Region "IDisposable Support"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

            ' Each workbook is closed without saving before the collection and the application are
            ' released, and disposedValue makes later calls do nothing.
            If Not m_workbooks Is Nothing Then
                For i = 1 To m_workbooks.Count
                    Dim book As Object = m_workbooks(i)
                    book.Close(False)
                    Release(book)
                    book = Nothing
                Next
                m_workbooks.Close()
                Release(m_workbooks)
                m_workbooks = Nothing
            End If

            If Not m_excel Is Nothing Then
                ' Quit ends the application instance started in New.
                m_excel.Quit()
                Release(m_excel)
                m_excel = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
