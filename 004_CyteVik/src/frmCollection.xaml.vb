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
    Private dragStartPoint As Point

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
        ' A table of its own per folder, so the rows that open script editors hold stay attached.
        dgMacros.ItemsSource = m_Adapter.GetData(Item.Tag.ToString).DefaultView
    End Sub

    ''' <summary>
    ''' Renames the chosen folder. Rename reads the tree again, which leaves no folder chosen; the
    ''' macros shown, whose rows hold the old path, then go too.
    ''' </summary>
    Private Sub mnuRename_Click(sender As Object, e As RoutedEventArgs)
        Dim Item = TryCast(tvPaths.SelectedItem, TreeViewItem)
        Dim NewName As String = Nothing
        If Item IsNot Nothing Then Call New UserInputEx(Me).ShowDialog("Ordner umbenennen", "Neuer Name:", Item.Header.ToString, NewName)
        tvPaths.Rename(Item, NewName)
        If tvPaths.SelectedItem Is Nothing Then dgMacros.ItemsSource = Nothing
    End Sub

    Private Sub dgMacros_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgMacros.MouseDoubleClick
        Dim Row = TryCast(dgMacros.SelectedItem, DataRowView)
        If Row Is Nothing Then Exit Sub
        Dim Editor As New frmScriptEdit(Row.Row, m_Adapter) With {.Owner = Me}
        Editor.Show()
    End Sub

    Private Sub dgMacros_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles dgMacros.PreviewMouseLeftButtonDown
        dragStartPoint = e.GetPosition(Nothing)
    End Sub

    ''' <summary>
    ''' A macro row dragged onto the editor's macro bar becomes a button there
    ''' (CadEditor.MacroToolbar_Drop takes its tree.FilterRow as "WSCData").
    ''' </summary>
    Private Sub dgMacros_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles dgMacros.PreviewMouseMove
        Dim Row = TryCast(TryCast(e.OriginalSource, FrameworkElement)?.DataContext, DataRowView)
        Dim diff As Vector = e.GetPosition(Nothing) - dragStartPoint
        If e.LeftButton = MouseButtonState.Pressed AndAlso Row IsNot Nothing AndAlso
           (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance OrElse Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then
            DragDrop.DoDragDrop(dgMacros, New DataObject("WSCData", Row.Row), DragDropEffects.Copy)
            e.Handled = True
        End If
    End Sub

End Class
