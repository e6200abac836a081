Imports Teldatra.CadLib

''' <summary>
''' Reads the parts of a project's drawing pages, as the material list and the measurement sheets
''' need them.
''' </summary>
Public Class CadAutomatics

    ''' <summary>
    ''' One row for each listed part (see WSPart.IsListed) on the pages of the file group
    ''' FilePattern ("Plan.*"), in page order. Id is the full id with the page's AOK ranges, Path the
    ''' page with the part's position, State the material kind: terminals Filter_Terminal, wire
    ''' parts Filter_Pin (their name holds the wire size), every other part 1. Nothing when the
    ''' project has no drawing folder.
    ''' </summary>
    Public Shared Function GetComponentsFromDrawing(Prj As Project, FilePattern As String) As List(Of MaterialDataRow)
        If Prj Is Nothing OrElse Not IO.Directory.Exists(Prj.DrawingPath) Then Return Nothing
        Dim Result As New List(Of MaterialDataRow)
        Dim pEnum As PageEnumerator = Prj.DrawingSource.GetPageEnumerator(FilePattern)
        pEnum.MoveFirst()
        While pEnum.Current IsNot Nothing
            Dim Page As WSPage = pEnum.GetCurrentPage
            Dim Ranges As List(Of AOKRange) = Page.GetAOKRanges
            For Each Part In Page.Children.OfType(Of WSPart).Where(Function(x) x.IsListed)
                Dim Row As New MaterialDataRow With {.Id = Part.Id.FullId(Ranges), .Name = Part.Name.Value}
                Row.Article = GetText(Part, WSDataObject.TextParameters.Article)
                Row.Text1 = GetText(Part, WSDataObject.TextParameters.Text1)
                Select Case Part.Mode
                    Case WSDataObject.PartMode.Terminal : Row.State = MaterialState.Filter_Terminal
                    Case WSDataObject.PartMode.CableWire : Row.State = MaterialState.Filter_Pin
                    Case Else : Row.State = 1
                End Select
                Row.Path = Page.Id
                Row.Path.Point = Part.Position
                Row.Sort = BuildIdSort(Row.Id.ToString)
                Result.Add(Row)
            Next
            If Not pEnum.MoveNext Then Exit While
        End While
        Return Result
    End Function

    ''' <summary>
    ''' The pages of the file group FileGroup ("Plan.*" or "plan") in page order. With a StartPage,
    ''' the list starts at that page number; with Wrap the pages before it follow at the end, so a
    ''' search from StartPage goes once round the whole group.
    ''' </summary>
    Public Shared Function Parse(Prj As Project, FileGroup As String, Optional StartPage As WSDataObject.PageUri = Nothing, Optional Wrap As Boolean = False) As List(Of PageFile)
        Dim Pages As New List(Of PageFile)
        Dim pEnum As PageEnumerator = Prj.DrawingSource.GetPageEnumerator(FileGroup)
        pEnum.MoveFirst()
        While pEnum.Current IsNot Nothing
            Pages.Add(New PageFile(pEnum.Current))
            If Not pEnum.MoveNext Then Exit While
        End While
        Dim StartNumber As Integer = StartPage.GetPageNumber
        Dim Start As Integer = Pages.FindIndex(Function(x) x.Id.GetPageNumber >= StartNumber)
        If Start < 0 Then Start = Pages.Count
        Dim Result = Pages.Skip(Start).ToList
        If Wrap Then Result.AddRange(Pages.Take(Start))
        Return Result
    End Function

    ''' <summary>
    ''' The parts of every page of the file groups, one list per page.
    ''' </summary>
    Public Shared Function Parse(Prj As Project, FileGroups As String()) As List(Of List(Of WSPart))
        Return FileGroups.SelectMany(Function(g) Parse(Prj, g)).Select(Function(x) x.Page.Children.OfType(Of WSPart).ToList).ToList
    End Function

    Private Shared Function GetText(Part As WSPart, Parameter As WSDataObject.TextParameters) As String
        Dim Text As WSText = Part.GetTextParameter(Parameter)
        If Text Is Nothing Then Return String.Empty
        Return Text.Value
    End Function

End Class
