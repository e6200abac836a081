' Lets the user pick a module definition, read the data points for the selected module from the
' clipboard and write the resulting PLC data into the project's PLC database. The constructors
' fill lstModules from an XML definition file, and Open can replace that list later. Selecting a
' module or pasting builds the module's DataSource from the clipboard and shows the resulting rows
' in Grid. Save writes those rows and clears Grid. OK saves and then closes, and both buttons pass
' m_changed back as DialogResult.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class PLCClipboard
    Private m_Project As Project
    ''' <summary>
    ''' Set only after a save has written to the database. Cancel also returns it, so the caller can
    ''' tell that earlier saves happened.
    ''' </summary>
    Private m_changed As Boolean = False
    Private Sub New()

        InitializeComponent()
        ' Puts the window against the right edge of the work area, e.g. a work area 1920 wide and
        ' a window 400 wide give Left = 1520.
        Me.Left = System.Windows.SystemParameters.WorkArea.Width - Me.Width
    End Sub
    Public Sub New(Project As Project, XMLFile As String)
        Me.New(Project)
        ' If the file is missing, the list stays empty and the user has to load a definition with
        ' Open.
        If System.IO.File.Exists(XMLFile) Then
            Dim Modules As List(Of PLCModule) = PLCModule.CreatePLCModules(XMLFile)
            lstModules.ItemsSource = Modules
        End If
    End Sub
    Public Sub New(Project As Project)
        Me.New()
        m_Project = Project
        Me.Title = Project.ID.ToString & " - SPS Modul hinzufügen"
    End Sub
    Private Sub Open_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim Dlg As New Microsoft.Win32.OpenFileDialog
        Dlg.Filter = "SPS Definition|*.xml"
        ' This is the same SPS folder that btnSignalList_Click writes its definitions into.
        Dlg.InitialDirectory = System.IO.Path.Combine(Config.ApplicationPath, "SPS")
        Dlg.CheckFileExists = True
        Dlg.Multiselect = False

        If Dlg.ShowDialog(Me) Then
            Dim Modules As List(Of PLCModule) = PLCModule.CreatePLCModules(Dlg.FileName)
            lstModules.ItemsSource = Modules

        End If
    End Sub
    ''' <summary>
    ''' Writes the module definition of a PLC signal list (a PDF or workbook of the chosen PLC system)
    ''' into the SPS folder, where Open finds it once its Library and WSName values are filled in.
    ''' </summary>
    Private Sub btnSignalList_Click(sender As Object, e As RoutedEventArgs) Handles btnSignalList.Click
        Dim Sys As PLCSystem = Nothing
        Dim SelectDlg As New Selector(Of PLCSystem)
        If Not SelectDlg.ShowDialog("SPS-System auswählen", PLCSystem.CreateList(), Sys, "Name") OrElse Sys Is Nothing Then Return
        Dim Dlg = Sys.GetOpenFileDialog()
        If Dlg Is Nothing OrElse Not Dlg.ShowDialog(Me) Then Return
        ' The name comes from the chosen file, e.g. Liste.pdf becomes SPS\Liste.xml.
        Dim XMLFile = System.IO.Path.Combine(Config.ApplicationPath, "SPS", System.IO.Path.GetFileNameWithoutExtension(Dlg.FileName) & ".xml")
        ' Because the extension is lowercased, ".PDF" also takes the PDF branch, and any other
        ' extension is read as a workbook.
        If System.IO.Path.GetExtension(Dlg.FileName).ToLower = ".pdf" Then
            PLCModule.WriteXMLfromPDF(Sys, Dlg.FileName, XMLFile)
        Else
            PLCModule.WriteXMLfromXLS(Sys, Dlg.FileName, XMLFile)
        End If
        MsgBox("Moduldefinition geschrieben: " & XMLFile, MsgBoxStyle.Information, Title)
    End Sub

    Private Sub Save_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Grid IsNot Nothing AndAlso Grid.ItemsSource IsNot Nothing
    End Sub
    Private Sub Save_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        If Grid.ItemsSource IsNot Nothing Then
            ' Relies on Grid holding the List(Of PLCData) set by Paste or a selection change.
            Dim Data As List(Of PLCData) = Grid.ItemsSource
            Dim PLCDB As IPLCDatabase = m_Project.DrawingSource.GetPLCDatabase
            PLCDB.WritePLCDataToDB(Data, New List(Of AOKRange))
            PLCDB.Close()
            ' Clearing Grid stops the same rows from being written twice, and Save_CanExecute then
            ' disables Save.
            Grid.ItemsSource = Nothing
            m_changed = True
        End If
    End Sub
    Private Sub Copy_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
    End Sub
    Private Sub Paste_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Clearing first leaves Grid empty when no module is selected.
        Grid.ItemsSource = Nothing
        If lstModules.SelectedItem Is Nothing = False Then
            Dim PLCModule As PLCModule = lstModules.SelectedItem
            ' The DataSource is kept on the module, and btnDataPoints_Click later shows it.
            PLCModule.DataSource = CyteVik.XMLDataPointList.CreateFromClipboard(PLCModule.Name)
            Dim Data As List(Of PLCData) = PLCModule.SetPLCData(False)
            Grid.ItemsSource = Data
        End If
    End Sub
    Private Sub lstModules_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstModules.SelectionChanged
        Grid.ItemsSource = Nothing
        If lstModules.SelectedItem Is Nothing = False Then
            Dim PLCModule As PLCModule = lstModules.SelectedItem
            PLCModule.DataSource = CyteVik.XMLDataPointList.CreateFromClipboard(PLCModule.Name)

            Dim Data As List(Of PLCData) = PLCModule.SetPLCData(False)
            Grid.ItemsSource = Data
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Save_Executed ignores its arguments and does nothing when Grid is empty.
        Save_Executed(Nothing, Nothing)
        Me.DialogResult = m_changed
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Rows still in Grid are not saved.
        Me.DialogResult = m_changed
        Me.Close()
    End Sub

    ''' <summary>
    ''' The data points of the chosen module, as read from the clipboard.
    ''' </summary>
    Private Sub btnDataPoints_Click(sender As Object, e As RoutedEventArgs) Handles btnDataPoints.Click
        ' The window opens modeless, so this dialog stays usable while it is open.
        If TypeOf lstModules.SelectedItem Is PLCModule Then Call New XMLDataPointsWindow With {.Owner = Me, .DataContext = DirectCast(lstModules.SelectedItem, PLCModule).DataSource}.Show()
    End Sub

End Class
