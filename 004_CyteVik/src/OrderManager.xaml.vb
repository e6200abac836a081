Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Orders (menu "Bestellungen"): for the projects chosen, the rows of their workbooks' part lists
''' through an XLProjectCollector, with their order state; value and comment are edited and saved.
''' </summary>
Public Class OrderManager
    Inherits WindowBase

    Private Shared m_Instance As OrderManager
    Private m_Collector As New XLProjectCollector

    Public Shared ReadOnly Property Instance As OrderManager
        Get
            If m_Instance Is Nothing Then m_Instance = New OrderManager
            Return m_Instance
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        lstProjects.ItemsSource = Project.GetProjects
    End Sub

    ''' <summary>
    ''' Changes of the rows shown so far are saved before the lists are read again.
    ''' </summary>
    Private Async Sub lstProjects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstProjects.SelectionChanged
        If m_Collector.Dirty Then Await m_Collector.Save()
        m_Collector.Clear()
        For Each Prj In lstProjects.SelectedItems.OfType(Of Project)
            Dim Rows = XLProjectData.GetPartList(Prj)
            If Rows IsNot Nothing Then m_Collector.Add(New TableRowViewModel(Rows))
        Next
        dgOrders.ItemsSource = m_Collector.SelectMany(Function(x) x.List).ToList
    End Sub

    Private Async Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        dgOrders.CommitEdit(DataGridEditingUnit.Row, True)
        Await m_Collector.Save()
    End Sub

    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        m_Instance = Nothing
    End Sub

End Class
