Imports System.IO
Imports System.Runtime.Serialization
Imports Xunit

' The wiring worklist of a project workbook (sheet W01_02_VERDRAHTUNG, rows from 21 to the marker
' "Nachfolgende Zeilen nur für Bestellung") through the spreadsheet program, and cable rows.
Public Class WorklistTests

    Private Const Marker As String = "Nachfolgende Zeilen nur für Bestellung"

    ''' <summary>
    ''' A workbook file (SpreadsheetML) whose sheet holds the given rows from row 21 on.
    ''' </summary>
    Private Shared Function Workbook(Sheet As String, ParamArray Rows As String()()) As String
        Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
        Dim table As New XElement(ss + "Table")
        For r = 0 To Rows.Length - 1
            Dim row As New XElement(ss + "Row", New XAttribute(ss + "Index", 21 + r))
            For Each cell In Rows(r)
                row.Add(New XElement(ss + "Cell", New XElement(ss + "Data", New XAttribute(ss + "Type", "String"), cell)))
            Next
            table.Add(row)
        Next
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".xls")
        Call New XDocument(New XElement(ss + "Workbook", New XElement(ss + "Worksheet", New XAttribute(ss + "Name", Sheet), table))).Save(file)
        Return file
    End Function

    <Fact>
    Public Sub WorklistIsReadToTheMarkerAndNewRowsGoAboveIt()
        Dim file = Workbook("W01_02_VERDRAHTUNG", {"-K1", "A1", "X1", "1"}, {"-K2", "A2", "X1", "2"}, {Marker})
        Try
            Using xl As New CyteVik.Excel
                xl.Open(file)
                Dim rows = xl.GetPartList
                Assert.Equal({"-K1", "-K2"}, rows.Select(Function(x) x.Param1))
                Assert.False(rows(0).Dirty)
                rows(1).Comment = "verdrahtet"
                xl.SavePartList(rows)
                xl.AddRows(New List(Of CyteVik.TableRow) From {New CyteVik.TableRow With {.Param1 = "-K3", .Param2 = "A3", .Value = 2, .Comment = "neu"}})
            End Using
            Using xl As New CyteVik.Excel
                xl.Open(file)
                Dim rows = xl.GetPartList
                Assert.Equal({"-K1", "-K2", "-K3"}, rows.Select(Function(x) x.Param1))
                Assert.Equal("verdrahtet", rows(1).Comment)
                Assert.Equal(2.0, rows(2).Value)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AWorkbookWithoutTheWorklistSheetIsRefused()
        Dim file = Workbook("Tabelle1", {"-K1"})
        Try
            Using xl As New CyteVik.Excel
                xl.Open(file)
                Assert.ThrowsAny(Of Exception)(Function() xl.GetPartList)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' A cable row as the report makes it from a drawn cable (that constructor needs the drawing's
    ''' parts, which need WPF).
    ''' </summary>
    Private Shared Function CableRow(Id As String, Sort As String, Count As Integer, Position As String) As CyteVik.CableViewModel
        Dim row = DirectCast(FormatterServices.GetUninitializedObject(GetType(CyteVik.CableViewModel)), CyteVik.CableViewModel)
        row.Id = Id
        row.Count = Count
        row.Sort = Sort
        row.SourcePins = New List(Of String)
        row.TargetPins = New List(Of String)
        row.Positions = New List(Of String) From {Position}
        Return row
    End Function

    <Fact>
    Public Sub CableRowsWithOneIdAreMergedInSortOrder()
        Dim rows = CyteVik.CableViewModel.Group({CableRow("W10", "W0010", 1, "3.1"), CableRow("W2", "W0002", 2, "1.4"), CableRow("W10", "W0010", 3, "5.2")}).ToList
        Assert.Equal({"W2", "W10"}, rows.Select(Function(x) x.Id))
        Assert.Equal(4, rows(1).Count)
        Assert.Equal("3.1, 5.2", rows(1).PositionText)
    End Sub
End Class
