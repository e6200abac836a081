Imports System.IO
Imports Xunit

' Renaming and saving a file under a name in its own folder (FileInfoExtension).
Public Class FileInfoExtensionTests
    <Fact>
    Public Sub RenamingAFileToItsOwnNameKeepsIt()
        Dim Dir = Path.Combine(Path.GetTempPath(), "fileinfo_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Dim Name = Path.Combine(Dir, "Plan.0001")
        File.WriteAllText(Name, "Seite 1")

        Dim Info As New FileInfo(Name)
        Info.RenameAndOverwrite("Plan.0001")

        Assert.Equal("Seite 1", File.ReadAllText(Name))
        Directory.Delete(Dir, True)
    End Sub
End Class
