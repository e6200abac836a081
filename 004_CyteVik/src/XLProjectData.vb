' Reads and writes the per-project workbook "intern\mat<Id>.xls" found under the project path.
' GetPartList reads the wiring rows through OLE DB, and SavePartList writes the comments of dirty
' rows back and then recomputes the project's state flags. SavePartLists groups pending rows by
' project and calls SavePartList once per project. GetExcelInfo reads key figures from fixed cells
' of the first worksheet by automating Excel. Instances hold one OLE DB connection that Open opens
' and Close closes, while the shared methods each open and dispose their own connection.
Imports System.Data.OleDb
Imports System.IO


Public Class XLProjectData

    Private m_Connection As OleDbConnection

    Private Sub New()
    End Sub

    Public Shared Function Open(Project As Project, WriteEnabled As Boolean) As XLProjectData
        ' The connection is opened here, so the caller owns it until Close. WriteEnabled only
        ' decides whether the provider opens the workbook with ReadOnly=false.
        Dim rxp As New XLProjectData With {.m_Connection = GetPLCConnection(Project, WriteEnabled)}
        rxp.m_Connection.Open()

        Return rxp
    End Function

    Public Sub Close()
        ' Checking for Nothing and Closed makes repeated Close calls harmless.
        If Me.m_Connection IsNot Nothing AndAlso Me.m_Connection.State <> ConnectionState.Closed Then
            Me.m_Connection.Close()
        End If
    End Sub

