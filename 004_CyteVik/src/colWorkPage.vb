''' <summary>
''' The drawing pages of a project (the files of its drawing folder), listed by the test window
''' frmTest.
''' </summary>
Public Class colWorkPage
    Inherits List(Of IO.FileInfo)

    Public Sub New(Project As Project)
        Dim Folder As New IO.DirectoryInfo(Project.DrawingPath)
        If Folder.Exists Then AddRange(Folder.GetFiles.OrderBy(Function(f) f.Name))
    End Sub
End Class
