' Tests of the macro library kept in the Circuits table, through the typed FilterTableAdapter and
' CollectionTableAdapter and DB.RenameTreePath. The constructor puts four macros into folders
' chosen so that Motors has a sub folder (Motors\AC) and a neighbour sharing its prefix (Motors2).
' The tests check that folder queries and renames keep to a folder and its sub tree.
Imports CyteVik
Imports CyteVik.treeTableAdapters
Imports Xunit

<Collection("DataBase")>
Public Class MacroLibraryTests
    Private ReadOnly m_DB As New TestDataBase
    Private ReadOnly m_Adapter As New FilterTableAdapter

    Public Sub New()
        m_Adapter.Insert("M1", "Motors", New Byte() {1})
        m_Adapter.Insert("M2", "Motors\AC", New Byte() {2})
        m_Adapter.Insert("M3", "Motors2", New Byte() {3})
        ' S1 has no file, so its File column stays null.
        m_Adapter.Insert("S1", "Sensors", Nothing)
    End Sub

    Private Function Names(Table As tree.FilterDataTable) As String()
        Return Table.Select(Function(r) r.Name).ToArray
    End Function

    <Fact>
    Public Sub TreeListsAFolderItsSubTreeAndAllFolders()
        Dim Table As New tree.FilterDataTable
        m_Adapter.Fill(Table, "Motors")
        Assert.Equal({"M1"}, Names(Table))
        ' Fill takes the folder alone, FillDown adds its sub folders; Motors2 matches neither
        ' although its name starts with Motors.
        m_Adapter.FillDown(Table, "Motors")
        Assert.Equal({"M1", "M2"}, Names(Table))

        Dim Col As New tree
        Call New CollectionTableAdapter().Fill(Col.Collection)
        ' The paths come sorted by character code: '2' comes before '\', so Motors2 precedes
        ' Motors\AC.
        Assert.Equal({"Motors", "Motors2", "Motors\AC", "Sensors"}, Col.Collection.Select(Function(r) r.Path))
        Assert.True(m_Adapter.GetData("Sensors").Single().IsFileNull)
    End Sub

    <Fact>
    Public Sub MacrosAreUpdatedAndDeleted()
        Dim Row = m_Adapter.GetData("Motors").Single()
        ' Update takes the new name, path and file, then the row's Id, and returns the one row
        ' changed; Size then reports the new file's length, 2.
        Assert.Equal(1, m_Adapter.Update("M1b", "Motors", New Byte() {7, 7}, CInt(Row.Id)))
        Row = m_Adapter.GetData("Motors").Single()
        Assert.Equal("M1b", Row.Name)
        Assert.Equal(2L, Row.Size)

        Assert.Equal(1, m_Adapter.Delete(CInt(Row.Id)))
        Assert.Empty(m_Adapter.GetData("Motors"))
    End Sub

    <Fact>
    Public Sub UsedMacrosComeFirstByRatingAndByLastUse()
        Dim Id = Function(Name As String) CInt(m_Adapter.GetDataAll().Single(Function(r) r.Name = Name).Id)
        m_Adapter.IncrementRating(Id("M2"))
        m_Adapter.IncrementRating(Id("M2"))
        ' The pause gives M3 a later use time than M2.
        Threading.Thread.Sleep(20)
        m_Adapter.IncrementRating(Id("M3"))

        ' Only rated macros are listed, M2 (rated twice) before M3 (once); the recent list puts
        ' the latest use first and the unused M1 last. Both include M2 from the sub folder
        ' Motors\AC.
        Assert.Equal({"M2", "M3"}, Names(m_Adapter.GetDataRating("Motors")))
        Assert.Equal({"M3", "M2", "M1"}, Names(m_Adapter.GetDataRecent("Motors")))
        ' LastUsed holds the number that Date.ToBinary gives.
        Dim LastUsed = Date.FromBinary(CLng(m_DB.Scalar("SELECT LastUsed FROM Circuits WHERE Name = 'M3'")))
        Assert.InRange(LastUsed, Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub RenamingAFolderRenamesItsChildrenButNoNeighbour()
        CyteVik.SQL.DB.RenameTreePath("Motors", "Drives")

        Dim Col As New tree
        Call New CollectionTableAdapter().Fill(Col.Collection)
        Assert.Equal({"Drives", "Drives\AC", "Motors2", "Sensors"}, Col.Collection.Select(Function(r) r.Path))
    End Sub

    <Fact>
    Public Sub RenamingAFolderKeepsItsNameFurtherDownInAChildPath()
        m_Adapter.Insert("M4", "Motors\Motors\AC", Nothing)
        ' Only the leading Motors is replaced; the later segment of the same name stays.
        CyteVik.SQL.DB.RenameTreePath("Motors", "Drives")

        Assert.Equal("Drives\Motors\AC", m_DB.Scalar("SELECT Path FROM Circuits WHERE Name = 'M4'"))
    End Sub
End Class