#Region "Verdrahtungslisten W01_02_VERDRAHTUNG$"

    Private Const cTable = "W01_02_VERDRAHTUNG$"
    Private Const cRange = "A1:F2000"

    ''' <summary>
    ''' Returns Nothing for a missing file or any read error, so callers can tell failure apart from
    ''' an empty list.
    ''' </summary>
    Public Shared Function GetPartList(Project As Project) As List(Of TableRow)

        Dim xlPath = GetExcelFile(Project.Id)
        If IO.File.Exists(xlPath) = False Then Return Nothing

        Dim row As Integer, rxl As OleDbConnection = Nothing
        Dim rxp As New List(Of TableRow)

        Try
            rxl = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + xlPath + ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=true""")
            rxl.Open()

            Dim cmd = New OleDbCommand("SELECT * FROM [W01_02_VERDRAHTUNG$A1:F2000]", rxl)
            Dim dr = cmd.ExecuteReader
            While dr.Read
                row += 1
                ' Rows 1–20 are skipped and so are rows with an empty first column, so the first
                ' possible data row is row 21 of the sheet.
                If row > 20 AndAlso dr(0).ToString.Length > 0 Then
                    ' Reading stops at this marker text in column A, so rows below it are never
                    ' returned.
                    If dr(0).ToString = "Nachfolgende Zeilen nur für Bestellung" Then Exit While
                    Dim wert As Double = 0
                    ' An empty column E becomes 0. A non-numeric value there throws, and the whole
                    ' call then returns Nothing.
                    If IsDBNull(dr(4)) = False Then wert = CType(dr(4), Double)
                    Dim r As New TableRow With {.Param1 = dr(0).ToString,
                                                .Param2 = dr(1).ToString,
                                                .Param3 = dr(2).ToString,
                                                .Param4 = dr(3).ToString,
                                                .Value = wert,
                                                .Comment = dr(5).ToString,
                                                .Parent = Project}
                    ' Initialize runs only after every property, including Parent, has been
                    ' assigned.
                    r.Initialize()
                    rxp.Add(r)
                End If
            End While

        Catch ex As System.Exception
            Return Nothing
        Finally
            If rxl IsNot Nothing Then
                If rxl.State <> ConnectionState.Closed Then
                    rxl.Close()
                End If
                rxl.Dispose()
            End If
        End Try

        Return rxp
    End Function
    ''' <summary>
    ''' Liste gem. DirtyItems der Project speichern
    ''' </summary>
    Public Shared Function SavePartList(Project As Project, newlist As Generic.List(Of TableRow)) As Integer

        Dim xlPath = GetExcelFile(Project.Id)
        ' -1 signals failure, which is distinct from 0 updated rows.
        If FileIO.IsAvailable(xlPath) = False Then Return -1

        Dim cnt As Integer, rxl As OleDbConnection = Nothing

        Try

            rxl = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + xlPath + ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=false""")
            rxl.Open()

            ' Only dirty rows whose Parent is this exact Project instance (reference comparison)
            ' are written.
            For Each cr In newlist.Where(Function(x) x.Dirty AndAlso x.Parent Is Project).Select(Function(x) x)
                ' With HDR=NO the columns are F1–F6. IIF(ISNULL(...),'',...) lets a blank cell in
                ' B–D match a key held as an empty string. OLE DB binds these parameters by
                ' position, so they must be added in the same order as their placeholders in the
                ' statement.
                Dim cmd = New OleDbCommand("UPDATE [W01_02_VERDRAHTUNG$A1:F2000] SET F6=@Comment WHERE (@Param1=F1 AND @Param2=IIF(ISNULL(F2),'',F2) AND @Param3=IIF(ISNULL(F3),'',F3) AND @Param4=IIF(ISNULL(F4),'',F4))", rxl)
                cmd.Parameters.AddWithValue("@Comment", cr.Comment)
                cmd.Parameters.AddWithValue("@Param1", cr.Param1)
                cmd.Parameters.AddWithValue("@Param2", cr.Param2)
                cmd.Parameters.AddWithValue("@Param3", cr.Param3)
                cmd.Parameters.AddWithValue("@Param4", cr.Param4)

                ' The affected-row count adds 0 when no sheet row matches, and it can add more
                ' than 1 when several rows share the same key.
                cnt += cmd.ExecuteNonQuery()
                ' Dirty is cleared after each update. If a later update throws, rows already
                ' written stay cleared, -1 is returned, and the project state is left unchanged.
                cr.Dirty = False
            Next

        Catch ex As System.Exception
            Return -1
        Finally
            If rxl IsNot Nothing Then
                If rxl.State <> ConnectionState.Closed Then
                    rxl.Close()
                End If
                rxl.Dispose()
            End If
        End Try

        ' State is only recomputed after every write has succeeded. It considers all rows in
        ' newlist, including rows that are not dirty.
        Dim projState = Project.State

        ' Kommissioniert is always set by a successful save.
        projState = projState Or Project.ProjectState.Kommissioniert
        If newlist.Where(Function(x) x.ToOrder = True And x.Ordered = False).Select(Function(x) x).Any Then
            projState = projState Or Project.ProjectState.Bestellung
        Else
            projState = projState And (Not Project.ProjectState.Bestellung)
        End If

        ' Baubereit is set only when no row with Value > 0 is still unchecked. For example, rows
        ' (Value 2, Checked) and (Value 0, unchecked) set it, while (Value 1, unchecked) clears
        ' it.
        If newlist.Where(Function(x) x.Value > 0 And x.Checked = False).Select(Function(x) x).Any = False Then
            projState = projState Or Project.ProjectState.Baubereit
        Else
            projState = projState And (Not Project.ProjectState.Baubereit)
        End If
        Project.State = projState

        Return cnt
    End Function
    ''' <summary>
    ''' DirtyItems aus Projects sammeln, gruppieren und speichern
    ''' </summary>
    Public Shared Function SavePartLists(newlist As Generic.List(Of TableRow)) As Integer
        ' Nothing yields -1 and an empty list yields 0, without touching any project.
        If newlist Is Nothing Then Return -1
        If newlist.Any = False Then Return 0

        ' Only projects that own at least one dirty row form a group, and each group is keyed by
        ' its Parent instance.
        Dim gr = newlist.Where(Function(x) x.Dirty).Select(Function(x) x).GroupBy(Function(x) x.Parent, Function(x) x, Function(Parent, a) New With {.Parent = Parent, .Group = a})
        Dim fehler As Boolean, fProjects As New List(Of Project), cnt As Integer

        For Each p In gr
            Dim lp = New List(Of TableRow)
            ' The list passed on holds all of the project's rows, not just the dirty ones, so the
            ' state flags in SavePartList see the whole list.
            lp.AddRange(newlist.Where(Function(x) x.Parent Is p.Parent).Select(Function(x) x))

            Dim nr = SavePartList(p.Parent, lp)
            If nr = -1 Then
                fehler = True
                fProjects.Add(p.Parent)
            Else
                cnt += nr
            End If
        Next

        ' Every project is attempted before this throw, so successful saves are kept. Each failed
        ' name is put in front of the text built so far: failures A then B give "B", "A", then the
        ' fixed message.
        If fehler Then Throw New Exception(fProjects.Aggregate("Liste konnte nicht gespeichert werden!", Function(x, p) p.Name & vbNewLine & x))
        Return cnt
    End Function

#End Region


#Region "Kennwerte"

    ''' <summary>
    ''' Uses late-bound Excel automation and opens the workbook read-only without updating links. It
    ''' reads fixed cells of the first sheet into a dictionary keyed by label, with a unit suffix
    ''' per item, and returns Nothing on a missing file or any error.
    ''' </summary>
    Public Shared Function GetExcelInfo(Project As Project) As Generic.Dictionary(Of String, ExcelItem)

        Dim oXL As Object = Nothing, oWB As Object, oSheetI As Object
        Dim rxp As New Generic.Dictionary(Of String, ExcelItem)

        Dim xlPath = GetExcelFile(Project.Id)
        If IO.File.Exists(xlPath) = False Then Return Nothing

        Try
            oXL = CreateObject("Excel.Application")
            oXL.Workbooks.Open(xlPath, False, True)
            ' Workbooks(1) is taken to be the file just opened in this new Excel instance.
            oSheetI = oXL.Workbooks(1).Worksheets(1)

            rxp.Add("Liste Schlosserei", New ExcelItem("Liste Schlosserei", CStr(oSheetI.Range("D45").Value), ""))
            rxp.Add("Liste Verdrahtung", New ExcelItem("Liste Verdrahtung", CStr(oSheetI.Range("D46").Value), ""))
            rxp.Add("Angebotsnummer", New ExcelItem("Angebotsnummer", CStr(oSheetI.Range("H8").Value), ""))
            ' Dates are formatted with the current culture's short date, and a non-date cell gives
            ' an empty value.
            If IsDate(oSheetI.Range("H9").Value) Then
                rxp.Add("Angebotsdatum", New ExcelItem("Angebotsdatum", (CDate(oSheetI.Range("H9").Value)).ToShortDateString, ""))
            Else
                rxp.Add("Angebotsdatum", New ExcelItem("Angebotsdatum", "", ""))
            End If
            rxp.Add("Angebotssumme", New ExcelItem("Angebotssumme", CStr(oSheetI.Range("H10").Value), "€"))
            rxp.Add("Nachlass", New ExcelItem("Nachlass", CStr(oSheetI.Range("H11").Value), "%"))
            rxp.Add("Rechnungsnummer", New ExcelItem("Rechnungsnummer", CStr(oSheetI.Range("H12").Value), ""))
            If IsDate(oSheetI.Range("H13").Value) Then
                rxp.Add("Rechnungsdatum", New ExcelItem("Rechnungsdatum", (CDate(oSheetI.Range("H13").Value).ToShortDateString), ""))
            Else
                rxp.Add("Rechnungsdatum", New ExcelItem("Rechnungsdatum", "", ""))
            End If
            rxp.Add("Rechnungssumme", New ExcelItem("Rechnungssumme", CStr(oSheetI.Range("H14").Value), "€"))
            rxp.Add("Aufwand", New ExcelItem("Aufwand", CStr(oSheetI.Range("H16").Value), "€"))
            rxp.Add("Differenz", New ExcelItem("Differenz", CStr(oSheetI.Range("H18").Value), "€"))
            ' A cell error comes back as a large negative code (#DIV/0! is -2146826281) and is
            ' reported as "0".
            If oSheetI.Range("H20").Value < -1000000 Then
                rxp.Add("Gewinn", New ExcelItem("Gewinn", "0", "%"))
            Else
                rxp.Add("Gewinn", New ExcelItem("Gewinn", CStr(oSheetI.Range("H20").Value), "%"))
            End If

            rxp.Add("Material Schlosserei", New ExcelItem("Material Schlosserei", CStr(oSheetI.Range("G24").Value), "€"))
            rxp.Add("Material Verdrahtung", New ExcelItem("Material Verdrahtung", CStr(oSheetI.Range("G26").Value), "€"))
            rxp.Add("Transport", New ExcelItem("Transport", CStr(oSheetI.Range("G28").Value), "€"))
            rxp.Add("Material Lager 1", New ExcelItem("Material Lager 1", CStr(oSheetI.Range("G30").Value), "€"))
            rxp.Add("Material Lager 2", New ExcelItem("Material Lager 2", CStr(oSheetI.Range("G32").Value), "€"))
            rxp.Add("Summe Material", New ExcelItem("Summe Material", CStr(oSheetI.Range("H34").Value), "€"))
            rxp.Add("Arbeit Schlosserei", New ExcelItem("Arbeit Schlosserei", CStr(oSheetI.Range("G36").Value), "€"))
            rxp.Add("Arbeit Verdrahtung", New ExcelItem("Arbeit Verdrahtung", CStr(oSheetI.Range("G38").Value), "€"))
            rxp.Add("Arbeit Pauschale", New ExcelItem("Arbeit Pauschale", CStr(oSheetI.Range("G40").Value), "€"))
            rxp.Add("Summe Arbeit", New ExcelItem("Summe Arbeit", CStr(oSheetI.Range("H42").Value), "€"))

            oSheetI = Nothing

        Catch ex As System.Exception
            Return Nothing

        Finally

            ' Runs on success and on error, closing every workbook without saving and quitting
            ' Excel so no instance stays open.
            If oXL Is Nothing = False Then
                For Each oWB In oXL.Workbooks
                    oWB.Close(False)
                Next

                oXL.Quit()
            End If

        End Try

        Return rxp
    End Function

