Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The material list of a project (menu "Materialliste öffnen"): the parts that
''' Project.ImportMaterialEx wrote to the database, grouped by name and article, for all AOK groups
''' or for the one chosen.
''' </summary>
Public Class frmDB
    Inherits WindowBase

    Private Shared m_Instance As frmDB
    Private m_Adapter As New MatDataTableAdapters.MaterialTableAdapter

    ''' <summary>
    ''' The project chosen when the window was opened; the title names the project whose list was
    ''' imported (its row with Path -1).
    ''' </summary>
    Public Shared Property Project As Project

    Public Shared ReadOnly Property Instance As frmDB
        Get
            If m_Instance Is Nothing Then m_Instance = New frmDB
            Return m_Instance
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads the list again, if the window is open.
    ''' </summary>
    Public Shared Sub Refresh()
        If m_Instance Is Nothing Then Exit Sub
        With m_Instance
            .Title = "Materialliste " & New MatDataTableAdapters.ProjectTableAdapter().GetData.Select(Function(r) r.Name).FirstOrDefault
            .cmbAOK.ItemsSource = New MatDataTableAdapters.AOKTableAdapter().GetData.DefaultView
            .FillList()
        End With
    End Sub

    Public Overloads Sub Show(Project As Project)
        frmDB.Project = Project
        Refresh()
        Show()
    End Sub

    ''' <summary>
    ''' All states (-1) and the chosen AOK group as the start of the group text ("" for all).
    ''' </summary>
    Private Sub FillList()
        dgMaterial.ItemsSource = m_Adapter.GetData(-1, If(CStr(cmbAOK.SelectedValue), "")).DefaultView
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Refresh()
    End Sub

    ''' <summary>
    ''' The BMKZ of the chosen part, under the state filter and AOK group its row was read with.
    ''' </summary>
    Private Sub dgMaterial_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgMaterial.SelectionChanged
        Dim Row = TryCast(TryCast(dgMaterial.SelectedItem, DataRowView)?.Row, MatData.MaterialRow)
        dgDetails.ItemsSource = If(Row Is Nothing, Nothing, New MatDataTableAdapters.DetailsTableAdapter().GetData(Row.Name, Row.Article, Row.Filt, Row.AOKF).DefaultView)
    End Sub

    Private Sub cmbAOK_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbAOK.SelectionChanged
        FillList()
    End Sub

    ''' <summary>
    ''' The AOK groups of the list split anew by page ranges; the list is read again after.
    ''' </summary>
    Private Sub btnSplit_Click(sender As Object, e As RoutedEventArgs) Handles btnSplit.Click
        Dim Dlg As New frmSplit With {.Owner = Me}
        If Dlg.ShowDialog() AndAlso Dlg.Col.WriteSplitting() Then Refresh()
    End Sub

    Private Sub btnTerminals_Click(sender As Object, e As RoutedEventArgs) Handles btnTerminals.Click
        frmTerminal.Instance(If(CStr(cmbAOK.SelectedValue), "")).Show()
    End Sub

    ''' <summary>
    ''' Modal: the inlet window's OK button is a cancel button (IsCancel), which closes only a
    ''' dialog.
    ''' </summary>
    Private Sub btnInlets_Click(sender As Object, e As RoutedEventArgs) Handles btnInlets.Click
        Call New frmInlets(Project, If(CStr(cmbAOK.SelectedValue), "")) With {.Owner = Me}.ShowDialog()
    End Sub

    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        m_Instance = Nothing
    End Sub

End Class
