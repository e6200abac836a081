Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' Reads cable records from Excel workbooks through the ACE OLE DB provider. Load first clears the
''' adapter. It then opens a read-only connection whose format is chosen by file extension and gets
''' the worksheet names from GetTables. From each sheet it reads the rows whose first column is
''' non-empty, skips the first three of them, and adds a Cable built from the first four columns of
''' each later row. If a connection was created, it is closed and disposed even when reading fails.
''' </summary>
Public Class XLCableAdapter
    Inherits CableAdapter

    Sub New()
        Me.m_Filter = "Excel Dateien|*.xls;*.xlsx;*.xlsm"
    End Sub

    ''' <summary>
    ''' HDR=NO makes the provider name columns F1, F2 and so on, which the WHERE clause in Load
    ''' relies on. .xlsx maps to Excel 12.0 Xml, .xlsm to Excel 12.0 Macro, and any other extension
    ''' to Excel 8.0.
    ''' </summary>
    Protected Function GetOleDbConnection(ByVal strFile As String) As OleDbConnection
        If Path.GetExtension(strFile).ToLower = ".xlsx" Then
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 12.0 Xml;HDR=NO;ReadOnly=true""")
        ElseIf Path.GetExtension(strFile).ToLower = ".xlsm" Then
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 12.0 Macro;HDR=NO;ReadOnly=true""")
        Else
            Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & ";Extended Properties=""Excel 8.0;HDR=NO;ReadOnly=true""")
        End If
    End Function

    Public Overrides Sub Load(ByVal strFile As String)
        Dim DB As OleDbConnection = Nothing
        ' Clear runs before the existence check, so a missing file leaves the adapter empty
        ' without raising an error.
        Clear()

        Try
            If File.Exists(strFile) Then
                DB = GetOleDbConnection(strFile)
                DB.Open()

                Dim dtTables As List(Of String) = GetTables(DB)
                For Each strTable As String In dtTables
                    Dim cmd As New OleDbCommand("SELECT * FROM [" & strTable & "] WHERE LEN(F1) > 0", DB)
                    Dim rowc As Integer = 0
                    Using rdr As OleDbDataReader = cmd.ExecuteReader()
                        For Each x As IDataRecord In rdr
                            rowc += 1
                            ' rowc counts only rows that passed the LEN(F1) filter, so blank-F1
                            ' rows do not use up the three skipped rows.
                            If rowc > 3 Then
                                Add(New Cable() With {
                                     .Id = x(0).ToString(),
                                     .Typ = x(1).ToString(),
                                     .Text = x(2).ToString(),
                                     .Target = x(3).ToString()
                                    })
                            End If
                        Next
                    End Using
                Next
            End If
        Finally
            If DB IsNot Nothing Then
                If Not DB.State = ConnectionState.Closed Then DB.Close()
                DB.Dispose()
            End If
        End Try
    End Sub

    Protected Function GetTables(ByVal DB As OleDbConnection) As List(Of String)
        Dim tables As New List(Of String)
        Dim dtTables As DataTable = DB.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        For Each row As DataRow In dtTables.Rows
            Dim name As String = CStr(row("TABLE_NAME"))
            ' Worksheet tables end in $, sometimes wrapped in quotes as in 'My Sheet$', so quotes
            ' are stripped before the check.
            If name.Length > 1 AndAlso name.Replace("'", "").EndsWith("$") Then
                tables.Add(name)
            End If
        Next
        Return tables
    End Function

End Class
