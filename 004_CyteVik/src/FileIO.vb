' Shared helpers for file, folder and process tasks: removing invalid file-name characters,
' testing whether a file can be opened exclusively, copying whole directory trees or
' pattern-filtered files, bringing a process window forward or starting the process, opening a
' folder in the shell, and reading the open command registered for a file extension. The methods
' share no state. IsAvailable, StartOrShowProcess, ShowFolder and GetRegisteredApp catch
' exceptions and turn them into False, nothing or Nothing. The copy helpers let IO exceptions
' reach the caller.
Imports System.IO
Imports System.Diagnostics
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal

Public Class FileIO

    Public Shared Function CleanFileName(fileName As String) As String
        ' Aggregate starts from the input and removes every occurrence of each invalid character
        ' in turn. On Windows, for example, "a/b?.txt" becomes "ab.txt".
        Return Path.GetInvalidFileNameChars().Aggregate(fileName, Function(current, c) current.Replace(c.ToString(), String.Empty))
    End Function

    Public Shared Function IsAvailable(FileName As String) As Boolean
        Try
            ' FileShare.None fails while any other handle is open on the file, so True means
            ' nothing else held it at that moment. The handle is closed at once, and a missing or
            ' inaccessible file gives False.
            System.IO.File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.None).Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Sub DumpFileToArray(FileName As String)
        Dim b = New Text.StringBuilder()
        Dim fileAr As Byte() = System.IO.File.ReadAllBytes(FileName)
        ' Each byte is appended as its decimal value followed by ", ", so the bytes 7 and 255
        ' produce "7, 255, ".
        For Each by In fileAr
            b.Append(by)
            b.Append(", ")
        Next
    End Sub

    ''' <summary>
    ''' Copies an existing Direcory to a new location (additionally copies its content)
    ''' </summary>
    ''' <param name="sourceDirName">Source Directory or Existing Directory</param>
    ''' <param name="destDirName">Destination Directory or new Directory</param>
    ''' <param name="copySubDirs">Indicate if SubDirectory should be also copied</param>
    Public Shared Sub DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean)

        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)

        If Not dir.Exists Then
            Throw New DirectoryNotFoundException("Source directory does not exist or could not be found: " & sourceDirName)
        End If

        ' The subdirectory list is read before the destination is created. If the destination lies
        ' inside the source, the new folder is therefore not in the list and is never copied into
        ' itself.
        Dim dirs As DirectoryInfo() = dir.GetDirectories()

        If Not Directory.Exists(destDirName) Then
            Directory.CreateDirectory(destDirName)
        End If

        Dim files As FileInfo() = dir.GetFiles()

        For Each file In files
            Dim destPath As String = Path.Combine(destDirName, file.Name)

            file.CopyTo(destPath, True)
        Next

        'Copy Subdirectory ?

        If copySubDirs Then

            For Each subdir As DirectoryInfo In dirs
                Dim destPath1 As String = Path.Combine(destDirName, subdir.Name)
                ' copySubDirs is passed down, so a True value copies the whole tree, and files at
                ' every level overwrite existing ones.
                DirectoryCopy(subdir.FullName, destPath1, copySubDirs)
            Next

        End If

    End Sub

    ''' <summary>
    ''' StartOrShowProcess 
    ''' </summary>
    ''' <param name="strProcessName">Name of Process to start or Bring to Foreground</param>
    Public Shared Sub StartOrShowProcess(ByVal strProcessName As String)

        Try

            Dim hMainWnd As IntPtr

            Dim pArray As Process() = Process.GetProcessesByName(strProcessName)

            ' For a running process, only windows for which Native.IsIconic returns True are acted
            ' on. Processes without a main window handle, and windows that are not minimized, are
            ' left unchanged.
            If pArray.Count > 0 Then
                For Each hOpen As Process In pArray
                    hMainWnd = hOpen.MainWindowHandle
                    If hMainWnd <> IntPtr.Zero Then
                        If Native.IsIconic(hMainWnd) Then
                            Native.ShowWindow(hMainWnd, 9)
                            Native.SetForegroundWindow(hMainWnd)
                        End If
                    End If
                Next

            Else
                ' Reached only when no process with that name is running. Any exception from the
                ' lookup or the start is swallowed.
                System.Diagnostics.Process.Start(strProcessName)
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Only files directly in source that match searchPattern are copied, with no recursion. With
    ''' overwrite False, an existing target file makes CopyTo throw partway through the loop.
    ''' </summary>
    Public Shared Sub CopyFiles(ByVal source As DirectoryInfo, ByVal destination As DirectoryInfo, ByVal overwrite As Boolean, ByVal searchPattern As String)
        For Each Item As FileInfo In source.GetFiles(searchPattern)
            Item.CopyTo(Path.Combine(destination.FullName, Item.Name), overwrite)
        Next
    End Sub


    Public Shared Function ShowFolder(Path As String) As Process
        If IO.Directory.Exists(Path) Then
            Try
                Dim MyProcess As New Process
                ' The "explore" verb opens the folder in the shell. The started Process is
                ' returned, and a missing folder or a failed start returns Nothing.
                MyProcess.StartInfo.Verb = "explore"
                MyProcess.StartInfo.FileName = Path
                MyProcess.Start()
                Return MyProcess
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' This is an instance member, unlike the rest of the class. The extension, lowercased, e.g.
    ''' ".TXT" to ".txt", is looked up under HKEY_CLASSES_ROOT, and its default value names the key
    ''' whose shell\open\command default value is returned.
    ''' </summary>
    Public Function GetRegisteredApp(Extension As String) As String
        Try
            ' Get Open Command from Registry
            Using extKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(Extension.ToLower(), False)
                Dim AppKeyName As String = extKey.GetValue("").ToString()

                ' Return command line of the registered application
                Using appKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(AppKeyName, False), shellKey As RegistryKey = appKey.OpenSubKey("shell"), openKey As RegistryKey = shellKey.OpenSubKey("open"), cmdKey As RegistryKey = openKey.OpenSubKey("command")
                    Return cmdKey.GetValue("").ToString()
                End Using
            End Using
        Catch ex As Exception
            ' Any missing key along the chain causes an exception that lands here. The method
            ' breaks into an attached debugger and then falls through to return Nothing.
            If Debugger.IsAttached Then Debugger.Break()
        End Try
        Return Nothing ' No registered application found

    End Function

End Class
