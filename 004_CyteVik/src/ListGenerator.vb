Imports System.IO
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' Fills list pages for printing. A list page is a template: its texts with the ids LIST_VAR1 to
''' LIST_VAR10 mark the columns of the first row. Each list row becomes a copy of those texts one
''' row lower; a list longer than the page goes on further copies of the template.
''' </summary>
Public Class ListGenerator

    ''' <summary>
    ''' Row distance in page units.
    ''' </summary>
    Public Const RowHeight As Integer = 20

    Private Shared ReadOnly ListVariables As TextParameters() = {TextParameters.LIST_VAR1, TextParameters.LIST_VAR2, TextParameters.LIST_VAR3, TextParameters.LIST_VAR4, TextParameters.LIST_VAR5,
                                                               TextParameters.LIST_VAR6, TextParameters.LIST_VAR7, TextParameters.LIST_VAR8, TextParameters.LIST_VAR9, TextParameters.LIST_VAR10}

    ''' <summary>
    ''' The cables of the file group: cable, code, diameter, installation and page of each cable
    ''' text, one row per cable and page.
    ''' </summary>
    Public Shared Function CreateCableList(Prj As Project, File As String, PageId As String, PageCount As String) As List(Of WSPage)
        Dim Rows As New List(Of String())
        For Each Page In GetGroupPages(Prj, File)
            For Each Cable In Page.GetWSTexts(TextParameters.LineCable).Where(Function(x) Not String.IsNullOrEmpty(x.Value)).GroupBy(Function(x) x.Value)
                Dim Owner As WSPart = TryCast(Cable.First.Parent, WSPart)
                Rows.Add({Cable.Key, GetValue(Owner, TextParameters.LineCode), GetValue(Owner, TextParameters.LineDiam), GetValue(Owner, TextParameters.LineInstall), Page.Id.GetPageId})
            Next
        Next
        Return CreateList(Prj, File, Rows, PageId, PageCount)
    End Function

    ''' <summary>
    ''' The parts of the file group: id, article, function text and page, sorted by id.
    ''' </summary>
    Public Shared Function CreateIdList(Prj As Project, File As String, PageId As String, PageCount As String) As List(Of WSPage)
        Dim Rows As New List(Of String())
        For Each Page In GetGroupPages(Prj, File)
            For Each Part In Page.Children.OfType(Of WSPart).Where(Function(x) x.Id IsNot Nothing AndAlso Not String.IsNullOrEmpty(x.Id.Value))
                Rows.Add({Part.Id.Value, GetValue(Part, TextParameters.Article), GetValue(Part, TextParameters.FunText), Page.Id.GetPageId})
            Next
        Next
        Return CreateList(Prj, File, Rows.OrderBy(Function(x) x(0)).ToList, PageId, PageCount)
    End Function

    ''' <summary>
    ''' The table of contents of the file group: page and its first page variable (the title).
    ''' </summary>
    Public Shared Function CreateContentList(Prj As Project, File As String, PageId As String, PageCount As String) As List(Of WSPage)
        Dim Rows As New List(Of String())
        For Each Page In GetGroupPages(Prj, File)
            Dim Title As WSText = Page.GetWSTexts(TextParameters.Variable1).FirstOrDefault
            Rows.Add({Page.Id.GetPageId, If(Title Is Nothing, String.Empty, Title.Value)})
        Next
        Return CreateList(Prj, File, Rows, PageId, PageCount)
    End Function

    Private Shared Function GetValue(Part As WSPart, Parameter As TextParameters) As String
        If Part Is Nothing Then Return String.Empty
        Dim Text As WSText = Part.GetTextParameter(Parameter)
        If Text Is Nothing Then Return String.Empty
        Return Text.Value
    End Function

    Private Shared Iterator Function GetGroupPages(Prj As Project, File As String) As IEnumerable(Of WSPage)
        Dim Enumerator As PageEnumerator = Prj.DrawingSource.GetPageEnumerator(Path.GetFileNameWithoutExtension(File))
        If Not Enumerator.MoveFirst Then Return
        Do
            Dim Page As WSPage = Nothing
            Try
                Page = Enumerator.GetCurrentPage
            Catch ex As IOException
            End Try
            If Page IsNot Nothing Then Yield Page
        Loop While Enumerator.MoveNext
    End Function

    Private Shared Function CreateList(Prj As Project, File As String, Rows As List(Of String()), PageId As String, PageCount As String) As List(Of WSPage)
        Return CreateList(Prj.DrawingSource.Load(File, False), Rows, PageId, PageCount)
    End Function

    ''' <summary>
    ''' Fills copies of Template with the rows. Without list variables on the template the page is
    ''' returned alone; with no rows one empty list page is returned.
    ''' </summary>
    Public Shared Function CreateList(Template As WSPage, Rows As List(Of String()), PageId As String, PageCount As String) As List(Of WSPage)
        Dim Bytes As Byte() = Template.ToArray
        Dim Columns As List(Of WSText) = Template.Children.OfType(Of WSText).Where(Function(x) ListVariables.Contains(x.Id)).ToList
        Dim Result As New List(Of WSPage)
        Dim RowsPerPage As Integer = 1
        If Columns.Any Then
            Dim Top As Integer = Columns.Min(Function(x) CInt(x.AbsolutePosition.Y))
            RowsPerPage = Math.Max(1, (Template.WSPageSize.Y - RowHeight - Top) \ RowHeight + 1)
        End If
        Dim Index As Integer = 0
        Do
            Dim Page As WSPage
            Using M As New MemoryStream(Bytes)
                Page = WSPage.Open(M, Template.Name)
            End Using
            If Columns.Any Then
                Dim Cells As List(Of WSText) = Page.Children.OfType(Of WSText).Where(Function(x) ListVariables.Contains(x.Id)).ToList
                Cells.ForEach(Sub(x) Page.Children.Remove(x))
                For Row As Integer = 0 To Math.Min(RowsPerPage, Rows.Count - Index) - 1
                    Dim Values As String() = Rows(Index + Row)
                    For Each Cell In Cells
                        Dim Column As Integer = Array.IndexOf(ListVariables, Cell.Id)
                        If Column < Values.Length Then
                            Dim Position As WSPoint = Cell.AbsolutePosition
                            Position.Y = CShort(Position.Y + Row * RowHeight)
                            Page.Children.Add(New WSText(Position, Values(Column)))
                        End If
                    Next
                Next
            End If
            Page.SetNumberedVariable(TextParameters.PageId, PageId)
            Page.SetNumberedVariable(TextParameters.LastPage, PageCount)
            Result.Add(Page)
            Index += RowsPerPage
        Loop While Columns.Any AndAlso Index < Rows.Count
        Return Result
    End Function

End Class
