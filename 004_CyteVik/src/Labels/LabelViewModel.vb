' Loads the files of the project's drawing folder, sorted by path, and the XML label templates at
' construction, then offers a preview and a DXF export of the chosen template over the files
' marked Include. GeneratePreview and SaveToDxf each build a generator from CurrentConfiguration
' and give it the page texts through LoadTexts before asking for output. GeneratePreview
' recomputes the preview bounds and announces them through PropertyChanged. SaveToDxf drives
' Progress and clears NotInProgress for its run, and with CreatePDF hands the saved strip pages to
' PrintStrips at the end. LabelFile and LabelProgress are the row and progress objects the view
' binds to.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Teldatra.CadLib

Namespace Labels
    ''' <summary>
    ''' The label creator: the page files of the project to take texts from, the label templates of
    ''' the templates folder, a preview of the chosen template and the DXF output.
    ''' </summary>
    Public Class LabelViewModel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private m_Project As Project
        Private m_CurrentConfiguration As LabelConfig
        Private m_Configuration As Object
        ''' <summary>
        ''' The bounds start at 1, the same floor GeneratePreview resets them to, so a bound is
        ''' never below 1.
        ''' </summary>
        Private m_ConfigWidth As Double = 1
        Private m_ConfigHeight As Double = 1
        Private m_NotInProgress As Boolean = True

        Public Shared Function GetTemplateDirectory() As String
            Return IO.Path.Combine(Config.ApplicationPath, "Labels")
        End Function

        Public Sub New(editor As CadEditor)
            If editor IsNot Nothing Then m_Project = editor.CurrentProject
            ' Without an editor, a project or an existing drawing folder, Files stays empty.
            If m_Project IsNot Nothing AndAlso IO.Directory.Exists(m_Project.DrawingPath) Then
                For Each f In IO.Directory.GetFiles(m_Project.DrawingPath).OrderBy(Function(x) x)
                    Files.Add(New LabelFile With {.File = New IO.FileInfo(f)})
                Next
            End If
            Dim Dir = GetTemplateDirectory()
            If IO.Directory.Exists(Dir) Then
                For Each f In IO.Directory.GetFiles(Dir, "*.xml")
                    Using st = IO.File.OpenRead(f)
                        ' Only files that load as a LabelConfig become templates; other XML files
                        ' in the folder are skipped.
                        Dim c = TryCast(SerializerExtension.Load(GetType(LabelConfig).FullName, st), LabelConfig)
                        If c IsNot Nothing Then
                            ' A template without a name takes its file name, e.g. "Cable.xml"
                            ' becomes "Cable"; SaveToDxf also uses this name for the strip pages.
                            If c.Name Is Nothing Then c.Name = IO.Path.GetFileNameWithoutExtension(f)
                            Configurations.Add(c)
                        End If
                    End Using
                Next
            End If
            OpenTemplate = New OpenTemplateCommand
        End Sub

        Public ReadOnly Property Files As New ObservableCollection(Of LabelFile)
        Public ReadOnly Property Configurations As New ObservableCollection(Of LabelConfig)
        Public ReadOnly Property Progress As New LabelProgress
        Public Property CreatePDF As Boolean
        Public Property MergePDF As Boolean
        Public ReadOnly Property OpenTemplate As ICommand

        Public Property CurrentConfiguration As LabelConfig
            Get
                Return m_CurrentConfiguration
            End Get
            Set(value As LabelConfig)
                ' Setting the template does not rebuild the preview; GeneratePreview has to be
                ' called for that.
                m_CurrentConfiguration = value
                OnPropertyChanged("CurrentConfiguration")
            End Set
        End Property

        ''' <summary>
        ''' The preview of the current template on the texts of the included files.
        ''' </summary>
        Public ReadOnly Property Configuration As Object
            Get
                Return m_Configuration
            End Get
        End Property
        Public ReadOnly Property ConfigWidth As Double
            Get
                Return m_ConfigWidth
            End Get
        End Property
        Public ReadOnly Property ConfigHeight As Double
            Get
                Return m_ConfigHeight
            End Get
        End Property

        Public Property NotInProgress As Boolean
            Get
                Return m_NotInProgress
            End Get
            Set(value As Boolean)
                m_NotInProgress = value
                OnPropertyChanged("NotInProgress")
            End Set
        End Property

        Private Sub OnPropertyChanged(Name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        End Sub

        ''' <summary>
        ''' The objects of the included page files.
        ''' </summary>
        Private Function GetSource() As List(Of WSDataObject.ISelectable)
            Dim Result As New List(Of WSDataObject.ISelectable)
            For Each f In Files.Where(Function(x) x.Include)
                Dim Page = WSPage.Open(f.File.FullName, False)
                ' Pages that open as Nothing add no objects.
                If Page IsNot Nothing Then Result.AddRange(Page.GetSelectionSource)
            Next
            Return Result
        End Function

        Public Sub GeneratePreview()
            ' Cleared first, so that without a template the preview becomes Nothing and the change
            ' is still announced below.
            m_Configuration = Nothing
            If m_CurrentConfiguration IsNot Nothing Then
                Dim Generator = GeneratorBase.Create(m_CurrentConfiguration, Nothing)
                Generator.LoadTexts(GetSource(), m_Project)
                Dim Preview As New Canvas
                Dim Elements = Generator.CreatePreview().Render()
                ' Reset before the loop; the bounds become the largest right and bottom edges of
                ' the elements, with a NaN size counted as 0. Example: an element at Margin.Left
                ' 40 with Width 60 gives 100, and one at Left 120 with NaN width then raises the
                ' width to 120.
                m_ConfigWidth = 1 : m_ConfigHeight = 1
                For Each el In Elements
                    Preview.Children.Add(el)
                    m_ConfigWidth = Math.Max(m_ConfigWidth, el.Margin.Left + If(Double.IsNaN(el.Width), 0, el.Width))
                    m_ConfigHeight = Math.Max(m_ConfigHeight, el.Margin.Top + If(Double.IsNaN(el.Height), 0, el.Height))
                Next
                m_Configuration = Preview
            End If
            OnPropertyChanged("Configuration")
            OnPropertyChanged("ConfigWidth")
            OnPropertyChanged("ConfigHeight")
        End Sub

        ''' <summary>
        ''' Writes the DXF strips of the current template, one set per included file, into the
        ''' folder OutputPath. Returns the number of files written. With CreatePDF the strips of each
        ''' file are also kept as a page there ("&lt;template&gt;.0001", ...) and printed (PrintStrips).
        ''' </summary>
        Public Function SaveToDxf(OutputPath As String) As Integer
            ' Without a template it returns 0 and leaves the folder, Progress and NotInProgress
            ' untouched.
            If m_CurrentConfiguration Is Nothing Then Return 0
            ' Cleared for the whole run; the Finally block sets it back even when a step throws.
            NotInProgress = False
            Try
                IO.Directory.CreateDirectory(OutputPath)
                Dim Included = Files.Where(Function(x) x.Include).ToList
                Progress.Max = Included.Count
                Progress.Value = 0
                ' Id is the next number handed to the generator, and SaveToDxf returns the next
                ' free one, so Id - 1 is the count. Example: if the first file writes 3 and the
                ' second 2, Id goes 1, 4, 6 and the function returns 5.
                Dim Id As Integer = 1
                Dim Generator = GeneratorBase.Create(m_CurrentConfiguration, OutputPath)
                Dim StripPages As New List(Of PageFile)
                For Each f In Included
                    Dim Page = WSPage.Open(f.File.FullName, False)
                    Generator.LoadTexts(Page.GetSelectionSource, m_Project)
                    Id = Generator.SaveToDxf(Id)
                    If CreatePDF Then
                        ' Read again, as laying out the strips scales the labels in place (ScaleToFit).
                        Generator.LoadTexts(Page.GetSelectionSource, m_Project)
                        ' The number is taken before the Add, so pages run from 1, e.g.
                        ' "Cable.0001", "Cable.0002" in OutputPath.
                        StripPages.Add(New PageFile(IO.Path.Combine(OutputPath, String.Format("{0}.{1:0000}", m_CurrentConfiguration.Name, StripPages.Count + 1))))
                        Generator.CreatePreview().Save(StripPages.Last.Path)
                    End If
                    Progress.Value += 1
                Next
                ' Printing starts only after every included file has been written.
                If CreatePDF Then PrintStrips(StripPages)
                Return Id - 1
            Finally
                NotInProgress = True
            End Try
        End Function

        ''' <summary>
        ''' Prints the strips' pages through the editor's print path on a printer the user picks
        ''' (e.g. one that writes Pdf files): one job with MergePDF, else one job per file.
        ''' </summary>
        Private Sub PrintStrips(StripPages As List(Of PageFile))
            If MergePDF Then
                ' With MergePDF one printer choice covers all pages; cancelling it prints nothing.
                Dim Printer As New WSPrinter
                If Printer.ChoosePrinter() Then Printer.Print(m_Project, StripPages)
            Else
                ' A printer sends all it has collected as one job, so each file takes its own.
                For Each StripPage In StripPages
                    Dim Printer As New WSPrinter
                    ' Cancelling the choice for one page stops the remaining pages; the pages
                    ' before it are already printed.
                    If Not Printer.ChoosePrinter() Then Exit For
                    Printer.Print(m_Project, {StripPage})
                Next
            End If
        End Sub

        ''' <summary>
        ''' The output folder: "Labels" beside the project's drawings, else the templates folder.
        ''' </summary>
        Public Function GetOutputPath() As String
            ' Without a project the output goes into the templates folder.
            If m_Project IsNot Nothing Then Return IO.Path.Combine(m_Project.DrawingPath, "Labels")
            Return GetTemplateDirectory()
        End Function

        Private Class OpenTemplateCommand
            Implements ICommand
            Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
                ' Always executable, so CanExecuteChanged is never raised.
                Return True
            End Function
            Public Sub Execute(parameter As Object) Implements ICommand.Execute
                ' Created first, so the folder can be opened even before any template exists.
                IO.Directory.CreateDirectory(GetTemplateDirectory())
                MPResources.OpenPath(GetTemplateDirectory())
            End Sub
        End Class
    End Class

    Public Class LabelFile
        Public Property File As IO.FileInfo
        Public Property Include As Boolean
    End Class

    Public Class LabelProgress
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Max stays 1 until SaveToDxf sets it to the number of included files, which can be 0.
        ''' </summary>
        Private m_Max As Integer = 1
        Private m_Value As Integer
        Public Property Max As Integer
            Get
                Return m_Max
            End Get
            Set(value As Integer)
                m_Max = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Max"))
            End Set
        End Property
        Public Property Value As Integer
            Get
                Return m_Value
            End Get
            Set(value As Integer)
                m_Value = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            End Set
        End Property
    End Class
End Namespace
