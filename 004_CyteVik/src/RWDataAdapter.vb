' Reads an Excel workbook through OleDb into lists of data points, replacing what the adapter
' held. Each sheet is read row by row: past the first eleven rows, a non-empty third column starts
' a new numbered list, and a non-empty fifth column adds a point to the latest list. Lists are
' gathered first and added to the adapter only after every sheet is read, so an error adds none of
' them.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.OleDb

Public Class RWDataAdapter
    Inherits XLDataAdapter

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal config As XmlNode, ByVal XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    Public Overrides Sub Load(ByVal strFile As String)
        Dim oleConn As OleDbConnection = Nothing
        Dim oleComm As OleDbCommand

        ' Clear runs before the file check, so a missing file leaves the adapter empty.
        Clear()
        Try
            If File.Exists(strFile) Then
                oleConn = strFile.GetExcelConnection
                oleConn.Open()
                Dim tabs As IEnumerable(Of String) = GetExcelTables(oleConn).Select(Function(x) x)
                Dim dl As List(Of XLDataPointList) = New List(Of XLDataPointList)
                For Each tab As String In tabs
                    oleComm = New OleDbCommand("SELECT * FROM [" & tab & "]", oleConn)
                    Dim OleRead As OleDbDataReader = oleComm.ExecuteReader
                    Dim l As XLDataPointList = Nothing
                    ' Declared inside the sheet loop, so list ids restart at 1 on each sheet, as
                    ' does the current list.
                    Dim idl As Integer = 0
                    Dim i As Integer = 0
                    For Each x As IDataRecord In OleRead
                        i += 1
                        ' Rows 1 to 11 are skipped; the twelfth row is the first one examined.
                        If i > 11 Then
                            If Not TypeOf (x.Item(2)) Is DBNull AndAlso Not String.IsNullOrEmpty(CStr(x.Item(2))) Then
                                idl += 1
                                l = New XLDataPointList(x.Item(2).ToString)
                                l.Id = idl
                                dl.Add(l)
                            End If
                            ' A point row met before any list-start row on the sheet is dropped,
                            ' because l is still Nothing.
                            If Not TypeOf (x.Item(4)) Is DBNull AndAlso Not String.IsNullOrEmpty(CStr(x.Item(4))) AndAlso l IsNot Nothing Then
                                Dim symbol As String = x.Item(10).ToString
                                ' Joins column 24 and column 14 with a space; if both are empty
                                ' the result is one space, which the whitespace check below treats
                                ' as no text and clears the symbol.
                                Dim text As String = x.Item(23).ToString & " " & x.Item(13).ToString
                                If symbol Is Nothing Then symbol = String.Empty
                                If text Is Nothing Then text = String.Empty
                                If String.IsNullOrWhiteSpace(text) Then symbol = String.Empty
                                If ImportSymbol Then
                                    l.Add(New XLDataPoint(Me) With {.DataPoint = x.Item(4).ToString, .Text = text, .Symbol = symbol})
                                Else
                                    l.Add(New XLDataPoint(Me) With {.DataPoint = x.Item(4).ToString, .Text = text, .Symbol = ""})
                                End If

                            End If
                        End If
                    Next
                    OleRead.Close()
                Next
                For Each datapointlist As XLDataPointList In dl
                    Me.Add(datapointlist)
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Importfehler")
        Finally
            ' oleConn stays Nothing when the file is missing, so there is nothing to close.
            If oleConn IsNot Nothing Then
                If oleConn.State <> ConnectionState.Closed Then oleConn.Close()
                oleConn.Dispose()
            End If
        End Try
    End Sub

End Class
