' Window for choosing a terminal type and terminal group, previewing the result and copying it to
' the clipboard as a page. Only one instance lives at a time, because Instance closes the previous
' one first. A TerminalViewModel taken from the window resources holds the options. Every
' PropertyChanged it raises clears and redraws the Preview canvas. Database calls go through
' SQL.DB and report failures with ErrorMsg instead of throwing.
Imports System.Windows
Imports System.Windows.Controls

Public Class frmTerminal
    Private m_Filter As String
    Private m_Visual As frmVisual

    Private term As TerminalViewModel

    Private Shared m_Instance As frmTerminal
    Public Shared Function Instance(Filter As String) As frmTerminal
        ' Closing the old window runs its Closing handler, which clears m_Instance before the new
        ' window is stored.
        If m_Instance IsNot Nothing Then m_Instance.Close()
        m_Instance = New frmTerminal(Filter)
        Return m_Instance
    End Function
    ''' <summary>
    ''' Brings back a minimized window and focuses it. Because it shadows rather than overrides,
    ''' this applies only to calls through a frmTerminal reference.
    ''' </summary>
    Public Shadows Sub Show()
        MyBase.Show()
        If Me.WindowState = WindowState.Minimized Then Me.WindowState = WindowState.Normal
        Me.Activate()
    End Sub

    Public Sub New(Filter As String)
        InitializeComponent()
        Preview.Background = CadLib.WSDataObject.SystemColors(CadLib.WSColorIndex.SYS_COLOR_3DFACE)

        m_Filter = Filter
        term = DirectCast(Me.Resources("tvm"), TerminalViewModel)
        term.Filter = m_Filter
        term.Load()
        ' The first drawing is done by hand because the handler is attached only afterwards, so
        ' sender is the view model and the event args are Nothing.
        DrawCanvas(term, Nothing)
        AddHandler term.PropertyChanged, AddressOf DrawCanvas
    End Sub

    Private Sub frmTerminal_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If m_Visual IsNot Nothing Then m_Visual.Close()
        ' Detaches the redraw so the view model resource no longer calls into this closed window.
        RemoveHandler term.PropertyChanged, AddressOf DrawCanvas

        ' Lets Instance create a fresh window next time.
        m_Instance = Nothing
    End Sub

    Private Sub frmTerminal_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Selects the first terminal type before the groups are loaded from the database.
        lstTerminals.SelectedIndex = 0
        LoadTerminals()
    End Sub
    Private Sub LoadTerminals()
        Try
            SQL.DB.LoadTerminals(lstGroups, m_Filter)
        Catch ex As Exception
            ' On failure the group list holds a single empty entry rather than stale data.
            lstGroups.Items.Clear()
            lstGroups.Items.Add("")
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub

    ''' <summary>
    ''' Either list changing recomputes the total length for the current group and filter and
    ''' updates the terminal type on the view model. Nothing happens while no terminal type is
    ''' selected.
    ''' </summary>
    Private Sub lstTerminals_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstGroups.SelectionChanged, lstTerminals.SelectionChanged
        If lstTerminals.SelectedItem IsNot Nothing Then
            Try
                Dim ts As TerminalViewModel.TerminalSet
                ts = TerminalViewModel.LoadTerminals(CStr(lstTerminals.SelectedItem))
                If ts IsNot Nothing Then
                    ' The length is shown only when the selected type resolves to a TerminalSet.
                    ' TerminalType is updated either way.
                    Me.txtSize.Text = SQL.DB.GetTerminalLength(lstGroups, m_Filter, ts).ToString & " mm"
                End If
                term.TerminalType = CStr(lstTerminals.SelectedItem)
            Catch ex As Exception
                Me.txtSize.Text = ""
                ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
            End Try
        End If
    End Sub
    Private Sub Generate()
        Try
            Dim ts As TerminalViewModel.TerminalSet
            ts = TerminalViewModel.LoadTerminals(CStr(lstTerminals.SelectedItem))
            If ts IsNot Nothing Then
                ' Keeps at most one visual window open by closing the previous one.
                If m_Visual IsNot Nothing Then m_Visual.Close()
                m_Visual = SQL.DB.GenerateTerminals(lstGroups, m_Filter, ts)
                m_Visual.Show()
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub
    Private Sub btnVisual_Click(sender As Object, e As RoutedEventArgs) Handles btnVisual.Click
        Generate()
    End Sub

    Private Sub DrawCanvas(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim PreviewChildren As IList = Me.Preview.Children
        PreviewChildren.Clear()
        ' The sender must be the TerminalViewModel, because it draws its own elements into the
        ' canvas children.
        DirectCast(sender, TerminalViewModel).RenderTo(PreviewChildren)
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As RoutedEventArgs) Handles btnCreate.Click
        Try
            Dim Page As CadLib.WSPage = CadLib.WSPage.CreateNew()
            ' The view model itself becomes the page content that is serialized to the clipboard.
            Page.Children.Add(term)
            CyteVik.Clip.WriteClipboard(Page.ToArray())

        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub

    Private Sub chkShield_Click(sender As Object, e As RoutedEventArgs) Handles chkShield.Click
        ' Unchecked and indeterminate states both map to ShieldingMode.None.
        If chkShield.IsChecked.GetValueOrDefault Then
            term.Shielding = TerminalViewModel.ShieldingMode.OnSometimesNeeded
        Else
            term.Shielding = TerminalViewModel.ShieldingMode.None
        End If
    End Sub

    Private Sub chkTransparent_Click(sender As Object, e As RoutedEventArgs) Handles chkTransparent.Click
        term.IsTransparent = chkTransparent.IsChecked.Value
    End Sub
    Private Sub chkHorizontal_Click(sender As Object, e As RoutedEventArgs) Handles chkHorizontal.Click
        term.ForceHorizontal = chkHorizontal.IsChecked.Value
    End Sub
    Private Sub chkWrap_Click(sender As Object, e As RoutedEventArgs) Handles chkWrap.Click
        term.WrapRows = chkWrap.IsChecked.Value
    End Sub
    Private Sub chkTextVertical_Click(sender As Object, e As RoutedEventArgs) Handles chkTextVertical.Click
        term.VerticalText = chkTextVertical.IsChecked.Value
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
