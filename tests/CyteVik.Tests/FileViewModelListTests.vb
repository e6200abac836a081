Imports System.IO
Imports CyteVik
Imports Xunit

Public Class FileViewModelListTests

    <Fact>
    Public Sub ScanPutsFilesFirstWithNegativeIdsAndMoveRenumbers()
        Dim Root = Path.Combine(Path.GetTempPath(), "shortcuts_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "sub"))
        File.WriteAllText(Path.Combine(Root, "b.txt"), "")
        File.WriteAllText(Path.Combine(Root, "a.txt"), "")
        File.WriteAllText(Path.Combine(Root, "sub", "c.txt"), "")
        Try
            Dim List As New FileViewModelList
            List.Add(New FileViewModel(5, "Kept", "x"))
            List.Scan(Root)
            ' A subfolder's files go in front of its parent's; each folder counts its own IDs from -1.
            Assert.Equal({"c.txt", "a.txt", "b.txt", "Kept"}, List.Select(Function(f) f.Name))
            Assert.Equal({-1, -2, -1, 0}, List.Select(Function(f) f.ID))

            List.Move(3, 0)
            Assert.Equal({"Kept", "c.txt", "a.txt", "b.txt"}, List.Select(Function(f) f.Name))
            Assert.Equal({0, 1, 2, 3}, List.Select(Function(f) f.ID))

            List.Scan(Path.Combine(Root, "missing"))
            Assert.Equal(4, List.Count)
        Finally
            Directory.Delete(Root, True)
        End Try
    End Sub

End Class
