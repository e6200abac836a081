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
    End Sub

    Private Sub lstProjects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstProjects.SelectionChanged
        Viewer.CurrentProject = TryCast(lstProjects.SelectedItem, Project)
    End Sub

    Private Sub mnuConfig_Click(sender As Object, e As RoutedEventArgs) Handles mnuConfig.Click
        Call New frmConfig With {.Owner = Me}.ShowDialog()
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
