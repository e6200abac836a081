' Tests of the MatData tables: the parts list per article, the ids behind one part, the drawings
' table and the lists of groups and project names. The constructor fills the test database with
' relays, a breaker, a terminal and a project row. It also stores one drawing for Relay A-100,
' which the parts list joins to its part.
Imports CyteVik
Imports CyteVik.MatDataTableAdapters
Imports Xunit

<Collection("DataBase")>
Public Class MaterialDataTests
    Private ReadOnly m_DB As New TestDataBase

    Public Sub New()
        ' State 1 and 2 pass the filter 3, state 4 does not. One relay has no BMKZ.
        m_DB.AddComponent("K1", "0001", "Relay", "A-100", 1, 1)
        m_DB.AddComponent("K12", "0001", "Relay", "A-100", 1, 2)
        m_DB.AddComponent(DBNull.Value, "0002", "Relay", "A-100", 1, 3)
        m_DB.AddComponent("K1", "0001", "Relay", "A-100", 1, 7)
        m_DB.AddComponent("Q1", "0002", "Breaker", "B-7", 2, 5)
        m_DB.AddComponent("X5", "0001", "Terminal", "T-1", 4, 4)
        ' A row with state 0 and last argument -1 that carries the project name and an empty
        ' group.
        m_DB.AddComponent("Plant 7", "", "Plant 7", "", 0, -1)
        m_DB.Execute("INSERT INTO Drawings (Name, Article, File) VALUES ('Relay', 'A-100', @p0)", New Byte() {1, 2, 3})
    End Sub

    <Fact>
    Public Sub MaterialListGroupsPartsPerArticleWithTheirDrawing()
        Dim Table = (New MaterialTableAdapter).GetData(3, "")

        Assert.Equal({"Breaker", "Relay"}, Table.Select(Function(r) r.Name))
        Dim Relay = Table(1)
        ' The four relay rows pass the filter, so Stk is 4; the drawing's three bytes give File
        ' and a Size of 3.
        Assert.Equal(4L, Relay.Stk)
        Assert.Equal("K", Relay.BMKZ)
        Assert.Equal(New Byte() {1, 2, 3}, Relay.File)
        Assert.Equal(3L, Relay.Size)
        ' The Breaker has no drawing, so its File is null.
        Assert.True(Table(0).IsNull("File"))

        Dim Group1 = (New MaterialTableAdapter).GetData(3, "0001")
        ' Limited to group 0001, only the two K1 rows and K12 count: 3.
        Assert.Equal(3L, Group1.Single().Stk)
    End Sub

    <Fact>
    Public Sub DetailsCountEachBMKZOfAPartWithItsFirstPath()
        Dim Table = (New DetailsTableAdapter).GetData("Relay", "A-100", 3, "")

        Dim K1 = Table.Single(Function(r) Not r.IsNull("BMKZ") AndAlso r.BMKZ = "K1")
        ' K1 occurs twice, with last arguments 1 and 7, and Path gives the lower one, 1; the three
        ' rows are K1, K12 and the one without BMKZ.
        Assert.Equal(2L, K1.Stk)
        Assert.Equal(1L, K1.Path)
        Assert.Equal(3, Table.Count)
    End Sub

    <Fact>
    Public Sub DrawingsAreInsertedFoundByNameUpdatedAndDeleted()
        Dim Adapter As New DrawingsTableAdapter

        Assert.Equal(1, Adapter.Insert("Motor", "M-1", New Byte() {9}))
        Dim Row = Adapter.GetDataBy("Motor").Single()
        Assert.Equal("M-1", Row.Article)

        ' Update and Delete take the row's Id followed by its current name and article; each
        ' returns the one row changed.
        Assert.Equal(1, Adapter.Update("Motor", "M-2", New Byte() {8, 8}, Row.Id, "Motor", "M-1"))
        Row = Adapter.GetDataBy("Motor").Single()
        Assert.Equal("M-2", Row.Article)
        Assert.Equal(New Byte() {8, 8}, Row.File)

        Assert.Equal(1, Adapter.Delete(CInt(Row.Id), "Motor", "M-2"))
        Assert.Empty(Adapter.GetDataBy("Motor"))
        ' Only the Relay drawing from the constructor remains.
        Assert.Equal(1, Adapter.GetData().Count)
    End Sub

    <Fact>
    Public Sub GroupsAndProjectNamesAreListed()
        ' The groups come distinct and sorted, the empty one of the Plant 7 row first.
        Assert.Equal({"", "0001", "0002"}, (New AOKTableAdapter).GetData().Select(Function(r) r.AOK))
        Assert.Equal("Plant 7", (New ProjectTableAdapter).GetData().Single().Name)
    End Sub
End Class
