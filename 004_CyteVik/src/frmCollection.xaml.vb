Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' The macro database (menu "Makrodatenbank öffnen"): the folder tree of the macros, the macros of
''' the chosen folder, and a double-click opens one in the script editor.
''' </summary>
Public Class frmCollection
    Inherits WindowBase

    Private Shared m_Instance As frmCollection
    Private m_Adapter As New treeTableAdapters.FilterTableAdapter
    Private m_Table As New tree.FilterDataTable

    ''' <summary>
    ''' The one window of this kind; after it was closed a new one is made.
    ''' </summary>
    Public Shared ReadOnly Property Instance As frmCollection
        Get
            If m_Instance Is Nothing Then m_Instance = New frmCollection
            Return m_Instance
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tvPaths.Fill()
    End Sub

    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        m_Instance = Nothing
    End Sub

    Private Sub tvPaths_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvPaths.SelectedItemChanged
        Dim Item = TryCast(tvPaths.SelectedItem, TreeViewItem)
        If Item Is Nothing Then Exit Sub
        m_Adapter.Fill(m_Table, Item.Tag.ToString)
        dgMacros.ItemsSource = m_Table.DefaultView
    End Sub

    Private Sub dgMacros_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgMacros.MouseDoubleClick
        Dim Row = TryCast(dgMacros.SelectedItem, DataRowView)
        If Row Is Nothing Then Exit Sub
        Dim Editor As New frmScriptEdit(Row.Row, m_Adapter) With {.Owner = Me}
        Editor.Show()
    End Sub

End Class
