Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Orders (menu "Bestellungen"): for the project chosen, the rows of its workbook's part list that
''' are to be ordered (TableRow.ToOrder), with their order state.
''' </summary>
Public Class OrderManager
    Inherits WindowBase

    Private Shared m_Instance As OrderManager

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

    Private Sub lstProjects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstProjects.SelectionChanged
        Dim Prj = TryCast(lstProjects.SelectedItem, Project)
        If Prj Is Nothing Then Exit Sub
        Dim Rows = XLProjectData.GetPartList(Prj)
        dgOrders.ItemsSource = If(Rows, New List(Of TableRow)).Where(Function(r) r.ToOrder).ToList
    End Sub

    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        m_Instance = Nothing
    End Sub

End Class
