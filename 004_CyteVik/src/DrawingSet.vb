Imports Teldatra.CadLib

''' <summary>
''' The pages of some file groups of a project's drawing ("Plan.*", the cabinet file ...), taken
''' together so that a change that spans pages, such as a PLC main part's new id, is made on all
''' of them and saved at once.
''' </summary>
Public Class DrawingSet
    Private m_Pages As New List(Of PageFile)
    Private m_Changed As New HashSet(Of PageFile)

    ''' <summary>
    ''' The pages of the file groups ("Plan" or "Plan.*"), each group once.
    ''' </summary>
    Public Shared Function Create(Prj As Project, FileGroups As String()) As DrawingSet
        Dim Result As New DrawingSet
        For Each Group In FileGroups.Where(Function(x) Not String.IsNullOrEmpty(x)).Distinct(StringComparer.OrdinalIgnoreCase)
            Result.m_Pages.AddRange(CadAutomatics.Parse(Prj, Group))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Gives every part whose full id (with the AOK ranges of its page) is OldId the id NewId: the
    ''' main part and its sub-parts, which share one id. Each part's text keeps only what differs
    ''' from the area and location of its position.
    ''' </summary>
    Public Sub RenameMainPart(OldId As IdData, NewId As IdData)
        For Each File In m_Pages
            Dim Ranges As List(Of AOKRange) = File.Page.GetAOKRanges
            For Each Part In File.Page.Children.OfType(Of WSPart).Where(Function(x) x.Id.FullId(Ranges) = OldId).ToList
                Part.Id.SetIdByPosition(NewId, New IdData(Part.Position, Ranges))
                m_Changed.Add(File)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the changed pages back to their files.
    ''' </summary>
    Public Sub Save()
        For Each File In m_Changed
            File.Page.Save(File.Path)
        Next
        m_Changed.Clear()
    End Sub
End Class
