Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' The project folders below Project.DrawingsRoot (menu "Projektauswahl öffnen" without licence).
''' A double-click opens the project's drawing folder; "Neues Projekt" creates one with the next
''' free number.
''' </summary>
Public Class ProjectSelector
    Inherits WindowBase

    Public Sub New()
        InitializeComponent()
        lstProjects.ItemsSource = Project.GetProjects
    End Sub

    Private Sub lstProjects_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstProjects.MouseDoubleClick
        Dim Prj = TryCast(lstProjects.SelectedItem, Project)
        If Prj IsNot Nothing AndAlso IO.Directory.Exists(Prj.DrawingPath) Then Process.Start("explorer", """" & Prj.DrawingPath & """")
    End Sub

    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs) Handles btnNew.Click
        Dim Projects = Project.GetProjects
        Dim Creator As New ProjectCreator With {.Owner = Me}
        If Creator.ShowDialog(If(Projects.Any, Projects.Last.ID + 1, 1)) Then lstProjects.ItemsSource = Project.GetProjects
    End Sub

End Class
