Imports System.IO

''' <summary>
''' A project, known by its number. Its drawing pages lie in a folder "&lt;ID&gt; - &lt;name&gt;"
''' below the drawings root &lt;program&gt;\..\Drawings, as ProjectCreator makes them. Its
''' documents (workbook in "intern", mails) lie in the folder of the same number below
''' Config.ProjectMainDir, and its metalwork in the one below Config.MetalworkingMainDir.
''' </summary>
Partial Public Class Project

    <Flags>
    Public Enum ProjectState
        None = 0
        Kommissioniert = 1
        Bestellung = 2
        Baubereit = 4
    End Enum

    Private m_ID As Integer
    Private m_Name As String
    Private m_DrawingPath As String
    Private m_CurrentFile As FileInfo

    Public Sub New(ID As Integer)
        m_ID = ID
        Refresh()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return m_ID
        End Get
    End Property

    ''' <summary>
    ''' The drawing folder's name after "&lt;ID&gt; - ", or the number when there is no such folder.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public Property State As ProjectState

    ''' <summary>
    ''' The drawing folder or drawing PDF. Without either it is the path the folder would have,
    ''' which does not exist.
    ''' </summary>
    Public ReadOnly Property DrawingPath As String
        Get
            Return m_DrawingPath
        End Get
    End Property

    ''' <summary>
    ''' The page saved last among the pages matching Config.CadDefaultFile, or Nothing when the
    ''' folder has none; in a drawing PDF, that page group.
    ''' </summary>
    Public ReadOnly Property CurrentFile As FileInfo
        Get
            Return m_CurrentFile
        End Get
    End Property

    Public ReadOnly Property ProjectPath As String
        Get
            Return GetProjectPath(m_ID)
        End Get
    End Property

    ''' <summary>
    ''' The parts database that the viewer program writes into the drawing folder.
    ''' </summary>
    Public ReadOnly Property MaterialDataBase As String
        Get
            Return Path.Combine(m_DrawingPath, Config.MatDB)
        End Get
    End Property

    Public Shared ReadOnly Property DrawingsRoot As String
        Get
            Return Path.GetFullPath(Path.Combine(Config.ApplicationPath, "..", "Drawings"))
        End Get
    End Property

    ''' <summary>
    ''' Finds the drawing folder, the name and the last saved page again, so folders and pages made
    ''' since are seen.
    ''' </summary>
    Public Sub Refresh()
        Dim Folder As DirectoryInfo = FindFolder(DrawingsRoot, m_ID)
        m_CurrentFile = Nothing
        If Folder Is Nothing Then
            m_DrawingPath = Path.Combine(DrawingsRoot, m_ID.ToString)
            m_Name = m_ID.ToString
            ' A drawing kept as "<ID> - <name>.pdf" (its pages in the zip the PDF embeds) is read
            ' through PdfFileSource (DrawingSource); the editor opens the group of
            ' Config.CadDefaultFile at its first page.
            Dim Pdf As FileInfo = If(Directory.Exists(DrawingsRoot), New DirectoryInfo(DrawingsRoot).GetFiles(m_ID & " - *.pdf").FirstOrDefault, Nothing)
            If Pdf IsNot Nothing Then
                m_DrawingPath = Pdf.FullName
                m_Name = Path.GetFileNameWithoutExtension(Pdf.Name).Substring(m_ID.ToString.Length + 3)
                m_CurrentFile = New FileInfo(Path.Combine(m_DrawingPath, Path.GetFileNameWithoutExtension(Config.CadDefaultFile)))
            End If
        Else
            m_DrawingPath = Folder.FullName
            ' "12345 - Halle 2 - Umbau" gives "Halle 2 - Umbau".
            m_Name = Folder.Name.Substring(m_ID.ToString.Length).TrimStart(" "c, "-"c)
            If m_Name.Length = 0 Then m_Name = m_ID.ToString
            m_CurrentFile = Folder.GetFiles(Config.CadDefaultFile).OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault
        End If
    End Sub

    ''' <summary>
    ''' Who ordered the project: the sender of the earliest mail kept in the project folder, or ""
    ''' without one.
    ''' </summary>
    Public ReadOnly Property Orderer As String
        Get
            Dim Messages = GetMsgList()
            Try
                Dim First = Messages.Where(Function(m) m.Sender IsNot Nothing).OrderBy(Function(m) m.SentOn).FirstOrDefault
                If First Is Nothing Then Return ""
                Return First.Sender.DisplayName & " " & First.Sender.Email
            Finally
                ' Each message holds its file open until it is disposed.
                For Each Message In Messages
                    Message.Dispose()
                Next
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Every mail (.msg) kept in the project folder and its subfolders.
    ''' </summary>
    Public Function GetMsgList() As List(Of MsgReader.Outlook.Storage.Message)
        Dim Result As New List(Of MsgReader.Outlook.Storage.Message)
        If Directory.Exists(ProjectPath) Then
            For Each File In Directory.GetFiles(ProjectPath, "*.msg", SearchOption.AllDirectories)
                Result.Add(New MsgReader.Outlook.Storage.Message(File))
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' The folder of this number below Config.ProjectMainDir, or the path it would have.
    ''' </summary>
    Public Shared Function GetProjectPath(Id As Integer) As String
        Dim Folder As DirectoryInfo = FindFolder(Config.ProjectMainDir, Id)
        If Folder Is Nothing Then Return Path.Combine(Config.ProjectMainDir, Id.ToString)
        Return Folder.FullName
    End Function

    Public Shared Function HasMetalworking(Id As Integer) As Boolean
        Return FindFolder(Config.MetalworkingMainDir, Id) IsNot Nothing
    End Function

    ''' <summary>
    ''' All projects that have a drawing folder or drawing PDF, in the order of their numbers.
    ''' </summary>
    Public Shared Function GetProjects() As List(Of Project)
        Dim Result As New List(Of Project)
        Dim Root As New DirectoryInfo(DrawingsRoot)
        If Root.Exists Then
            For Each Folder In Root.GetDirectories.Cast(Of FileSystemInfo).Concat(Root.GetFiles("* - *.pdf"))
                Dim Number As String = New String(Folder.Name.TakeWhile(Function(c) Char.IsDigit(c)).ToArray)
                Dim Id As Integer
                If Integer.TryParse(Number, Id) AndAlso Not Result.Any(Function(p) p.ID = Id) Then Result.Add(New Project(Id))
            Next
        End If
        Return Result.OrderBy(Function(p) p.ID).ToList
    End Function

    ''' <summary>
    ''' The first folder below Root named by the number alone or by the number, a space and more
    ''' ("12345 - Halle 2"). Nothing when there is none or Root cannot be read.
    ''' </summary>
    Private Shared Function FindFolder(Root As String, Id As Integer) As DirectoryInfo
        Try
            Dim Dir As New DirectoryInfo(Root)
            If Not Dir.Exists Then Return Nothing
            Dim Key As String = Id.ToString
            Return Dir.GetDirectories.FirstOrDefault(Function(d) d.Name = Key OrElse d.Name.StartsWith(Key & " "))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
