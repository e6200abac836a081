Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Searches the whole database (menu "Global Search öffnen"): the macros by name and path and the
''' part drawings by name and article. A double-click on a macro opens it in the script editor.
''' </summary>
Public Class GlobalSearch
    Inherits WindowBase

    Private m_Adapter As New treeTableAdapters.FilterTableAdapter
    Private m_Macros As tree.FilterDataTable
    Private m_Drawings As MatData.DrawingsDataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        m_Macros = m_Adapter.GetDataAll
        m_Drawings = New MatDataTableAdapters.DrawingsTableAdapter().GetData
        txtSearch.Focus()
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        Dim Text = txtSearch.Text
        If Text.Length = 0 OrElse m_Macros Is Nothing Then
            dgResult.ItemsSource = Nothing
            Exit Sub
        End If
        Dim Found = Function(s As Object) s IsNot DBNull.Value AndAlso CStr(s).IndexOf(Text, StringComparison.CurrentCultureIgnoreCase) >= 0
        ' Empty cells (DBNull) are shown as empty text.
        Dim Result As New List(Of Tuple(Of String, String, String, DataRow))
        For Each Row As DataRow In m_Macros.Rows
            If Found(Row("Name")) OrElse Found(Row("Path")) Then Result.Add(Tuple.Create("Makro", Row("Name").ToString, Row("Path").ToString, Row))
        Next
        For Each Row As DataRow In m_Drawings.Rows
            If Found(Row("Name")) OrElse Found(Row("Article")) Then Result.Add(Tuple.Create("Zeichnung", Row("Name").ToString, Row("Article").ToString, Row))
        Next
        dgResult.ItemsSource = Result
    End Sub

    Private Sub dgResult_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgResult.MouseDoubleClick
        Dim Item = TryCast(dgResult.SelectedItem, Tuple(Of String, String, String, DataRow))
        If Item Is Nothing OrElse Item.Item4.Table IsNot m_Macros Then Exit Sub
        Dim Editor As New frmScriptEdit(Item.Item4, m_Adapter) With {.Owner = Me}
        Editor.Show()
    End Sub

End Class
