Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Project search (menu "Projektauswahl öffnen" with licence): the projects whose number and name
''' hold every word typed. The words are stored in lastsearch.xml when the window closes, and
''' CyteVikCommands.OpenSearch gives them back through LoadHeaders. A double-click opens the
''' project's part list.
''' </summary>
Public Class frmSearch
    Inherits WindowBase

    Private Shared m_Instance As frmSearch
    Private m_Projects As List(Of Project)

    Public Shared ReadOnly Property Instance As frmSearch
        Get
            If m_Instance Is Nothing Then m_Instance = New frmSearch
            Return m_Instance
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        m_Projects = Project.GetProjects
        dgProjects.ItemsSource = m_Projects
    End Sub

    Public Sub LoadHeaders(Words As Headers)
        If Words IsNot Nothing Then txtSearch.Text = String.Join(" ", Words)
    End Sub

    Private Function GetHeaders() As Headers
        Dim Words As New Headers
        Words.AddRange(txtSearch.Text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
        Return Words
    End Function

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        Dim Words = GetHeaders()
        dgProjects.ItemsSource = m_Projects.Where(Function(p) Words.All(Function(w) (p.ID & " " & p.Name).IndexOf(w, StringComparison.CurrentCultureIgnoreCase) >= 0)).ToList
    End Sub

    Private Sub dgProjects_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgProjects.MouseDoubleClick
        If TypeOf dgProjects.SelectedItem Is Project Then frmDB.Instance.Show(DirectCast(dgProjects.SelectedItem, Project))
    End Sub

    Private Async Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        m_Instance = Nothing
        Await SerializerExtension.Save(GetHeaders(), IO.Path.Combine(Config.ApplicationPath, "lastsearch.xml"))
    End Sub

End Class
