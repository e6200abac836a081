' Reads and writes Excel workbooks through the ACE OLE DB provider. Each worksheet is a table
' whose name ends in $, and because of HDR=NO every row is data and the columns are named F1, F2
' and so on. Single-cell access looks up a 1-based sheet number in the schema table and queries a
' one-cell range on that sheet. The worklist functions read and update a fixed sheet of the
' project workbook from row 21 on. Two registry checks report whether the provider is registered,
' and a last routine exports the rows of the first sheet as motors to XML.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Module OleDbExtension

    ''' <summary>
    ''' Sucht das entsprechende OleDbTreiber zum Excel Dokument raus
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetExcelConnection(ByVal strFile As String) As OleDbConnection

        ' The extension test is case-insensitive: .xlsx gets Excel 12.0 Xml, .xlsm gets Excel 12.0
        ' Macro, and any other extension, .xls included, falls back to Excel 8.0. The connection
        ' is returned unopened, and the literal ReadOnly=true is the text SetExcelCell rewrites.
        If IO.Path.GetExtension(strFile).ToLower = ".xlsx" Then
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 12.0 Xml;HDR=NO;ReadOnly=true""")

        ElseIf IO.Path.GetExtension(strFile).ToLower = ".xlsm" Then
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 12.0 Macro;HDR=NO;ReadOnly=true""")

        Else
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=true""")

        End If
    End Function

    ''' <summary>
    ''' Liste die Tabellen der Exceldatei auf
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetExcelTables(ByVal DB As OleDbConnection) As List(Of String)
        GetExcelTables = New List(Of String)

        ' The connection must already be open. Only TABLE rows are requested, and a name is kept
        ' if it ends in $ once single quotes are removed, which separates worksheets from named
        ' ranges: 'My Sheet$' is kept as written, Print_Area is skipped, and a bare $ fails the
        ' length test.
        Dim SchemaTable As Data.DataTable = DB.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        For Each drtable As DataRow In SchemaTable.Rows
            Dim tbName = drtable("TABLE_NAME").ToString
            If tbName.Length > 1 AndAlso tbName.Replace("'", "").EndsWith("$") Then GetExcelTables.Add(tbName)
        Next

    End Function

    ''' <summary>
    ''' Liefert den Tabellennamen anhand eines Indexes
    ''' </summary>
    ''' <param name="DB">OleDbConnection zur Exceldatei</param>
    ''' <param name="TableID">Index der Tabelle beginnend bei 1</param>
    ''' <returns>Name der Tabelle oder Nothing</returns>
    Public Function GetExcelTableName(ByVal DB As OleDbConnection, ByVal TableID As Integer) As String

        ' TableID counts from 1 in schema row order. As in GetExcelTables, a quoted name is
        ' counted once its quotes are removed, so the two numberings match.
        If TableID < 1 Then Return Nothing

        Dim SchemaTable As Data.DataTable = DB.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        With SchemaTable
            Dim Count = 0
            For Each drtable As DataRow In SchemaTable.Rows
                Dim tbName = drtable("TABLE_NAME").ToString
                If tbName.Length > 1 AndAlso tbName.Replace("'", "").EndsWith("$") Then
                    Count += 1
                    ' The first sheet that reaches the count is returned; with schema rows Data$,
                    ' Print_Area and Summary$, TableID 2 gives Summary$. A TableID past the last
                    ' sheet runs on to Nothing.
                    If Count = TableID Then Return tbName

                End If

            Next

        End With

        Return Nothing

    End Function

    ''' <summary>
    ''' Accepts an A1-style address with optional $ anchors, 1 to 3 letters and 1 to 7 digits, such
    ''' as B12 or $AB$100; ranges like B1:C2 and R1C1 notation are rejected. Callers check the
    ''' address with this before placing it into SQL text.
    ''' </summary>
    Private Function IsCellAddress(ByVal Cell As String) As Boolean
        Return Cell IsNot Nothing AndAlso Regex.IsMatch(Cell, "^\$?[A-Za-z]{1,3}\$?[0-9]{1,7}$")
    End Function

    ''' <summary>
    ''' Liest anhand einer Sheetnummer und Celle den Inhalt aus
    ''' </summary>
    Public Function GetExcelCell(ByVal strFile As String, ByVal sheet As Integer, ByVal Cell As String) As String

        ' Returns "-" for a bad address or any failure, and "" when the file is missing or the
        ' cell is empty. The connection properties follow the file extension.
        Dim oleDbConnection As OleDbConnection = Nothing
        Dim CellValue As String = ""

        If (IO.File.Exists(strFile)) Then
            Try
                ' This check runs inside Try but before any connection exists, so Finally sees
                ' Nothing and skips Close.
                If Not IsCellAddress(Cell) Then Return "-"

                ' The query below selects a one-cell range such as [Sheet1$B3:B3] on the sheet
                ' found by number. If no sheet has that number, the name is Nothing and only the
                ' range is left inside the brackets.
                oleDbConnection = GetExcelConnection(strFile)
                '--Exceldatei öffnen
                oleDbConnection.Open()
                '--SQL CommandText erstellen
                Dim Command As New OleDbCommand("SELECT * FROM [" & GetExcelTableName(oleDbConnection, sheet) & Cell & ":" & Cell & "]", oleDbConnection)
                '--Zellinhalt auslesen

                For Each reader As IDataRecord In Command.ExecuteReader()
                    ' With HDR=NO a one-cell range yields one row with one column; an empty cell
                    ' comes back as DBNull, whose ToString is an empty string.
                    CellValue = reader(0).ToString
                    Exit For
                Next
            Catch ex As Exception
                Return "-"

            Finally
                If oleDbConnection IsNot Nothing AndAlso oleDbConnection.State <> ConnectionState.Closed Then oleDbConnection.Close()

            End Try

        End If

        GetExcelCell = CellValue

    End Function

    ''' <summary>
    ''' Write Value into Excel Table
    ''' </summary>
    ''' <param name="strFile">Excel File</param>
    ''' <param name="sheet">Sheetindex</param>
    ''' <param name="Cell">Celladdress</param>
    ''' <param name="NewValue">New Value to write</param>
    ''' <returns>-1 if Error or Count of updated Record</returns>
    Public Function SetExcelCell(ByVal strFile As String, ByVal sheet As Integer, ByVal Cell As String, NewValue As Object) As Integer

        Dim oleDbConnection As OleDbConnection = Nothing
        Dim Count As Integer = 0

        If (IO.File.Exists(strFile)) Then
            Try
                If Not IsCellAddress(Cell) Then Return -1

                ' Uses the same properties as reading, but the ReadOnly flag is swapped by text
                ' replacement so the provider allows the update.
                oleDbConnection = New OleDbConnection(GetExcelConnection(strFile).ConnectionString.Replace("ReadOnly=true", "ReadOnly=false"))

                oleDbConnection.Open()

                ' The one-cell range has a single column, which HDR=NO names F1. OLE DB binds
                ' parameters by position, so @NewVal only labels the single value added next.
                Dim Command As New OleDbCommand("UPDATE [" & GetExcelTableName(oleDbConnection, sheet) & Cell & ":" & Cell & "] SET F1=@NewVal", oleDbConnection)
                Command.Parameters.AddWithValue("@NewVal", NewValue)

                ' Rows affected, normally 1 for a valid cell. A missing file, a bad address or an
                ' exception gives -1 instead.
                Count = Command.ExecuteNonQuery

            Catch ex As Exception
                Return -1

            Finally
                If oleDbConnection IsNot Nothing AndAlso oleDbConnection.State <> ConnectionState.Closed Then oleDbConnection.Close()

            End Try

            Return Count
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Reads the Rows of the Worklist Sheet
    ''' </summary>
    ''' <param name="ID">ProjectID</param>
    Public Function GetTableRows(ID As Integer) As List(Of TableRow)

        ' The path comes from the project ID. A missing file returns Nothing, not an empty list.
        Dim strFile = XLProjectData.GetExcelFile(ID)

        Dim oleDbConnection As OleDbConnection = Nothing

        If IO.File.Exists(strFile) Then
            Dim rowlist As New List(Of TableRow)
            Try
                ' Unlike GetExcelConnection, Excel 8.0 properties are used whatever the file
                ' extension.
                oleDbConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=true""")
                oleDbConnection.Open()
                ' Fixed sheet and range: columns A to F of rows 1 to 2000, all returned as data
                ' because of HDR=NO.
                Dim Command As New OleDbCommand("SELECT * FROM [W01_02_VERDRAHTUNG$A1:F2000]", oleDbConnection)

                Dim rowscounter = 0
                For Each reader As IDataRecord In Command.ExecuteReader()
                    rowscounter += 1
                    ' Records 1 to 20 are skipped, so data starts at sheet row 21; rows with an
                    ' empty column A are skipped as well.
                    If rowscounter > 20 Then
                        If reader(0).ToString.Length > 0 Then
                            ' This marker text in column A ends the list, and no rows below it are
                            ' read.
                            If reader(0).ToString = "Nachfolgende Zeilen nur für Bestellung" Then Exit For

                            Dim Wert As Double = 0
                            ' An empty column E becomes 0. Text that CDbl cannot convert throws,
                            ' and the Catch then returns Nothing for the whole read.
                            If Not (IsDBNull(reader(4))) Then Wert = CDbl(reader(4))

                            ' Empty cells become empty strings through ToString, which
                            ' SaveTableRows relies on when matching rows.
                            rowlist.Add(New TableRow With {.Param1 = reader(0).ToString,
                                   .Param2 = reader(1).ToString,
                                   .Param3 = reader(2).ToString,
                                   .Param4 = reader(3).ToString,
                                   .Value = Wert,
                                   .Comment = reader(5).ToString})
                        End If

                    End If

                Next

            Catch ex As Exception
                Return Nothing

            Finally
                If oleDbConnection IsNot Nothing AndAlso oleDbConnection.State <> ConnectionState.Closed Then oleDbConnection.Close()

            End Try

            Return rowlist

        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Writes Value and Comment back to columns E and F of the same worklist sheet, finding each
    ''' row by its first four columns. Returns the total rows updated, or -1 for a missing file or
    ''' any exception. Each row is its own command, so updates that ran before an exception stay in
    ''' the file.
    ''' </summary>
    Public Function SaveTableRows(ID As Integer, newlist As List(Of TableRow)) As Integer

        Dim strFile = XLProjectData.GetExcelFile(ID)

        Dim oleDbConnection As OleDbConnection = Nothing

        If IO.File.Exists(strFile) Then
            Dim Count As Integer = 0
            Try
                oleDbConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=false""")
                oleDbConnection.Open()
                ' Only rows with a non-empty Comment are written; a Comment of Nothing throws here
                ' and the result is -1.
                For Each item In (From x In newlist Where x.Comment.Length > 0 Select x)
                    ' IIF turns empty cells in columns B to D into '' so they match the empty
                    ' strings GetTableRows produced. Column A is compared directly, because rows
                    ' with an empty A were never read. Every sheet row with the same four keys is
                    ' updated.
                    Dim Command As New OleDbCommand("UPDATE [W01_02_VERDRAHTUNG$A1:F2000] SET F5=@Value, F6=@Comment WHERE (@Param1=F1 AND @Param2=IIF(F2 IS NULL,'',F2) AND @Param3=IIF(F3 IS NULL,'',F3) AND @Param4=IIF(F4 IS NULL,'',F4))", oleDbConnection)
                    ' 0 is written as an empty cell, so a blank column E that GetTableRows read as
                    ' 0 stays blank.
                    If item.Value = 0 Then
                        Command.Parameters.AddWithValue("@Value", "")
                    Else
                        Command.Parameters.AddWithValue("@Value", item.Value.ToString)
                    End If
                    ' Binding is by position, so these parameters must be added in the order their
                    ' placeholders appear in the SQL: Value and Comment first, then Param1 to
                    ' Param4.
                    Command.Parameters.AddWithValue("@Comment", item.Comment)
                    Command.Parameters.AddWithValue("@Param1", item.Param1)
                    Command.Parameters.AddWithValue("@Param2", item.Param2)
                    Command.Parameters.AddWithValue("@Param3", item.Param3)
                    Command.Parameters.AddWithValue("@Param4", item.Param4)
                    Count += Command.ExecuteNonQuery
                Next

            Catch ex As Exception
                Return -1

            Finally
                If oleDbConnection IsNot Nothing AndAlso oleDbConnection.State <> ConnectionState.Closed Then oleDbConnection.Close()

            End Try

            Return Count

        End If

        Return -1

    End Function

    ''' <summary>
    ''' Prüft ob OLEDB Treiber installiert ist
    ''' </summary>
    ''' <returns>True wenn vorhanden</returns>
    Public Function CurrentOLEDBInstalled() As Boolean
        ' Looks for ProgIDs starting with Microsoft.ACE.OLEDB. under HKLM\SOFTWARE\Classes. It
        ' reads the default value of the first one that has a CLSID subkey and returns whether
        ' that class ID is registered. Once one ProgID has a CLSID subkey, no later ProgID is
        ' tried.
        Using installed_drivers As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")
            If installed_drivers IsNot Nothing Then
                Dim registry_key_names() As String = installed_drivers.GetSubKeyNames
                For Each key As String In registry_key_names
                    If key.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Using driver As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\" & key & "\CLSID")
                            If driver IsNot Nothing Then
                                Dim GUID As String = driver.GetValue(Nothing).ToString
                                Using clsidKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & GUID)
                                    Return clsidKey IsNot Nothing
                                End Using
                            End If
                        End Using
                    End If
                Next
            End If
        End Using

        Return False

    End Function

    ''' <summary>
    ''' Prüft ob irgendein OLEDB Treiber installiert ist
    ''' </summary>
    ''' <returns>True wenn vorhanden</returns>
    Public Function AnyOLEDBInstalled() As Boolean
        ' Only checks that some ProgID with the ACE OLE DB prefix exists, without following its
        ' class ID.
        Using installed_drivers As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")
            If installed_drivers IsNot Nothing Then
                Dim registry_key_names() As String = installed_drivers.GetSubKeyNames
                For Each key As String In registry_key_names
                    If key.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Return True
                    End If
                Next
            End If
        End Using

        Return False

    End Function

    ''' <summary>
    ''' An Async Sub cannot be awaited, so the caller regains control at the first Await and learns
    ''' nothing of the outcome; errors are caught here.
    ''' </summary>
    Public Async Sub ExcelMotorsToXml(ByVal strFile As String)
        Dim oleDbConnection As OleDbConnection = Nothing

        Try
            If IO.File.Exists(strFile) Then
                oleDbConnection = GetExcelConnection(strFile)
                oleDbConnection.Open()

                Dim sheetlist As List(Of String) = OleDbExtension.GetExcelTables(oleDbConnection)
                ' The first worksheet in schema order; a workbook with no sheets throws on this
                ' index and ends in the Catch.
                Dim sheet1 As String = sheetlist(0)

                Dim Command As New OleDbCommand("SELECT * FROM [" & sheet1 & "]", oleDbConnection)

                Dim mList As New List(Of Motor)
                ' Every row becomes a Motor, including any heading row, because HDR=NO treats row
                ' 1 as data. Columns A to D map to Name, Voltage, Power and Current as text.
                For Each reader As IDataRecord In Command.ExecuteReader()
                    mList.Add(New Motor With {.Name = reader(0).ToString,
                              .Voltage = reader(1).ToString,
                              .Power = reader(2).ToString,
                              .Current = reader(3).ToString})


                Next

                ' The file is motor.xml on the current user's desktop. The connection stays open
                ' until this save completes, because Finally runs after the Await.
                Await SerializerExtension.Save(mList, IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "motor.xml"))
            End If

        Catch ex As Exception
            Stop
        Finally
            If oleDbConnection IsNot Nothing Then
                oleDbConnection.Close()
            End If
        End Try

    End Sub

End Module
