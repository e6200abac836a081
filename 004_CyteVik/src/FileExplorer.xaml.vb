Imports Teldatra.CadLib
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The page files of one file group of a project (or a given list of pages): open, create, move,
''' copy, delete, mark, print them. The editor that opened it keeps it in step with its page.
''' </summary>
Public Class FileExplorer

    Private m_Project As Project
    Private m_FileGroup As String
    Private m_List As List(Of PageFile)
    Private m_Files As New ObservableCollection(Of PageFile)

    ''' <summary>
    ''' Raised when pages were moved, created or deleted, so an editor can reload.
    ''' </summary>
    Public Event FileExplorerPropertyChanged As PropertyChangedEventHandler

    Public Sub New(Project As Project, FileGroup As String, File As String)
        InitializeComponent()
        m_Project = Project
        m_FileGroup = FileGroup
        Title = "Zeichnungsdateien - " & Project.Name & " " & FileGroup
        AddBindings()
        lstFiles.ItemsSource = m_Files
        Refresh()
        SelectFile(File)
    End Sub

    ''' <summary>
    ''' Shows only the given pages.
    ''' </summary>
    Public Sub New(Project As Project, FileGroup As String, List As List(Of PageFile))
        InitializeComponent()
        m_Project = Project
        m_FileGroup = FileGroup
        m_List = List
        Title = "Zeichnungsdateien - " & Project.Name & " (" & List.Count & ")"
        AddBindings()
        lstFiles.ItemsSource = m_Files
        Refresh()
    End Sub

    Private ReadOnly Property GroupFile As String
        Get
            Return IO.Path.Combine(m_Project.DrawingPath, m_FileGroup & ".0000")
        End Get
    End Property

    ''' <summary>
    ''' The pages marked in the list, in the order of their numbers.
    ''' </summary>
    Public ReadOnly Property MarkedFiles As List(Of PageFile)
        Get
            Return m_Files.Where(Function(x) x.IsMarked).OrderBy(Function(x) x.Id.GetPageNumber).ToList
        End Get
    End Property

    Private ReadOnly Property SelectedFiles As List(Of PageFile)
        Get
            Return lstFiles.SelectedItems.OfType(Of PageFile).OrderBy(Function(x) x.Id.GetPageNumber).ToList
        End Get
    End Property

    Private Sub Refresh()
        Dim Marked = m_Files.Where(Function(x) x.IsMarked).Select(Function(x) x.Name).ToList
        Dim Files As List(Of PageFile)
        If m_List IsNot Nothing Then
            Files = m_List.Where(Function(x) IO.File.Exists(x.Path)).Select(Function(x) New PageFile(x.Path)).ToList
        Else
            Files = PageFile.GetPages(GroupFile)
        End If
        m_Files.Clear()
        For Each File In Files
            File.IsMarked = Marked.Contains(File.Name)
            m_Files.Add(File)
        Next
    End Sub

    ''' <summary>
    ''' Selects the page of that file name alone.
    ''' </summary>
    Public Sub SelectFile(File As String)
        lstFiles.SelectedItems.Clear()
        AddSelection(File)
    End Sub

    ''' <summary>
    ''' Adds the page of that file name to the selection.
    ''' </summary>
    Public Sub AddSelection(File As String)
        If File Is Nothing Then Exit Sub
        Dim Item = m_Files.FirstOrDefault(Function(x) String.Equals(x.Name, File, StringComparison.OrdinalIgnoreCase))
        If Item IsNot Nothing Then
            lstFiles.SelectedItems.Add(Item)
            lstFiles.ScrollIntoView(Item)
        End If
    End Sub

    ''' <summary>
    ''' Reads the folder again and selects the editor's page.
    ''' </summary>
    Public Sub UpdateFileExplorer(File As String)
        Refresh()
        SelectFile(File)
    End Sub

    Private Sub OnChanged()
        Refresh()
        RaiseEvent FileExplorerPropertyChanged(Me, New PropertyChangedEventArgs("Files"))
    End Sub

    Private Sub AddBindings()
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Open, AddressOf Open_Executed, AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Create, AddressOf Create_Executed))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.MoveBack, Sub(s, e) MoveSelected(-1), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.MoveForward, Sub(s, e) MoveSelected(1), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.MoveTo, AddressOf MoveTo_Executed, AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.CopyTo, Sub(s, e) CopySelected(False, False), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.CopyToMultiple, Sub(s, e) CopySelected(True, False), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.CopyToRange, Sub(s, e) CopySelected(False, True), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Delete, AddressOf Delete_Executed, AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Mark, Sub(s, e) SelectedFiles.ForEach(Sub(x) x.IsMarked = True), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.UnMark, Sub(s, e) SelectedFiles.ForEach(Sub(x) x.IsMarked = False), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Print, Sub(s, e) PrintSelected(False), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Pdf, Sub(s, e) PrintSelected(True), AddressOf HasSelection))
        CommandBindings.Add(New CommandBinding(FileExplorerCommands.Refresh, Sub(s, e) Refresh()))
        AddHandler lstFiles.MouseDoubleClick, Sub(s, e) FileExplorerCommands.Open.Execute(Nothing, lstFiles)
    End Sub

    Private Sub HasSelection(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = lstFiles.SelectedItems.Count > 0
    End Sub

    ''' <summary>
    ''' The last active editor of this project goes to the page; without one a new editor opens.
    ''' </summary>
    Private Sub Open_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim File As PageFile = SelectedFiles.First
        Dim Group As String = IO.Path.GetFileNameWithoutExtension(File.Path)
        Dim Editor As CadEditor = CadEditor.GetLastActiveWindow
        If Editor IsNot Nothing AndAlso Editor.CurrentProject IsNot Nothing AndAlso Editor.CurrentProject.ID = m_Project.ID AndAlso
           Editor.Page IsNot Nothing AndAlso String.Equals(IO.Path.GetFileNameWithoutExtension(Editor.Page.Name), Group, StringComparison.OrdinalIgnoreCase) Then
            If Editor.TrySave() Then Editor.GotoPage(File.Id)
            Editor.Activate()
        Else
            Dim NewEditor As New CadEditor(m_Project, Group, File.Id)
            NewEditor.Show()
        End If
    End Sub

    ''' <summary>
    ''' An empty page of the selected page's format at the first free number after it, or at the
    ''' first free number of the group.
    ''' </summary>
    Private Sub Create_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim Template As PageFile = SelectedFiles.LastOrDefault
            Dim Start As Integer = If(Template Is Nothing, 1, Template.Id.GetPageNumber + 1)
            Dim Path As String = PageFile.GetPath(If(Template Is Nothing, GroupFile, Template.Path), Start)
            While IO.File.Exists(Path)
                Start += 1
                Path = PageFile.GetPath(Path, Start)
            End While
            Dim Page As WSPage = If(Template Is Nothing, WSPage.CreateNew, WSPage.CreateNew(Template.Page))
            Page.Save(Path)
            OnChanged()
            SelectFile(IO.Path.GetFileName(Path))
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Seite konnte nicht erzeugt werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected pages one place back or forward, past the neighbour page.
    ''' </summary>
    Private Sub MoveSelected(Offset As Integer)
        Try
            Dim Files = SelectedFiles
            If Offset > 0 Then Files.Reverse()
            Dim Moved As New List(Of String)
            For Each File In Files
                Dim Target As Integer = File.Id.GetPageNumber + Offset
                If Target < 1 Then Exit For
                Moved.Add(IO.Path.GetFileName(PageFile.MovePage(File.Path, Target)))
            Next
            OnChanged()
            lstFiles.SelectedItems.Clear()
            Moved.ForEach(AddressOf AddSelection)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Seite konnte nicht verschoben werden.")
        End Try
    End Sub

    Private Sub MoveTo_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim File As PageFile = SelectedFiles.First
        Dim Target As Integer
        If New UserInput(Me).ShowDialog("Verschieben nach", "Neue Seitennummer:", File.Id.GetPageNumber, Target, UserInput.UserInputOptions.NumericOnly).GetValueOrDefault Then
            Try
                Dim NewPath As String = PageFile.MovePage(File.Path, Target)
                OnChanged()
                SelectFile(IO.Path.GetFileName(NewPath))
            Catch ex As Exception
                ErrorMsg.Show(ex, "Die Seite konnte nicht verschoben werden.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected pages to the first free numbers from a given number on: once each, a
    ''' given number of times each (Multiple), or into the numbers of a range "von-bis" (Range).
    ''' </summary>
    Private Sub CopySelected(Multiple As Boolean, Range As Boolean)
        Dim Files = SelectedFiles
        Dim Start As Integer
        Dim Count As Integer = 1
        Dim Input As New UserInput(Me)
        If Range Then
            Dim Text As String = Nothing
            If Not Input.ShowDialog("In Bereich kopieren", "Seitenbereich (von-bis):", String.Empty, Text, UserInput.UserInputOptions.Default).GetValueOrDefault Then Exit Sub
            Dim Parts = Text.Split("-"c)
            Dim Last As Integer
            If Parts.Length <> 2 OrElse Not Integer.TryParse(Parts(0), Start) OrElse Not Integer.TryParse(Parts(1), Last) OrElse Last < Start Then
                ErrorMsg.Show(New FormatException(Text), "Bitte den Bereich als von-bis angeben, z. B. 10-15.")
                Exit Sub
            End If
            Count = Last - Start + 1
        Else
            If Not Input.ShowDialog("Kopieren nach", "Erste freie Seitennummer ab:", Files.Last.Id.GetPageNumber + 1, Start, UserInput.UserInputOptions.NumericOnly).GetValueOrDefault Then Exit Sub
            If Multiple AndAlso Not New UserInput(Me).ShowDialog("Mehrfach Kopieren", "Anzahl der Kopien:", 2, Count, UserInput.UserInputOptions.NumericOnly).GetValueOrDefault Then Exit Sub
        End If
        Try
            For Each File In Files
                Dim Copies = PageFile.CopyPage(File.Path, Start, Count)
                If Copies.Any Then Start = New PageUri(IO.Path.GetExtension(Copies.Last)).GetPageNumber + 1
            Next
            OnChanged()
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Seite konnte nicht kopiert werden.")
        End Try
    End Sub

    Private Sub Delete_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Files = SelectedFiles
        If New MessageBox(Me).ShowDialog("Seiten löschen", Files.Count & " Seite(n) löschen?", MessageBox.MessageBoxOptions.HasYes Or MessageBox.MessageBoxOptions.HasNo) = MessageBox.MessageBoxResult.Yes Then
            Try
                Files.ForEach(Sub(x) m_Project.DrawingSource.Delete(x.Path))
            Catch ex As Exception
                ErrorMsg.Show(ex, "Die Seite konnte nicht gelöscht werden.")
            End Try
            OnChanged()
        End If
    End Sub

    ''' <summary>
    ''' The marked pages, or the selection when none is marked. For a Pdf the printer is chosen,
    ''' e.g. a printer that writes Pdf files.
    ''' </summary>
    Private Sub PrintSelected(ChoosePrinter As Boolean)
        Dim Files = m_Files.Where(Function(x) x.IsMarked).ToList
        If Files.Count = 0 Then Files = SelectedFiles
        Dim Printer As New WSPrinter
        If ChoosePrinter AndAlso Not Printer.ChoosePrinter() Then Exit Sub
        Printer.Print(m_Project, Files)
    End Sub

End Class
