' Tests of PageFile and PLCDPMover on page files named plan.NNNN in a temporary folder of their
' own. xUnit builds a new instance for each test and calls Dispose after it, so each test starts
' with an empty folder. MakeGroup writes each page's own number as its content, so after a move or
' copy ContentOf shows which page landed where.
Imports System.IO
Imports CyteVik
Imports Xunit

''' <summary>
''' The editor's page commands (move, insert, copy) on the page files of a file group and the PLC
''' byte move.
''' </summary>
Public Class EditorPageTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath, "EditorPageTests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Folder)
    End Sub

    ''' <summary>
    ''' Removes the folder with every file the test left in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>
    ''' Pages 1 to 5 whose content is their own number, so a move can be followed.
    ''' </summary>
    Private Function MakeGroup(ParamArray Numbers As Integer()) As String
        For Each n In Numbers
            File.WriteAllText(Path.Combine(m_Folder, "plan." & n.ToString("0000")), n.ToString)
        Next
        ' The group is addressed by its page 1 file, which every caller here creates.
        Return Path.Combine(m_Folder, "plan.0001")
    End Function

    Private Function ContentOf(Number As Integer) As String
        Return File.ReadAllText(Path.Combine(m_Folder, "plan." & Number.ToString("0000")))
    End Function

    <Fact>
    Public Sub MovePage_BackwardShiftsThePagesBetweenForward()
        Dim First As String = MakeGroup(1, 2, 3, 4, 5)
        ' Page 5 goes to 2 and pages 2 to 4 each move one up, to 3 to 5; MovePage returns the
        ' page's new path.
        Dim NewPath As String = PageFile.MovePage(PageFile.GetPath(First, 5), 2)
        Assert.Equal("plan.0002", Path.GetFileName(NewPath))
        Assert.Equal({"1", "5", "2", "3", "4"}, {1, 2, 3, 4, 5}.Select(Function(n) ContentOf(n)).ToArray)
    End Sub

    <Fact>
    Public Sub MovePage_ForwardKeepsGapsAndOverwritesNothing()
        Dim First As String = MakeGroup(1, 2, 4)
        PageFile.MovePage(First, 4)
        ' Page 2 moves to 1, page 3 is missing, page 4 moves to 3.
        Assert.Equal({"2", "4", "1"}, {1, 3, 4}.Select(Function(n) ContentOf(n)).ToArray)
        ' No file stays at 2 and three files remain, so no page was lost or doubled.
        Assert.False(File.Exists(PageFile.GetPath(First, 2)))
        Assert.Equal(3, Directory.GetFiles(m_Folder).Length)
    End Sub

    <Fact>
    Public Sub MovePage_RejectsPageZero()
        Dim First As String = MakeGroup(1, 2)
        ' Page 0 throws, and page 1 is left as it was.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PageFile.MovePage(First, 0))
        Assert.Equal("1", ContentOf(1))
    End Sub

    <Fact>
    Public Sub CopyPage_TakesTheFreeNumbersOnly()
        Dim First As String = MakeGroup(1, 2, 4)
        ' The copies of page 1 land on 3 and 5, the numbers not taken, while page 2 keeps its
        ' content.
        Dim Copies = PageFile.CopyPage(First, 2, 2)
        Assert.Equal({"plan.0003", "plan.0005"}, Copies.Select(Function(x) Path.GetFileName(x)).ToArray)
        Assert.Equal("2", ContentOf(2))
        Assert.Equal("1", ContentOf(5))
    End Sub

    <Fact>
    Public Sub GetPages_OrdersByNumberAndSkipsOtherFiles()
        Dim First As String = MakeGroup(10, 2, 1)
        ' Neither plan.txt, whose extension is no number, nor other.0003, of another base name,
        ' belongs to the group.
        File.WriteAllText(Path.Combine(m_Folder, "plan.txt"), "x")
        File.WriteAllText(Path.Combine(m_Folder, "other.0003"), "x")
        ' A page with letters follows its number, as in the editor's page order.
        File.WriteAllText(Path.Combine(m_Folder, "plan.0002a"), "x")
        Assert.Equal({"plan.0001", "plan.0002", "plan.0002a", "plan.0010"}, PageFile.GetPages(First).Select(Function(x) x.Name).ToArray)
    End Sub

    ''' <summary>
    ''' The number after the letter moves by Offset and keeps its digit count (007 to 005); a result
    ''' below zero, as 1 - 2, or a name without that form comes back unchanged.
    ''' </summary>
    <Theory>
    <InlineData("E12.3", 2, "E14.3")>
    <InlineData("A007.1", -2, "A005.1")>
    <InlineData("E1.0", -2, "E1.0")>
    <InlineData("Reserve", 5, "Reserve")>
    Public Sub PLCDPMover_MovesTheByteOfAPinName(Name As String, Offset As Integer, Expected As String)
        Assert.Equal(Expected, PLCDPMover.MoveName(Name, Offset))
    End Sub

End Class
