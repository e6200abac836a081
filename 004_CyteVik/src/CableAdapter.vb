Imports Teldatra.CadLib

''' <summary>
''' The cable list of a project. It is kept in the project folder (intern\Kabel.xml); derived
''' adapters import it from a file.
''' </summary>
Public MustInherit Class CableAdapter
    Inherits List(Of Cable)

    Protected m_Filter As String = Nothing
    ''' <summary>
    ''' The project last loaded or saved, whose drawings ConnectArticles reads.
    ''' </summary>
    Private m_Project As Project

    Public Function GetOpenFileDialog() As Microsoft.Win32.OpenFileDialog
        If m_Filter Is Nothing Then Return Nothing
        Return New Microsoft.Win32.OpenFileDialog With {.Filter = m_Filter}
    End Function

    Public MustOverride Sub Load(strFile As String)

    Public Shared Function GetDataBaseFile(Prj As Project) As String
        Return IO.Path.Combine(Prj.ProjectPath, "intern\Kabel.xml")
    End Function

    Public Sub LoadFromDataBase(Prj As Project)
        m_Project = Prj
        Clear()
        Dim File = GetDataBaseFile(Prj)
        If IO.File.Exists(File) Then AddRange(IO.File.ReadAllText(File).Deserialize(Of List(Of Cable))())
    End Sub

    Public Sub SaveToDataBase(Prj As Project)
        m_Project = Prj
        Dim File = GetDataBaseFile(Prj)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(File))
        IO.File.WriteAllText(File, New List(Of Cable)(Me).Serialize())
    End Sub

    ''' <summary>
    ''' Stores the list with the changed cable.
    ''' </summary>
    Public Sub UpdateDataBase(Prj As Project, Cable As Cable)
        If Contains(Cable) Then SaveToDataBase(Prj)
    End Sub

    ''' <summary>
    ''' Marks the cables that stand as parts on the project's drawings as drawn.
    ''' </summary>
    Public Sub ConnectArticles()
        If m_Project Is Nothing OrElse Not IO.Directory.Exists(m_Project.DrawingPath) Then Return
        Dim Ids As New HashSet(Of String)
        ' Page by page within each file group: one enumerator over all groups ("*") keys pages by
        ' their number alone, so two groups with a page .001 collide.
        For Each Parts In CadAutomatics.Parse(m_Project, {Config.CadDefaultCabinetFile, Config.CadDefaultFile})
            Ids.UnionWith(Parts.Select(Function(x) x.Id.Value))
        Next
        For Each Cable In Me
            If Ids.Contains(Cable.Id) Then Cable.Drawn = True
        Next
    End Sub

End Class
