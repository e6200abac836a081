' Stand-in for the spreadsheet program that 004_CyteVik drives late-bound through
' CreateObject("Excel.Application"); the program is not served and there is no COM here. Only the
' members that 004_CyteVik calls. Workbooks are kept in SpreadsheetML 2003 XML files (Workbook.vb).
Imports System.Runtime.InteropServices

Namespace Excel

    ''' <summary>
    ''' The spreadsheet program: its open workbooks and its settings.
    ''' </summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly m_Workbooks As Workbooks

        Public Sub New()
            m_Workbooks = New Workbooks()
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return m_Workbooks
            End Get
        End Property

        ''' <summary>
        ''' Kept only: the stand-in asks no questions.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True

        ''' <summary>
        ''' Kept only: the stand-in runs no macros.
        ''' </summary>
        Public Property AutomationSecurity As Integer = 1

        ''' <summary>
        ''' Closes every open workbook without saving it.
        ''' </summary>
        Public Sub Quit()
            m_Workbooks.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The open workbooks, counted from 1 or found by file name.
    ''' </summary>
    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly m_List As New List(Of Workbook)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        ''' <summary>
        ''' A workbook by its number (from 1) or by its file name, ignoring case.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim found = m_List.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No open workbook is named " & CStr(Index) & ".", NameOf(Index))
                    Return found
                End If
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Opens the workbook file, or returns it when it is open already. Links are never updated.
        ''' </summary>
        Public Function Open(FileName As String, UpdateLinks As Object, [ReadOnly] As Boolean) As Workbook
            Dim fullName = IO.Path.GetFullPath(FileName)
            Dim book = m_List.FirstOrDefault(Function(x) String.Equals(x.FullName, fullName, StringComparison.OrdinalIgnoreCase))
            If book Is Nothing Then
                book = New Workbook(Me, fullName, [ReadOnly])
                m_List.Add(book)
            End If
            Return book
        End Function

        ''' <summary>
        ''' Closes every open workbook without saving it.
        ''' </summary>
        Public Sub Close()
            For Each book In m_List.ToArray
                book.Close(False)
            Next
        End Sub

        Friend Sub Remove(book As Workbook)
            m_List.Remove(book)
        End Sub

        ''' <summary>
        ''' Runs over a copy, so a workbook may be closed while the list is walked.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.ToArray.GetEnumerator
        End Function
    End Class

End Namespace
