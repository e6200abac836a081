Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' One page file of a project: its path, its name ("plan.0012") and, once read, the page itself.
''' </summary>
Public Class PageFile
    Implements ComponentModel.INotifyPropertyChanged

    Private m_Page As WSPage
    Private m_IsMarked As Boolean

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New(Path As String)
        Me.Path = Path
    End Sub

    Public Sub New(Path As String, Page As WSPage)
        Me.Path = Path
        m_Page = Page
    End Sub

    Public ReadOnly Property Path As String

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(Path)
        End Get
    End Property

    ''' <summary>
    ''' The page address taken from the file extension (".0012" is page 12).
    ''' </summary>
    Public ReadOnly Property Id As PageUri
        Get
            Return New PageUri(IO.Path.GetExtension(Path))
        End Get
    End Property

    ''' <summary>
    ''' The page, read from the file the first time it is asked for.
    ''' </summary>
    Public ReadOnly Property Page As WSPage
        Get
            If m_Page Is Nothing Then m_Page = WSPage.Open(Path)
            Return m_Page
        End Get
    End Property

    ''' <summary>
    ''' Marked pages are taken together by the explorer's commands and the editor's AddMarkedPages.
    ''' </summary>
    Public Property IsMarked As Boolean
        Get
            Return m_IsMarked
        End Get
        Set(value As Boolean)
            m_IsMarked = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsMarked"))
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function
    ''' <summary>
    ''' The path of page number Number in the file group of File: group "plan", 12 gives
    ''' "plan.0012" in the same folder.
    ''' </summary>
    Public Shared Function GetPath(File As String, Number As Integer) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(File), IO.Path.GetFileNameWithoutExtension(File) & "." & Number.ToString.PadLeft(4, "0"c))
    End Function

    ''' <summary>
    ''' Gives the page in File the number Target. The pages between move one place towards the old
    ''' place, so no page is overwritten: moving page 5 to 2 makes pages 2, 3, 4 into 3, 4, 5.
    ''' Missing numbers stay gaps. Returns the new path.
    ''' </summary>
    Public Shared Function MovePage(File As String, Target As Integer) As String
        If Target < 1 OrElse Target > 9999 Then Throw New ArgumentOutOfRangeException(NameOf(Target), "Die Seitennummer muss zwischen 1 und 9999 liegen.")
        Dim Source As Integer = GetPageNumber(File)
        If Source = Target Then Return File
        Dim Temp As String = File & ".tmp"
        IO.File.Move(File, Temp)
        Dim Direction As Integer = If(Target < Source, -1, 1)
        ' Moving down shifts Target..Source-1 up by one, starting next to the free place.
        For n As Integer = Source + Direction To Target Step Direction
            Dim PagePath As String = GetPath(File, n)
            If IO.File.Exists(PagePath) Then IO.File.Move(PagePath, GetPath(File, n - Direction))
        Next
        Dim NewPath As String = GetPath(File, Target)
        IO.File.Move(Temp, NewPath)
        Return NewPath
    End Function

    ''' <summary>
    ''' The page number in the extension of File: ".0012" and ".0012ab" give 12, no number gives 0.
    ''' </summary>
    Public Shared Function GetPageNumber(File As String) As Integer
        Dim Digits As String = New String(IO.Path.GetExtension(File).Skip(1).TakeWhile(Function(c) c >= "0"c AndAlso c <= "9"c).ToArray)
        Return If(Digits.Length = 0, 0, Integer.Parse(Digits))
    End Function

    ''' <summary>
    ''' Copies the page in File to the first free numbers after Start, Count times; returns the
    ''' new paths.
    ''' </summary>
    Public Shared Function CopyPage(File As String, Start As Integer, Count As Integer) As List(Of String)
        Dim Result As New List(Of String)
        Dim n As Integer = Start
        While Result.Count < Count
            If n > 9999 Then Throw New InvalidOperationException("Es gibt keine freie Seitennummer mehr.")
            Dim PagePath As String = GetPath(File, n)
            If Not IO.File.Exists(PagePath) Then
                IO.File.Copy(File, PagePath)
                Result.Add(PagePath)
            End If
            n += 1
        End While
        Return Result
    End Function

    ''' <summary>
    ''' The pages of the file group of File in the order of their numbers.
    ''' </summary>
    Public Shared Function GetPages(File As String) As List(Of PageFile)
        Dim Folder As String = IO.Path.GetDirectoryName(File)
        If Not IO.Directory.Exists(Folder) Then Return New List(Of PageFile)
        Return (From f In IO.Directory.GetFiles(Folder, IO.Path.GetFileNameWithoutExtension(File) & ".*")
                Let Ext = IO.Path.GetExtension(f)
                Where Ext.Length > 3 AndAlso Char.IsDigit(Ext(1)) AndAlso Char.IsDigit(Ext(2)) AndAlso Char.IsDigit(Ext(3))
                Order By Ext.PadLeft(5, "."c)
                Select New PageFile(f)).ToList
    End Function
End Class
