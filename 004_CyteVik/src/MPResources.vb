' Locates the application's Resources folder and lists its contents: .global files in the folder
' itself, and .xaml files arranged as a tree of ResGroup nodes that mirrors the subfolder layout.
' GetXamlFiles puts the top-level XAML files in a group named Main, then recurses into each
' subfolder. It adds one group per folder even when that folder holds no XAML files. ResGroup and
' ResFile both expose Name and Children, so a tree can show folders before files. The other
' helpers hand a file to Notepad or a folder to the shell's explore verb.
Imports System.Windows
Imports System.IO
Imports Teldatra.DrawBoard

Public Class MPResources
    Public Const ResDirectory As String = "Resources"

    Public Shared Function GetResourceDirectory() As String
        ' Combined with Config.ApplicationPath, not resolved against the current directory.
        Return Path.Combine(Config.ApplicationPath, ResDirectory)
    End Function

    Public Shared Function GetResourceFiles() As List(Of ResFile)
        Dim Result As New List(Of ResFile)
        Dim Directory = GetResourceDirectory()
        If System.IO.Directory.Exists(Directory) Then
            ' Only the top level is searched; .global files in subfolders are not listed.
            For Each item In IO.Directory.GetFiles(Directory, "*.global")
                Result.Add(New ResFile(item))
            Next
        End If
        Return Result
    End Function

    Public Shared Function GetXamlFiles() As List(Of ResGroup)
        Dim Result As New List(Of ResGroup)
        Dim Directory = GetResourceDirectory()
        If System.IO.Directory.Exists(Directory) Then
            Dim MainGroup As New List(Of ResFile)
            For Each item In IO.Directory.GetFiles(Directory, "*.xaml")
                MainGroup.Add(New ResFile(item))
            Next
            ' The literal Main is stored as FileName, so its Name is also Main.
            Result.Add(New ResGroup("Main") With {.Items = MainGroup})

            For Each item In IO.Directory.GetDirectories(Directory)
                GetXamlFromCurrentDirectory(Result, item)
            Next

        End If
        Return Result
    End Function

    ''' <summary>
    ''' Adds one group for SubDirectory to Parent, then builds its child groups in a separate list
    ''' and attaches them only when there are some, so Groups stays Nothing for a leaf folder. It
    ''' returns True when child groups were found, a value the callers here ignore.
    ''' </summary>
    Private Shared Function GetXamlFromCurrentDirectory(Parent As List(Of ResGroup), SubDirectory As String) As Boolean
        If System.IO.Directory.Exists(SubDirectory) Then
            Dim MainGroup As New List(Of ResFile)
            For Each item In IO.Directory.GetFiles(SubDirectory, "*.xaml")
                MainGroup.Add(New ResFile(item))
            Next
            ' The full folder path is kept as FileName. Name strips the directory and anything
            ' after the last dot, so a folder path ending in Dialogs.old is shown as Dialogs.
            Dim root As New ResGroup(SubDirectory) With {.Items = MainGroup}
            Parent.Add(root)

            Dim Children As New List(Of ResGroup)

            For Each item In IO.Directory.GetDirectories(SubDirectory)
                GetXamlFromCurrentDirectory(Children, item)
            Next

            If Children.Any Then
                root.Groups = Children
                Return True
            End If

        End If
        Return False
    End Function

    Public Shared Sub OpenEditor(ResFile As ResFile)
        Try
            ' A missing file is ignored without notice; a launch error is reported in a message
            ' box instead of being thrown.
            If IO.File.Exists(ResFile.FileName) Then
                Dim NewProc As New Process
                With NewProc.StartInfo
                    .Verb = "open"
                    .FileName = "notepad.exe"
                    ' The path is handed to Notepad as its command-line argument.
                    .Arguments = ResFile.FileName
                End With
                NewProc.Start()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler aufgetreten!")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the started Process, or Nothing when the folder does not exist or starting the shell
    ''' throws.
    ''' </summary>
    Public Shared Function OpenPath(ByVal strPath As String) As Process
        If Directory.Exists(strPath) Then
            Try
                Dim NewProc As New Process
                With NewProc.StartInfo
                    .Verb = "explore"
                    .FileName = strPath
                End With
                NewProc.Start()
                Return NewProc
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function
End Class

Public Class ResGroup
    Public Sub New(ByVal strFile As String)
        Me.FileName = strFile
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path.GetFileNameWithoutExtension(Me.FileName)
        End Get
    End Property
    Public Property FileName As String
    Public Property Items As List(Of ResFile)
    Public Property Groups As List(Of ResGroup)

    ''' <summary>
    ''' Subgroups come before files. Items must be set before this is read, because AddRange rejects
    ''' Nothing; the builders above always set it.
    ''' </summary>
    Public ReadOnly Property Children As List(Of Object)
        Get
            Dim Result As New List(Of Object)
            If Groups IsNot Nothing Then
                Result.AddRange(Groups)
            End If
            Result.AddRange(Items)
            Return Result
        End Get
    End Property

End Class

Public Class ResFile
    Public Sub New(ByVal strFile As String)
        Me.FileName = strFile
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path.GetFileNameWithoutExtension(Me.FileName)
        End Get
    End Property
    Public Property FileName As String

    Public ReadOnly Property Children As List(Of Object)
        Get
            ' A file is a leaf: it has the same Children member as ResGroup, but Nothing here
            ' means it has no entries.
            Return Nothing
        End Get
    End Property
End Class
