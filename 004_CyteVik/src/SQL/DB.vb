' Runs the Provider commands against the program database and turns the rows into macro objects,
' combo box items, lists or a visual form. Each method opens its own connection from
' Provider.GetConnection and sets parameters by ordinal in the order the Provider method added
' them. It closes that connection before returning. Multi-row writes run in one transaction,
' committed at the end. The terminal methods share one selection convention: LoadTerminals fills
' the combo box, and GetTerminalLength and GenerateTerminals turn its selected item into a BMKZ
' pattern.
Imports DallaVo
Imports System.IO
Imports Teldatra.MetalProfiles.ConnectionFile
Imports Teldatra.CadLib
Imports System.Data.SQLite
Imports System.Data.Common
Imports Xceed.Wpf.Toolkit

Namespace SQL
Public Class DB

    '# Path
    Public Shared Sub SplitComponentsByPath()
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetSplitCommand(SQL)
        SQLCmd.ExecuteNonQuery()
        SQL.Close()
    End Sub

    Public Shared Sub RenameTreePath(OldPath As String, NewPath As String)
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd1 As SQLiteCommand = Provider.GetRenameTreePathCommand1(SQL)
        SQLCmd1.Parameters(0).Value = OldPath
        SQLCmd1.Parameters(1).Value = NewPath
        SQLCmd1.ExecuteNonQuery()
        Dim SQLCmd2 As SQLiteCommand = Provider.GetRenameTreePathCommand2(SQL)
        ' The trailing separator limits the prefix command to descendants. With 'A\B', the row
        ' 'A\BC' does not start with 'A\B\' and is left alone.
        SQLCmd2.Parameters(0).Value = OldPath & "\"
        SQLCmd2.Parameters(1).Value = NewPath & "\"
        SQLCmd2.ExecuteNonQuery()
        SQL.Close()
    End Sub

    '# Macro Browser
    Public Shared Function FillMacroBrowser() As List(Of WSMacro)
        Dim List As New List(Of WSMacro)
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetFillMacroBrowserCommand(SQL) : Dim SQLReader As DbDataReader = SQLCmd.ExecuteReader
        While SQLReader.Read
            ' Rows whose File is not a byte array, such as NULL blobs, are skipped.
            If TypeName(SQLReader(3)) = "Byte()" Then
                Dim WSMacro As WSMacro = WSMacro.CreateFromPage(WSPage.Open(New MemoryStream(DirectCast(SQLReader(3), Byte()))))
                ' The shown name is the Path, then a line break, then the Name.
                WSMacro.Name = SQLReader(2) & vbNewLine & SQLReader(1)
                List.Add(WSMacro)
            End If
        End While
        SQLReader.Close()
        SQL.Close()
        Return List
    End Function

    Public Shared Function FillListSelector(NameFilter As String, PathFilter As String) As List(Of Object())
        Dim Components As New List(Of Object())
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetFillListSelectorCommand(SQL)
        SQLCmd.Parameters(0).Value = NameFilter : SQLCmd.Parameters(1).Value = PathFilter
        Dim SQLReader As DbDataReader = SQLCmd.ExecuteReader
        While SQLReader.Read
            If TypeName(SQLReader(3)) = "Byte()" Then
                Dim ByteStream As New MemoryStream(DirectCast(SQLReader(3), Byte()))
                ' Each entry is a two-element array holding the opened page and the Name text.
                Components.Add({WSPage.Open(ByteStream), SQLReader(1).ToString})
                ByteStream.Close()
            End If
        End While
        SQLReader.Close()
        SQL.Close()
        Return Components
    End Function


    '# Splitter
    Public Shared Sub FillSplitList(list As SplitCollection)
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetFillSplitListCommand(SQL)
        ' Divides the largest Path by 281474976710656 and rounds down, so 7 × 281474976710656 + 9
        ' gives 7. That group number goes to one new Split, whose Lower is then set to 1.
        list.Add(New Split(list, Math.Floor(SQLCmd.ExecuteScalar / 281474976710656)))
        list.Item(0).Lower = 1
        SQL.Close()
    End Sub

    Public Shared Sub WriteSplitting(list As SplitCollection)
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLTA As SQLiteTransaction = SQL.BeginTransaction
        Dim SQLCmd As SQLiteCommand = Provider.GetSplitWriteCommand(SQL) : SQLCmd.Transaction = SQLTA
        For Each item As Split In list
            ' Each split covers groups Lower to Higher inclusive. Lower 1 and Higher 3 give the
            ' Path range from 281474976710656 up to, but not including, 4 × 281474976710656. Rows
            ' in that range get the split's Name as AOK.
            SQLCmd.Parameters(0).Value = item.Name : SQLCmd.Parameters(1).Value = item.Lower * 281474976710656 : SQLCmd.Parameters(2).Value = (item.Higher + 1) * 281474976710656
            SQLCmd.ExecuteNonQuery()
        Next
        ' No update is kept unless all of them succeed before this commit.
        SQLTA.Commit()
        SQL.Close()
    End Sub

    Public Shared Sub LoadTerminals(lstGroups As System.Windows.Controls.ComboBox, AOKFilter As String)
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetLoadTerminalsCommand(SQL)
        SQLCmd.Parameters(0).Value = MaterialState.Filter_Terminal
        SQLCmd.Parameters(1).Value = AOKFilter

        Dim SQLReader As SQLiteDataReader = SQLCmd.ExecuteReader
        ' The leading empty entry stands for no selection, which the terminal methods read as the
        ' pattern '%'.
        lstGroups.Items.Clear() : lstGroups.Items.Add("")
        While SQLReader.Read
            ' Each entry is AOK and BMKZ joined with no separator; GetTerminalLength later splits
            ' the selection on '-'.
            lstGroups.Items.Add(SQLReader("AOK") & SQLReader("BMKZ"))
        End While
        SQLReader.Close()
        SQL.Close()
    End Sub

    Public Shared Function GetTerminals(AOKFilter As String) As List(Of String())
        Dim list As New List(Of String())
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetLoadTerminalsCommand(SQL)
        SQLCmd.Parameters(0).Value = MaterialState.Filter_Terminal
        SQLCmd.Parameters(1).Value = AOKFilter

        Dim SQLReader As SQLiteDataReader = SQLCmd.ExecuteReader
        While SQLReader.Read
            list.Add({CStr(SQLReader("AOK")), CStr(SQLReader("BMKZ"))})
        End While
        SQLReader.Close()
        SQL.Close()
        Return list
    End Function

    Public Shared Function GetTerminalLength(lstGroups As System.Windows.Controls.ComboBox, AOKFilter As String, list As TerminalViewModel.TerminalSet) As Integer
        Dim Length As Integer

        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetUpdateTerminalsCommand(SQL)
        SQLCmd.Parameters(0).Value = MaterialState.Filter_Terminal
        SQLCmd.Parameters(1).Value = MaterialState.Filter_Pin
        SQLCmd.Parameters(2).Value = AOKFilter
        ' A selection without '-' is used whole as the BMKZ pattern; otherwise only '-' plus the
        ' last piece is kept. Example: '0001-X1' gives '-X1', and no selection gives '%'.
        Dim G As String() = IIf(TypeOf lstGroups.SelectedItem Is String AndAlso CStr(lstGroups.SelectedItem).Length > 0, lstGroups.SelectedItem, "%").Split("-"c)
        If G.GetUpperBound(0) = 0 Then
            SQLCmd.Parameters(3).Value = G(0)
        Else
            SQLCmd.Parameters(3).Value = "-" & G.Last
        End If

        Dim SQLReader As SQLiteDataReader = SQLCmd.ExecuteReader
        While SQLReader.Read
            ' Each group adds its count times the length stored for its Name, falling back to the
            ' empty key. Example: 4 rows named '2,5' with 6 stored add 24.
            If list.ContainsKey(SQLReader(1).ToString) Then
                Length += SQLReader(0) * list(SQLReader(1).ToString)
            Else
                Length += SQLReader(0) * list("")
            End If
        End While
        SQLReader.Close()
        ' The same command, parameter values and connection are reused for the count query, which
        ' is why the reader is closed first.
        Provider.SetTerminalLengthCommand(SQLCmd)
        ' One more than the number of distinct BMKZ values is multiplied by the 'Block' entry, so
        ' 3 values add 4 blocks.
        Length += ((SQLCmd.ExecuteScalar + 1) * list("Block"))
        SQL.Close()
        Return Length
    End Function

    Public Shared Function GenerateTerminals(lstGroups As System.Windows.Controls.ComboBox, AOKFilter As String, list As TerminalViewModel.TerminalSet) As frmVisual
        Dim SQL As SQLiteConnection = Provider.GetConnection
        Dim Overview As frmVisual
        SQL.Open()
        Dim SQLCmd As SQLiteCommand = Provider.GetGenerateTerminalsCommand(SQL)
        SQLCmd.Parameters(0).Value = MaterialState.Filter_Terminal
        SQLCmd.Parameters(1).Value = MaterialState.Filter_Pin
        SQLCmd.Parameters(2).Value = AOKFilter
        Dim G As String() = IIf(TypeOf lstGroups.SelectedItem Is String AndAlso CStr(lstGroups.SelectedItem).Length > 0, lstGroups.SelectedItem, "%").Split("-"c)
        If G.GetUpperBound(0) = 0 Then
            SQLCmd.Parameters(3).Value = G(0)
        Else
            SQLCmd.Parameters(3).Value = "-" & G.Last
        End If
        Dim SQLReader As SQLiteDataReader = SQLCmd.ExecuteReader
        ' The reader is closed right after this constructor, so frmVisual can read the rows only
        ' while it is being built.
        Overview = New frmVisual(list, SQLReader)
        SQLReader.Close()
        SQL.Close()
        Return Overview
    End Function

    '# DataBase
    Public Shared Function ImportDB(strFile As String) As Boolean

        If IO.File.Exists(strFile) Then

            Dim Source As SQLiteConnection = Nothing, Target As SQLiteConnection = Nothing
            Dim SQLTA As SQLiteTransaction = Nothing, SQLReader As SQLiteDataReader = Nothing
            Try

                Source = Provider.GetConnection(strFile) : Source.Open()
                Target = Provider.GetConnection : Target.Open()
                ' The transaction is on the target only, and the source is only read. A failure
                ' before Commit leaves no imported row committed: Finally rolls it back and
                ' closes both files.
                SQLTA = Target.BeginTransaction
                Dim SQLImport As SQLiteCommand = Provider.GetImport1Command(Target) : SQLImport.Transaction = SQLTA
                SQLReader = Provider.GetExport1Command(Source).ExecuteReader
                While SQLReader.Read

                    ' Column 0 of the source is not copied, so the target assigns its own Id, and
                    ' imported rows are added beside the existing ones.
                    SQLImport.Parameters(0).Value = SQLReader(1)
                    SQLImport.Parameters(1).Value = SQLReader(2)
                    SQLImport.Parameters(2).Value = SQLReader(3)
                    SQLImport.ExecuteNonQuery()

                End While
                ' Closed before the next ExecuteReader on the same source connection.
                SQLReader.Close()

                SQLImport = Provider.GetImport2Command(Target) : SQLImport.Transaction = SQLTA
                SQLReader = Provider.GetExport2Command(Source).ExecuteReader
                While SQLReader.Read

                    SQLImport.Parameters(0).Value = SQLReader(1)
                    SQLImport.Parameters(1).Value = SQLReader(2)
                    SQLImport.Parameters(2).Value = SQLReader(3)
                    SQLImport.ExecuteNonQuery()

                End While
                SQLTA.Commit()

            Catch ex As Exception
                ' Any failure returns False, and Finally still runs before the method returns.
                Return False
            Finally
                If SQLReader IsNot Nothing Then SQLReader.Close()
                If SQLTA IsNot Nothing Then SQLTA.Dispose()
                If Target IsNot Nothing Then Target.Close()
                If Source IsNot Nothing Then Source.Close()
            End Try

            Return True

        Else
            ' A missing file returns False without opening either database.
            Return False
        End If

    End Function

    '# DeleteList
    Public Shared Sub DeleteComponents(list As IEnumerable(Of IdData))
        Dim SQL As SQLiteConnection = Provider.GetConnection
        SQL.Open()
        Dim SQLTA As SQLiteTransaction = SQL.BeginTransaction
        Dim SQLCmd As SQLiteCommand = Provider.GetDeleteCommand(SQL) : SQLCmd.Transaction = SQLTA
        For Each item As IdData In list
            ' The item's Id is bound as BMKZ, and the AOK value is the item's AK and OK joined.
            SQLCmd.Parameters(0).Value = item.Id : SQLCmd.Parameters(1).Value = item.AK & item.OK
            SQLCmd.ExecuteNonQuery()
        Next
        SQLTA.Commit()
        SQL.Close()
    End Sub

    Public Shared Sub copyDB()

    End Sub

End Class
End Namespace
