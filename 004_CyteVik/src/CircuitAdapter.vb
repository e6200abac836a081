' Reads rows from the worksheets of an Excel workbook, pairs each row with matching circuit
' templates deserialized from the application's Circuits.xml, and writes the resulting pages into
' the project's drawing folder. The constructor fixes the start page (the page after the active
' window's page) and loads the templates, so Load must run before SaveToDrawing. SaveToDrawing
' walks the filled list with one shared enumerator. Script macros advance that enumerator through
' a static Enumerator field on the compiled ScriptBase type, and the adapter reads it back after
' each page. m_CurrentPage advances once per loop pass and names each saved page file.
Imports metrology.interfaces
Imports Teldatra.CadLib.WSStructureInterface
Imports Teldatra.CadLib.ProjectManagerDataObject

Public Class CircuitAdapter
    Inherits System.Collections.Generic.List(Of Circuit)

    ''' <summary>
    ''' Templates deserialized from Circuits.xml. Imported rows are compared against every entry,
    ''' and the AutoInsert-Unknown and AutoInsert-NextPage entries are looked up by their Col1
    ''' value.
    ''' </summary>
    Private m_List As List(Of Circuit)
    Private m_Project As Project
    Private m_CurrentPage As Teldatra.CadLib.WSDataObject.PageUri
    ''' <summary>
    ''' Fixed at construction. Every new base page is reopened from this page's file, so the frame
    ''' saved there underlies each later page.
    ''' </summary>
    Private m_StartPage As Teldatra.CadLib.WSDataObject.PageUri

    ''' <summary>
    ''' Throws when Project is Nothing. If the active window has no valid page, numbering starts at
    ''' "100"; otherwise it starts at the page after the active one.
    ''' </summary>
    Sub New(Project As Project)
        MyBase.New()
        m_Project = Project
        ' Setting the filter here is what makes GetOpenFileDialog return a dialog instead of
        ' Nothing.
        m_Filter = "Excel Dateien|*.xls;*.xlsx;*.xlsm"

        If m_Project IsNot Nothing Then

            m_CurrentPage = WSTitle.GetPageUriFromActiveWindow()

            If m_CurrentPage.IsInvalid Then
                m_CurrentPage = New Teldatra.CadLib.WSDataObject.PageUri("100")
            Else
                m_CurrentPage = m_CurrentPage.GetNextPage()

            End If

        Else
            Throw New System.Exception("Projekt nicht gefunden")
        End If
        m_StartPage = m_CurrentPage

        LoadConfig()
    End Sub

    Private Sub LoadConfig()
        ' The template list is read from an application content file given by a relative Uri, not
        ' from the project.
        Dim stream = System.Windows.Application.GetContentStream(New System.Uri("/Circuits.xml", UriKind.Relative)).Stream
        Dim sReader = New System.IO.StreamReader(stream)
        m_List = sReader.ReadToEnd().Deserialize(Of List(Of Circuit))()
        stream.Close()
    End Sub


    ''' <summary>
    ''' Picks the ACE extended properties by extension: .xlsx as Excel 12.0 Xml, .xlsm as Excel 12.0
    ''' Macro, and anything else, .xls included, as Excel 8.0. HDR=NO makes the first row come back
    ''' as data rather than as column names.
    ''' </summary>
    Protected Function GetOleDbConnection(strFile As String) As OleDb.OleDbConnection
        If System.IO.Path.GetExtension(strFile).ToLower() = ".xlsx" Then
            Return New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 12.0 Xml;HDR=NO;ReadOnly=true""")
        ElseIf System.IO.Path.GetExtension(strFile).ToLower() = ".xlsm" Then
            Return New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 12.0 Macro;HDR=NO;ReadOnly=true""")
        Else
            Return New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=true""")
        End If
    End Function


    ''' <summary>
    ''' Clears the list first, so a missing file leaves it empty without any message. An exception
    ''' is shown rather than rethrown, and the rows added before it stay in the list.
    ''' </summary>
    Public Sub Load(strFile As String)
        Dim conn As System.Data.OleDb.OleDbConnection = Nothing
        Me.Clear()
        Try
            If System.IO.File.Exists(strFile) = True Then
                conn = GetOleDbConnection(strFile)
                conn.Open()
                Dim Tables As List(Of String) = GetTables(conn)
                For Each strTable As String In Tables
                    Dim CMD As New System.Data.OleDb.OleDbCommand("SELECT * FROM [" & strTable & "]", conn)
                    Dim cnt As Integer = 0
                    Using rdr As System.Data.OleDb.OleDbDataReader = CMD.ExecuteReader
                        For Each myData As System.Data.IDataRecord In rdr
                            cnt += 1
                            ' cnt is incremented before this test, so the test holds for every
                            ' row, the first one included.
                            If cnt > 0 Then
                                Dim Row(4) As String
                                ' Only the first five columns are read. With fewer fields the
                                ' remaining slots stay Nothing, and DBNull cells also become
                                ' Nothing.
                                For idx As Integer = 0 To Math.Min(myData.FieldCount, 5) - 1
                                    Row(idx) = Nothing
                                    If Not TypeOf myData(idx) Is DBNull Then
                                        Row(idx) = CStr(myData(idx))
                                    End If
                                Next
                                Dim c As New Circuit With {.Col1 = Row(0),
                                    .Col2 = Row(1),
                                    .Col3 = Row(2),
                                    .Col4 = Row(3),
                                    .Col5 = Row(4)}
                                ' Declared without an initializer inside the loop, so it keeps its
                                ' value from the previous row; that is why the Else branch below
                                ' resets it.
                                Dim IsUnknown As Boolean
                                For Each item As Circuit In m_List
                                    ' After each match the filled object is added and c is
                                    ' replaced by a fresh copy of the row. This gives every
                                    ' matching template its own entry instead of overwriting one
                                    ' already in the list.
                                    If item.CompareTo(c) = 0 Then
                                        c.Name = item.Name
                                        c.Macro = item.Macro
                                        c.IsPage = item.IsPage
                                        c.DataSource = item.DataSource
                                        If Not c.IsPage Then
                                            IsUnknown = True
                                        End If
                                        Me.Add(c)
                                        c = New Circuit With {.Col1 = Row(0),
                                            .Col2 = Row(1),
                                            .Col3 = Row(2),
                                            .Col4 = Row(3),
                                            .Col5 = Row(4)}
                                    End If
                                Next
                                ' The fallback applies whenever no matching template had IsPage
                                ' False. A row that matched only page templates therefore gets
                                ' those entries plus one entry per AutoInsert-Unknown template.
                                If Not IsUnknown Then
                                    'Für nicht vorhandene Makros
                                    For Each item As Circuit In (From x As Circuit In m_List Where x.Col1 = "AutoInsert-Unknown" Select x)
                                        c.Name = item.Name
                                        c.Macro = item.Macro
                                        c.IsPage = item.IsPage
                                        c.DataSource = item.DataSource
                                        Me.Add(c)
                                        c = New Circuit With {.Col1 = Row(0),
                                            .Col2 = Row(1),
                                            .Col3 = Row(2),
                                            .Col4 = Row(3),
                                            .Col5 = Row(4)}
                                    Next
                                Else
                                    IsUnknown = False
                                End If
                            End If
                        Next
                    End Using
                Next
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Import fehlgeschlagen")
        Finally
            If conn IsNot Nothing AndAlso conn.State <> ConnectionState.Closed Then conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' A page entry gets a fresh base page opened from the start page, and its own macro is run.
    ''' Otherwise the AutoInsert-NextPage macro is run on the existing base page. The run stops at
    ''' the end of the list, after 100 passes, or at the first script error.
    ''' </summary>
    Public Sub SaveToDrawing()
        Dim enu As List(Of Circuit).Enumerator = Me.GetEnumerator
        Dim P As Teldatra.CadLib.WSPage = Nothing
        Dim Macro As WSMacro = Nothing
        Dim ScriptTag As String
        Dim Instance As Object
        Dim ScriptClass As Type
        Dim Page As Teldatra.CadLib.WSPage
        Dim PageCount As Integer = 0

        ' On an empty list Current stays Nothing, so nothing is opened or saved.
        enu.MoveNext()
        If enu.Current IsNot Nothing Then
            ' A leading non-page entry needs a base page up front, so the first pass uses the
            ' NextPage template.
            If Not enu.Current.IsPage Then
                P = Teldatra.CadLib.WSPage.Open(System.IO.Path.Combine(m_Project.DrawingPath, Me.GetStartPageName), False)
            End If

            Do While enu.Current IsNot Nothing
                PageCount += 1
                ' Advanced before any save, so the first saved file is the page after m_StartPage.
                m_CurrentPage = m_CurrentPage.GetNextPage()
                If PageCount > 100 Then Exit Do
                Macro = Nothing
                'Rahmen kopieren falls nicht vorhanden
                If P Is Nothing Then
                    P = Teldatra.CadLib.WSPage.Open(System.IO.Path.Combine(m_Project.DrawingPath, Me.GetStartPageName), False)
                    Macro = WSMacro.Create(enu.Current.Name, enu.Current.Macro)
                    enu.MoveNext()
                Else
                    'Rahmen + Datum kopieren falls vorhanden
                    Dim NextPage As Circuit = (From x As Circuit In m_List Where x.Col1 = "AutoInsert-NextPage" Select x).First
                    Macro = WSMacro.Create(NextPage.Name, NextPage.Macro)
                End If

                If Macro IsNot Nothing Then
                    Try
                        ' Without a script tag the pass ends without saving or moving the
                        ' enumerator, and the next pass sees the same entry.
                        ScriptTag = Compiler.GetScriptTag(Macro.Name)
                        If ScriptTag IsNot Nothing Then
                            Instance = modDebug.m_Compiler.CreateObject(ScriptTag)
                            ScriptClass = modDebug.m_Compiler.Result.CompiledAssembly.GetType("ScriptBase")
                            ' List(Of T).Enumerator is a structure, so the field receives a boxed
                            ' copy. The script's moves only affect that copy, which is why it is
                            ' read back afterwards.
                            ScriptClass.GetField("Enumerator").SetValue(Nothing, enu)
                            Page = Macro.Page
                            Page.Execute(Instance)
                            enu = CType(ScriptClass.GetField("Enumerator").GetValue(Nothing), List(Of Circuit).Enumerator)
                            ' Clears the static field so no enumerator is left behind for a later
                            ' script run.
                            ScriptClass.GetField("Enumerator").SetValue(Nothing, Nothing)
                            ' The macro page's elements are appended to the base page, which is
                            ' then saved under the current page name.
                            P.Children.AddRange(Page.Children)
                            SavePage(P)
                            ' The script consumed every remaining entry.
                            If enu.Current Is Nothing Then Return
                            ' The next entry decides the base. A non-page entry reopens the start
                            ' page, while a page entry sets P to Nothing so the next pass builds
                            ' from that entry's own macro.
                            If enu.Current.IsPage = False Then
                                P = Teldatra.CadLib.WSPage.Open(System.IO.Path.Combine(m_Project.DrawingPath, Me.GetStartPageName), False)
                            Else
                                P = Nothing
                            End If
                        End If
                    Catch ex As Exception
                        ' The enumerator was not read back, so the run ends here instead of
                        ' repeating the same rows.
                        ErrorMsg.Show(ex, "Scriptfehler")
                        Exit Do
                    End Try
                Else
                    enu.MoveNext()
                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Overwrites any existing file at the current page name; a Nothing page writes nothing.
    ''' </summary>
    Private Sub SavePage(Page As Teldatra.CadLib.WSPage)

        Dim SavePath As String = System.IO.Path.Combine(m_Project.DrawingPath, Me.GetPageName)
        If Page IsNot Nothing Then
            If System.IO.File.Exists(SavePath) Then System.IO.File.Delete(SavePath)
            Page.Save(SavePath)
        End If
    End Sub


    ''' <summary>
    ''' The schema query is restricted to the TABLE type. Names ending in $ once quotes are removed,
    ''' such as Sheet1$ or 'My Sheet$', are worksheets and are kept. Names without $ are dropped,
    ''' and a bare "$" fails the length test.
    ''' </summary>
    Protected Function GetTables(DB As OleDb.OleDbConnection) As List(Of String)

        Dim tablesList As New List(Of String)
        Dim dt As DataTable = DB.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

        For Each row As System.Data.DataRow In dt.Rows
            Dim strSheet As String = CStr(row("TABLE_NAME"))
            If strSheet.Length > 1 Then
                If strSheet.Replace("'", "").EndsWith("$") Then
                    tablesList.Add(strSheet)
                End If
            End If
        Next

        Return tablesList

    End Function

    ''' <summary>
    ''' Page files share the default CAD file's base name and differ only in the current page's
    ''' extension.
    ''' </summary>
    Private Function GetPageName() As String
        Return System.IO.Path.GetFileNameWithoutExtension(Config.CadDefaultFile) & m_CurrentPage.GetExtension
    End Function

    Private Function GetStartPageName() As String
        Return System.IO.Path.GetFileNameWithoutExtension(Config.CadDefaultFile) & m_StartPage.GetExtension
    End Function

    Protected m_Filter As String = Nothing
    ''' <summary>
    ''' Returns Nothing when m_Filter is Nothing; otherwise it returns a new dialog that has the
    ''' filter applied.
    ''' </summary>
    Public Function GetOpenFileDialog() As Microsoft.Win32.OpenFileDialog
        If m_Filter Is Nothing Then
            Return Nothing
        Else
            Dim Dialog As New Microsoft.Win32.OpenFileDialog
            Dialog.Filter = m_Filter
            Return Dialog
        End If
    End Function

End Class
