Imports System.Data.OleDb
Imports System.IO
Imports System.Xml

''' <summary>
''' Reads data points from a workbook: every worksheet gives one list named after the sheet, and
''' each row with a value in column A gives a point with the data point in column A, the text in
''' column B and the symbol in column C. Base of the workbook adapters of the PLC systems.
''' </summary>
Public Class XLDataAdapter
    Inherits BaseAdapter

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(config As XmlNode, XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    Public Overrides Sub Load(strFile As String)
        Dim cn As OleDbConnection = Nothing

        Clear()
        Try
            If File.Exists(strFile) Then
                cn = strFile.GetExcelConnection()
                cn.Open()
                Dim id As Integer = 0
                For Each table In cn.GetExcelTables()
                    id += 1
                    Dim pdl As New XLDataPointList(table.Replace("'", "").TrimEnd("$"c)) With {.Id = id}
                    Dim cmd As New OleDbCommand("SELECT * FROM [" & table & "]", cn)
                    Using rdr As OleDbDataReader = cmd.ExecuteReader()
                        For Each row As IDataRecord In rdr
                            If IsDBNull(row(0)) OrElse row(0).ToString().Length = 0 Then Continue For
                            Dim dp As New XLDataPoint(Me) With {.DataPoint = row(0).ToString(), .Text = String.Empty, .Symbol = String.Empty}
                            If row.FieldCount > 1 Then dp.Text = row(1).ToString()
                            If ImportSymbol AndAlso row.FieldCount > 2 Then dp.Symbol = row(2).ToString()
                            pdl.Add(dp)
                        Next
                    End Using
                    Add(pdl)
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Importfehler")
        Finally
            If cn IsNot Nothing Then
                If cn.State <> ConnectionState.Closed Then cn.Close()
                cn.Dispose()
            End If
        End Try
    End Sub

End Class