#End Region

#Region "Helper"
    ''' <summary>
    ''' Returns an unopened connection, or Nothing when the file is missing. "Excel 8.0" matches the
    ''' binary .xls format.
    ''' </summary>
    Private Shared Function GetPLCConnection(Project As Project, WriteEnabled As Boolean) As OleDbConnection

        Dim xlPath = GetExcelFile(Project.Id)
        If xlPath Is Nothing Then Return Nothing
        If IO.File.Exists(xlPath) = False Then Return Nothing

        If WriteEnabled = True Then
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + xlPath + ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=false""")
        Else
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + xlPath + ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=true""")
        End If

    End Function

    Public Shared Function GetExcelFile(Id As Integer) As String
        ' For Id 42 this gives "<project path>\intern\mat42.xls".
        Return IO.Path.Combine(Project.GetProjectPath(Id), "intern\mat" & Id.ToString & ".xls")
    End Function

    ''' <summary>
    ''' Opens the workbook with the shell "open" verb and returns the started Process. It returns
    ''' Nothing if the file is missing or the start throws.
    ''' </summary>
    Public Shared Function OpenExcelFile(ID As Integer) As Process
        Dim file = XLProjectData.GetExcelFile(ID)
        If IO.File.Exists(file) = False Then Return Nothing

        Try
            Dim p As New Process
            p.StartInfo.Verb = "open"
            p.StartInfo.FileName = file
            p.Start()
            Return p
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
