Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Compression
Public Module ZipExtension
    ''' <summary>
    ''' Recursive zips a directory
    ''' </summary>
    '''<param name="zipArchive">The parent <see cref="ZipArchive"/></param >
    '''<param name="excludeFileList">List with regex of files to exclude from zipping</param>
    '''<param name="excludeDirList">List with regex of directories to exclude from zipping</param>
    '''<param name="srcDir">The directory this instance should zip</param>
    '''<param name="rootDir">Internal use only. Keeps track of the current directory while zipping</param>
    <Extension>
    Public Sub ZipDirectory(zipArchive As ZipArchive,
                            srcDir As String,
                            Optional excludeFileList As IEnumerable(Of Regex) = Nothing,
                            Optional excludeDirList As IEnumerable(Of Regex) = Nothing,
                            Optional rootDir As String = "")
        'Start Create Zip File
        If Not Directory.Exists(srcDir) Then
            ' This also fires for a subdirectory that vanishes during recursion. Entries already
            ' added stay in the archive.
            Throw New Exception("source directory for zipping doesn't exit")
        End If

        Dim sourceDirectory As New DirectoryInfo(srcDir)
        sourceDirectory.GetFiles.ToList.ForEach(
            Sub(file)
                ' Patterns are matched against the bare file name, not the path. A null list
                ' includes every file.
                If excludeFileList Is Nothing OrElse excludeFileList.Where(Function(rule) rule.IsMatch(file.Name)).Count = 0 Then
                    ' Entry names are relative to the top source directory, such as sub\a.txt.
                    ' Top-level files get just their name.
                    zipArchive.CreateEntryFromFile(file.FullName, IIf(String.IsNullOrEmpty(rootDir), file.Name, Path.Combine(rootDir, file.Name)))
                End If
            End Sub)
        sourceDirectory.GetDirectories.ToList.ForEach(
            Sub(subDirectory)
                ' An excluded directory skips its whole subtree. The same exclusion lists apply at
                ' every level.
                If excludeDirList Is Nothing OrElse excludeDirList.Where(Function(rule) rule.IsMatch(subDirectory.Name)).Count = 0 Then
                    ZipDirectory(zipArchive, subDirectory.FullName, excludeFileList, excludeDirList, IIf(String.IsNullOrEmpty(rootDir), subDirectory.Name, Path.Combine(rootDir, subDirectory.Name)))
                End If
            End Sub)
    End Sub
End Module
