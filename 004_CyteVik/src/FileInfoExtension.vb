' Extension methods that rename or copy a FileInfo within its own directory. The Overwrite
' variants first delete an existing target, but not when the target's full path equals the file's
' own path, ignoring case. That check stops renaming or saving a file under its own name from
' deleting the source.
Imports System.Runtime.CompilerServices
Imports System.IO

Public Module FileInfoExtension
    <Extension>
    Public Sub Rename(File As FileInfo, NewName As String)
        ' MoveTo throws if a file named NewName already exists there.
        File.MoveTo(Path.Combine(File.DirectoryName, NewName))
    End Sub
    <Extension>
    Public Sub RenameAndOverwrite(File As FileInfo, NewName As String)
        Dim fullFileName As String = Path.Combine(File.DirectoryName, NewName)
        If System.IO.File.Exists(fullFileName) AndAlso Not String.Equals(Path.GetFullPath(fullFileName), File.FullName, StringComparison.OrdinalIgnoreCase) Then System.IO.File.Delete(fullFileName)
        File.MoveTo(fullFileName)
    End Sub
    <Extension>
    Public Sub SaveAs(File As FileInfo, NewName As String)
        ' CopyTo without overwrite throws when the target exists.
        File.CopyTo(Path.Combine(File.DirectoryName, NewName))
    End Sub
    <Extension>
    Public Sub SaveAsAndOverwrite(File As FileInfo, NewName As String)
        Dim fullFileName As String = Path.Combine(File.DirectoryName, NewName)
        If System.IO.File.Exists(fullFileName) AndAlso Not String.Equals(Path.GetFullPath(fullFileName), File.FullName, StringComparison.OrdinalIgnoreCase) Then System.IO.File.Delete(fullFileName)
        File.CopyTo(fullFileName)
    End Sub
End Module
