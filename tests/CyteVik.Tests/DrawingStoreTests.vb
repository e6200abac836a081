Imports System.Data.SQLite
Imports System.IO
Imports CyteVik
Imports Xunit

''' <summary>
''' A project's drawing store in one SQLite file, on page bytes: parsed pages (WSPage) do not load
''' under Mono.
''' </summary>
Public Class DrawingStoreTests
    Private ReadOnly m_File As String = Path.Combine(Path.GetTempPath(), "cytevik_store_" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        CyteVik.SQL.Provider.ApplySchema("data source=" & m_File)
        Execute("INSERT INTO Data (Name, File) VALUES ('Plan.001', x'01'), ('Plan.002', x'02'), ('Other.001', x'03'), ('Sub\Plan.003', x'04')")
    End Sub

    Private Function Execute(SQLText As String) As Object
        Using Connection As New SQLiteConnection("data source=" & m_File)
            Connection.Open()
            Return New SQLiteCommand(SQLText, Connection).ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub PagesOfAGroupAreListedRenamedAndDeleted()
        Dim Pages As New SQLitePageEnumerator(m_File, "Plan")
        Assert.Equal(2, Pages.Count())
        Assert.True(Pages.MoveFirst())
        Assert.Equal("Plan.001", Pages.Current)

        Pages.RenameAndOverwrite("Plan.002", "Plan.005")
        Pages.Invalidate()
        Assert.True(Pages.Contains(".005"))
        Assert.False(Pages.Contains(".002"))
        Assert.Equal(New Byte() {2}, Execute("SELECT File FROM Data WHERE Name = 'Plan.005'"))

        Pages.Delete("Plan.001")
        Pages.DeleteFileByKey(".005")
        Pages.Invalidate()
        Assert.Equal(0, Pages.Count())
        Assert.Equal(2L, Execute("SELECT COUNT(*) FROM Data"))
    End Sub

    <Fact>
    Public Sub GroupsAreTheTopLevelNamesOfTheStore()
        Dim Groups As New SQLiteFileGroupEnumerator(m_File)
        Assert.Equal(2, Groups.Count())
        Assert.True(Groups.Contains("Plan"))
        Assert.True(Groups.Contains("Other"))
    End Sub
End Class
