Imports System.Windows

''' <summary>
''' The layout macros (menu "Aufbaumakro Editor"): the part drawings of the Drawings table, one per
''' name and article. Names and articles are edited in the grid, Del removes a row, Save writes.
''' </summary>
Public Class frmMacroEditor
    Inherits WindowBase

    Private Shared m_Instance As frmMacroEditor
    Private m_Adapter As New MatDataTableAdapters.DrawingsTableAdapter
    Private m_Table As MatData.DrawingsDataTable

    Public Shared ReadOnly Property Instance As frmMacroEditor
        Get
            If m_Instance Is Nothing Then m_Instance = New frmMacroEditor
            Return m_Instance
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded, btnRefresh.Click
        m_Table = m_Adapter.GetData
        dgDrawings.ItemsSource = m_Table.DefaultView
    End Sub

    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        m_Instance = Nothing
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            dgDrawings.CommitEdit(Controls.DataGridEditingUnit.Row, True)
            m_Adapter.Update(m_Table)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Datenbankfehler")
        End Try
    End Sub

End Class
