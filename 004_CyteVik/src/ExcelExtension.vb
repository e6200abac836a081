''' <summary>
''' Drives a running Excel instance through late-bound COM calls. It lists the open workbooks,
''' closes chosen ones with saving, and scans a project's wiring sheet for SUMMENPRODUKT formulas.
''' GetExcelFormulaBindings reads column 5 of rows 20 to 2000 and hands each matching formula to
''' FindParams. FindParams cuts the ExcelFormula template at its placeholders and extracts every
''' pair of quoted values. Exceptions from Excel are caught, so callers get Nothing or no effect
''' instead of an error.
''' </summary>
Public Class ExcelExtension

    ''' <summary>
    ''' FindParams relies on this template having exactly two placeholders, each three characters
    ''' long, in the form {0} and {1}.
    ''' </summary>
    Public Const ExcelFormula As String = "SUMMENPRODUKT(((MatImport!$B$2:$B$1000)=""{0}"")*((MatImport!$C$2:$C$1000)=""{1}"")*(MatImport!$A$2:$A$1000))"

    Public Shared Function Workbooks() As IEnumerable
        Try
            ' GetObject with no path attaches to an already running Excel, so if none is running
            ' this throws and Nothing is returned.
            Workbooks = GetObject(Nothing, "Excel.Application").Workbooks
        Catch ex As Exception
            Workbooks = Nothing
        End Try
    End Function

    Public Shared Sub Close(Workbook As Object, Save As Boolean)
        Try
            Workbook.Close(Save)
        Catch Ex As Exception
            If Debugger.IsAttached Then Debugger.Break()
        End Try
    End Sub

    Public Shared Sub CloseLk()
        Dim Books As IEnumerable = Workbooks()
        Try
            If Books IsNot Nothing Then
                For Each I In Books
                    If I.Name.toUpper = "LK_UEB01.XLS" Then
                        I.Close(True)
                    End If
                Next
            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Workbook names are upper-cased before an exact comparison, so entries in Items must be upper
    ''' case to match.
    ''' </summary>
    Public Shared Sub CloseWorkbooks(Items As List(Of String))
        Dim Books As IEnumerable = Workbooks()
        Dim Name As String
        Try
            If Books IsNot Nothing Then
                For Each Workb In Books
                    Name = Workb.Name.toUpper
                    For Each I In Items
                        If Name = I Then
                            Try
                                Workb.Close(True)
                            Catch Ex As Exception
                            End Try
                            ' Stops comparing names for a workbook once it has been closed.
                            Exit For
                        End If
                    Next
                Next
            End If
        Catch Ex As Exception
        End Try
    End Sub


    Public Shared Function GetExcelFormulaBindings(Project As Project) As List(Of Tuple(Of String, String))
        Try
            ' A project with ID 7 reads from the workbook "mat7.xls", which must already be open.
            Dim Worksheet = GetObject(Nothing, "Excel.Application").Workbooks("mat" & Project.ID.ToString & ".xls").Worksheets("W01_02_VERDRAHTUNG")
            Dim R As New List(Of Tuple(Of String, String))

            For I = 20 To 2000
                With Worksheet.Cells(I, 5)
                    ' FormulaLocal gives the German function name, and 14 is the length of
                    ' "=SUMMENPRODUKT".
                    If .HasFormula AndAlso Left(.FormulaLocal, 14) = "=SUMMENPRODUKT" Then
                        R.AddRange(FindParams(.FormulaLocal))
                    End If
                End With
            Next
            Return R
        Catch Ex As Exception
        End Try
        Return Nothing
    End Function

    Private Shared Function FindParams(SearchString As String) As List(Of Tuple(Of String, String))
        Dim Param1Start As String = String.Empty
        Dim Param1End As String = String.Empty

        Dim Param2Start As String = String.Empty
        Dim Param2End As String = String.Empty

        Dim Param1 As String = String.Empty

        Dim Num As Integer
        Dim R As New List(Of Tuple(Of String, String))

        ' The template is split into three pieces. The first is the text before {0}; Param1End
        ' runs from after {0} to {1}; Param2End is the remaining `")*(MatImport!$A$2:$A$1000))`.
        Num = ExcelExtension.ExcelFormula.IndexOf("{"c)
        Param1Start = ExcelExtension.ExcelFormula.Substring(0, Num)
        Param2End = ExcelExtension.ExcelFormula.Substring(Num + 3)

        Num = Param2End.IndexOf("{"c)
        Param1End = Param2End.Substring(0, Num)
        Param2End = Param2End.Substring(Num + 3)

        Do
            Num = SearchString.IndexOf(Param1Start)
            If Num < 0 Then Exit Do
            Param1 = SearchString.Substring(Num + Param1Start.Length)

            Num = Param1.IndexOf(Param1End)
            If Num >= 0 Then
                Param1 = Param1.Substring(0, Num)
            End If

            Param2Start = String.Empty
            ' The second value is the text between the first Param1End and the next Param2End.
            Num = SearchString.IndexOf(Param1End)
            If Num > 0 Then
                Param2Start = SearchString.Substring(Num + Param1End.Length)

                Num = Param2Start.IndexOf(Param2End)
                If Num >= 0 Then
                    Param2Start = Param2Start.Substring(0, Num)
                End If
            End If

            R.Add(New Tuple(Of String, String)(Param1, Param2Start))
            ' Drops everything up to this term's end so that the next pass finds the following
            ' SUMMENPRODUKT term.
            Num = SearchString.IndexOf(Param2End)
            If Num < 0 Then Exit Do
            SearchString = SearchString.Substring(Num + Param2End.Length)
        Loop

        Return R
    End Function

End Class
