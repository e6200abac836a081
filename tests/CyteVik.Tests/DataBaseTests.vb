' Tests of the DB module against a TestDataBase that each test fills through AddComponent and raw
' SQL: cutting the groups into named ranges, listing terminals, importing another database file
' and deleting by a full id. Each test reads its result back with Scalar queries. xUnit builds a
' new instance, with its own m_DB, for every test, and the DataBase collection keeps these tests
' from running alongside the others that share the settings.
Imports System.IO
Imports CyteVik
Imports CyteVik.SQL
Imports Xunit

<Collection("DataBase")>
Public Class DataBaseTests
    ''' <summary>
    ''' The last AddComponent argument below is this value times 0, 1, 2 and 3, plus a small offset,
    ''' for -K1 to -K4.
    ''' </summary>
    Private Const Group As Long = 281474976710656
    Private ReadOnly m_DB As New TestDataBase

    <Fact>
    Public Sub SplittingStartsWithTheHighestGroupAndWritesEachRangeItsName()
        m_DB.AddComponent("-K1", "", "Relay", "A", 1, 5)
        m_DB.AddComponent("-K2", "", "Relay", "A", 1, Group + 5)
        m_DB.AddComponent("-K3", "", "Relay", "A", 1, 2 * Group)
        m_DB.AddComponent("-K4", "", "Relay", "A", 1, 3 * Group + 9)

        Dim List As New SplitCollection
        DB.FillSplitList(List)
        ' The one range found spans 1 to 3, so -K1, at multiple 0, lies outside it.
        Assert.Equal(1, List.Single().Lower)
        Assert.Equal(3, List.Single().Higher)

        ' Cut into the ranges 1 to 1 and 2 to 3.
        List(0).Higher = 1
        List.Add(New Split(List, 3) With {.Lower = 2})
        Assert.True(List.WriteSplitting())

        ' Each component in a range gets the range's lower bound as four digits, so -K2 gets 0001,
        ' -K3 and -K4 get 0002, and -K1 keeps an empty AOK.
        Assert.Equal("|0001|0002|0002", String.Join("|", {"-K1", "-K2", "-K3", "-K4"}.Select(Function(Id) m_DB.Scalar("SELECT AOK FROM Components WHERE BMKZ = '" & Id & "'"))))
    End Sub

    <Fact>
    Public Sub TerminalsAreListedOncePerGroupAndStrip()
        ' -X1 appears twice in group 0001 and -W1 is a pin, so only two entries are expected.
        m_DB.AddComponent("-X1", "0001", "XKlemme", "T", MaterialState.Filter_Terminal, 1)
        m_DB.AddComponent("-X1", "0001", "XKlemme", "T", MaterialState.Filter_Terminal, 2)
        m_DB.AddComponent("-X2", "0002", "XKlemme", "T", MaterialState.Filter_Terminal, 3)
        m_DB.AddComponent("-W1", "0001", "2,5mm", "L", MaterialState.Filter_Pin, 1)

        Dim List = DB.GetTerminals("")
        Assert.Equal({"0001-X1", "0002-X2"}, List.Select(Function(x) x(0) & x(1)))
        Assert.Single(DB.GetTerminals("0002"))
    End Sub

    <Fact>
    Public Sub ImportAppendsTheCircuitsAndDrawingsOfAnotherDataBase()
        ' The target already holds one circuit, so the import brings the count to 2.
        m_DB.Execute("INSERT INTO Circuits (Name, Path, File) VALUES ('Old', 'Lib', NULL)")
        Dim Source = Path.Combine(Path.GetTempPath(), "cytevik_import_" & Guid.NewGuid().ToString("N") & ".db")
        Provider.ApplySchema("data source=" & Source)
        Using Connection = Provider.GetConnection(Source)
            Connection.Open()
            Call New System.Data.SQLite.SQLiteCommand("INSERT INTO Circuits (Id, Name, Path, File) VALUES (1, 'New', 'Lib\Sub', x'0102'); INSERT INTO Drawings (Name, Article, File) VALUES ('Relay', 'A', x'03')", Connection).ExecuteNonQuery()
        End Using

        Assert.True(DB.ImportDB(Source))

        Assert.Equal(2L, m_DB.Scalar("SELECT COUNT(*) FROM Circuits"))
        Assert.Equal("Lib\Sub", m_DB.Scalar("SELECT Path FROM Circuits WHERE Name = 'New'"))
        Assert.Equal(New Byte() {3}, m_DB.Scalar("SELECT File FROM Drawings WHERE Name = 'Relay' AND Article = 'A'"))
        ' A file that does not exist makes ImportDB return False.
        Assert.False(DB.ImportDB(Source & ".missing"))

        ' A source without a Drawings table fails part way and leaves the database writable.
        Dim Other = Path.Combine(Path.GetTempPath(), "cytevik_import_" & Guid.NewGuid().ToString("N") & ".db")
        Using Connection = Provider.GetConnection(Other)
            Connection.Open()
            Call New System.Data.SQLite.SQLiteCommand("CREATE TABLE Circuits (Id INTEGER, Name TEXT, Path TEXT, File BLOB); INSERT INTO Circuits VALUES (1, 'Half', 'Lib', NULL)", Connection).ExecuteNonQuery()
        End Using
        ' The count of 3 after importing the first source again (Old plus New twice) shows that
        ' the Half circuit of the failed import was not kept.
        Assert.False(DB.ImportDB(Other))
        Assert.True(DB.ImportDB(Source))
        Assert.Equal(3L, m_DB.Scalar("SELECT COUNT(*) FROM Circuits"))
    End Sub

    <Fact>
    Public Sub DeletingComponentsMatchesIdAndPlantWithLocation()
        m_DB.AddComponent("-K5", "=A1+L1", "Relay", "A", 1, 1)
        m_DB.AddComponent("-K5", "=A2", "Relay", "A", 1, 2)
        m_DB.AddComponent("-K6", "=A1+L1", "Relay", "A", 1, 3)

        ' Only the row with BMKZ -K5 and AOK =A1+L1 goes; -K5 in =A2 and -K6 stay, so the count
        ' falls from 3 to 2.
        DB.DeleteComponents({New IdData("=A1+L1-K5")})

        Assert.Equal(2L, m_DB.Scalar("SELECT COUNT(*) FROM Components"))
        Assert.Equal(0L, m_DB.Scalar("SELECT COUNT(*) FROM Components WHERE BMKZ = '-K5' AND AOK = '=A1+L1'"))
    End Sub
End Class
