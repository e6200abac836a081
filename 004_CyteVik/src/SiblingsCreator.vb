Imports Teldatra.CadLib

''' <summary>
''' The other parts of a project with the same full id as a given part (a coil's contacts, the
''' parts of a terminal on other pages), from the pages of the cabinet and the schematic file
''' groups. The part itself is left out.
''' </summary>
Public Class SiblingsCreator
    Inherits List(Of WSPart)

    Public Sub New(Prj As Project, Part As WSPart)
        Dim Page As WSPage = TryCast(Part.Parent, WSPage)
        Dim FullId As String = If(Page Is Nothing, Part.Id.Value, Part.Id.FullId(Page).ToString)
        For Each FileGroup In {Config.CadDefaultCabinetFile, Config.CadDefaultFile}
            Dim pEnum As PageEnumerator = Prj.DrawingSource.GetPageEnumerator(FileGroup)
            pEnum.MoveFirst()
            While pEnum.Current IsNot Nothing
                Dim Other As WSPage = pEnum.GetCurrentPage
                Dim Ranges As List(Of AOKRange) = Other.GetAOKRanges
                ' The page enumerator gives lower-cased file names, so the part's own page is found
                ' regardless of case.
                AddRange(Other.Children.OfType(Of WSPart).Where(Function(x) x.Id.Value.Length > 0 AndAlso x.Id.FullId(Ranges).ToString = FullId AndAlso
                                                                   Not (Page IsNot Nothing AndAlso String.Equals(Other.Name, Page.Name, StringComparison.OrdinalIgnoreCase) AndAlso x.Position = Part.Position)))
                If Not pEnum.MoveNext Then Exit While
            End While
        Next
    End Sub
End Class
