Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' The main window: the menu of CyteVikCommands, the list of projects and the viewer program
''' showing the chosen project's drawing.
''' </summary>
Public Class MainWindow
    Inherits WindowBase

    Public Sub New()
        InitializeComponent()

        ' The commands' shared handlers, bound by the command instances of CyteVikCommands.
        With CommandBindings
            .Add(New CommandBinding(CyteVikCommands.ShowInfo, AddressOf CyteVikCommands.ShowInfo_Executed))
            .Add(New CommandBinding(CyteVikCommands.SendMail, AddressOf CyteVikCommands.SendMail_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenExcel, AddressOf CyteVikCommands.OpenExcel_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenSearch, AddressOf CyteVikCommands.OpenSearch_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenPLCEditor, AddressOf CyteVikCommands.OpenPLCEditor_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenDatabase, AddressOf CyteVikCommands.OpenDatabase_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenViewDatabase, AddressOf CyteVikCommands.OpenViewDatabase_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenPartList, AddressOf CyteVikCommands.OpenPartList_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenOrders, AddressOf CyteVikCommands.OpenOrders_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenStockOrders, AddressOf CyteVikCommands.OpenStockOrders_Executed))
            .Add(New CommandBinding(CyteVikCommands.ImportPartsFromDrawing, AddressOf CyteVikCommands.CreateAndOpenPartList_Executed))
            .Add(New CommandBinding(CyteVikCommands.OpenGlobalSearch, AddressOf CyteVikCommands.OpenGlobalSearch_Executed))
        End With

        lstProjects.ItemsSource = Project.GetProjects
        ' The shortcuts of Shortcuts.xml, each opened by mnuShortcuts_Click.
        Dim Shortcuts As New FileViewModelList
        Shortcuts.Load()
        mnuShortcuts.ItemsSource = Shortcuts
    End Sub

    Private Sub lstProjects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstProjects.SelectionChanged
        Viewer.CurrentProject = TryCast(lstProjects.SelectedItem, Project)
    End Sub

    ''' <summary>
    ''' Opens the chosen project's drawing in an editor, at the page saved last.
    ''' </summary>
    Private Sub mnuEdit_Click(sender As Object, e As RoutedEventArgs) Handles mnuEdit.Click, lstProjects.MouseDoubleClick
        Dim Prj = TryCast(lstProjects.SelectedItem, Project)
        If Prj IsNot Nothing AndAlso Prj.CurrentFile IsNot Nothing Then
            Call New CadEditor(Prj, IO.Path.GetFileNameWithoutExtension(Prj.CurrentFile.Name), New Teldatra.CadLib.WSDataObject.PageUri(Prj.CurrentFile.Extension)).Show()
        End If
    End Sub

    Private Sub mnuConfig_Click(sender As Object, e As RoutedEventArgs) Handles mnuConfig.Click
        Call New frmConfig With {.Owner = Me}.ShowDialog()
    End Sub

    Private Sub mnuUpdate_Click(sender As Object, e As RoutedEventArgs) Handles mnuUpdate.Click
        Updater.StartUpdate()
    End Sub

    Private Sub mnuOnlineUpdate_Click(sender As Object, e As RoutedEventArgs) Handles mnuOnlineUpdate.Click
        Updater.StartOnlineUpdate()
    End Sub

    Private Sub mnuPreviousVersion_Click(sender As Object, e As RoutedEventArgs) Handles mnuPreviousVersion.Click
        Updater.GetPreviousVersion()
    End Sub

    ''' <summary>
    ''' The windows of the project chosen in the list; without a chosen project they stay closed
    ''' (the label print opens with empty labels).
    ''' </summary>
    Private Sub mnuMail_Click(sender As Object, e As RoutedEventArgs) Handles mnuMail.Click
        If TypeOf lstProjects.SelectedItem Is Project Then Call New frmMail(DirectCast(lstProjects.SelectedItem, Project)).Show()
    End Sub

    Private Sub mnuCable_Click(sender As Object, e As RoutedEventArgs) Handles mnuCable.Click
        If TypeOf lstProjects.SelectedItem Is Project Then Call New frmCable(DirectCast(lstProjects.SelectedItem, Project)).Show()
    End Sub

    Private Sub mnuCert_Click(sender As Object, e As RoutedEventArgs) Handles mnuCert.Click
        Call New frmCert(TryCast(lstProjects.SelectedItem, Project)).Show()
    End Sub

    ''' <summary>
    ''' The project's link as a QR code, in the form of frmQRView's sample link.
    ''' </summary>
    Private Sub mnuQRCode_Click(sender As Object, e As RoutedEventArgs) Handles mnuQRCode.Click
        If TypeOf lstProjects.SelectedItem Is Project Then Call New frmQRView("cad://company.example/?Id=" & DirectCast(lstProjects.SelectedItem, Project).ID) With {.Owner = Me}.ShowDialog()
    End Sub

    ''' <summary>
    ''' The figures of the chosen project's workbook, one line each.
    ''' </summary>
    Private Sub mnuExcelInfo_Click(sender As Object, e As RoutedEventArgs) Handles mnuExcelInfo.Click
        Dim Prj = TryCast(lstProjects.SelectedItem, Project)
        If Prj Is Nothing Then Exit Sub
        Dim Items = XLProjectData.GetExcelInfo(Prj)
        Dim Text As String = If(Items Is Nothing, "Die Arbeitsmappe des Projekts konnte nicht gelesen werden.", String.Join(vbNewLine, Items.Values.Select(Function(x) x.Data & ": " & x.Value & " " & x.Unit)))
        Call New MessageBox(Me).ShowDialog("Kennwerte - " & Prj.Name, Text, MessageBox.MessageBoxOptions.OKOnly)
    End Sub

    ''' <summary>
    ''' The circuit list of a workbook the user picks becomes pages of the chosen project's drawing.
    ''' </summary>
    Private Sub mnuCircuits_Click(sender As Object, e As RoutedEventArgs) Handles mnuCircuits.Click
        If TypeOf lstProjects.SelectedItem IsNot Project Then Exit Sub
        Try
            Dim Adapter As New CircuitAdapter(DirectCast(lstProjects.SelectedItem, Project))
            Dim Dialog = Adapter.GetOpenFileDialog
            If Not Dialog.ShowDialog(Me).GetValueOrDefault Then Exit Sub
            Adapter.Load(Dialog.FileName)
            Adapter.SaveToDrawing()
        Catch ex As Exception
            ErrorMsg.Show(ex, "Seiten aus Stromkreisliste")
        End Try
    End Sub

    ''' <summary>
    ''' Appends the macros and drawings of another database file to the program's database.
    ''' </summary>
    Private Sub mnuImportDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuImportDB.Click
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Datenbank (*.db)|*.db"}
        If Not Dialog.ShowDialog(Me).GetValueOrDefault Then Exit Sub
        Dim Text As String = If(SQL.DB.ImportDB(Dialog.FileName), "Die Datenbank wurde importiert.", "Die Datenbank konnte nicht importiert werden.")
        Call New MessageBox(Me).ShowDialog("Datenbank importieren", Text, MessageBox.MessageBoxOptions.OKOnly)
    End Sub

    ''' <summary>
    ''' A shortcut opens its file or folder in its program.
    ''' </summary>
    Private Sub mnuShortcuts_Click(sender As Object, e As RoutedEventArgs) Handles mnuShortcuts.Click
        Dim Item = TryCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, FileViewModel)
        If Item Is Nothing Then Exit Sub
        Try
            Process.Start(Item.Path)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Verknüpfung")
        End Try
    End Sub

    ''' <summary>
    ''' The scripts' hot keys work while the main window is open.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HotKey.StartUp(Me)
    End Sub

    ''' <summary>
    ''' The viewer program ends with the main window.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Viewer.Dispose()
    End Sub

End Class
