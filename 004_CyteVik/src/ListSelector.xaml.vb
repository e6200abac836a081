' A modal window that loads entries matching a name and a path filter and lets the user pick one,
' returning its page and name. The caller calls ShowDialog, which stores the filters and options
' before the window opens. The Loaded handler then runs the query and binds view models to
' icMacro. OK copies the selected item into m_Page and m_Name, which ShowDialog passes back
' through its ByRef parameters.
Imports System.Threading.Tasks
Imports System.Windows
Imports Teldatra.CadLib

Partial Public Class ListSelector
    Inherits WindowBase

    Enum UserInputOptions
        None = 0
        ''' <summary>
        ''' A bit flag, tested with a bitwise And in ShowDialog.
        ''' </summary>
        WindowTopMost = &H80
    End Enum

    Private m_List As New List(Of Object())
    Private m_VMList As New List(Of WSCViewModel)
    Private m_Options As ListSelector.UserInputOptions
    Private m_Page As WSPage
    Private m_NameFilter As String
    Private m_PathFilter As String
    Private m_Name As String


    ''' <summary>
    ''' Value and Tag are written only when the base ShowDialog returns True, so on cancel or Escape
    ''' the caller's variables keep their old values. A filter passed as Nothing is replaced by "%".
    ''' </summary>
    Public Overloads Function ShowDialog(TitleText As String, NameFilter As String, PathFilter As String, ByRef Value As WSPage, ByRef Tag As String, Options As ListSelector.UserInputOptions) As Boolean?
        m_Options = Options
        If NameFilter Is Nothing Then
            m_NameFilter = "%"
        Else
            m_NameFilter = NameFilter
        End If
        If PathFilter Is Nothing Then
            m_PathFilter = "%"
        Else
            m_PathFilter = PathFilter
        End If
        ' A nonzero result converts to True: Options = &H80 gives &H80, so the window is topmost,
        ' while None gives 0, so it is not.
        Me.Topmost = (m_Options And UserInputOptions.WindowTopMost)
        If Not TitleText Is Nothing Then
            Me.Title = TitleText
        End If
        If MyBase.ShowDialog Then
            Value = m_Page
            Tag = m_Name
        End If
        Return Me.DialogResult
    End Function

    Sub New()
        InitializeComponent()
    End Sub
    Sub New(MyOwner As Window)
        MyClass.New()
        Owner = MyOwner
    End Sub

    Private Sub ListSelector_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Closed
    End Sub

    Private Sub ListSelector_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        ' Escape closes without setting DialogResult, so no selection is returned.
        If e.Key = Input.Key.Escape Then
            e.Handled = True
            Me.Close()
        End If
    End Sub


    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        ' If no view model is selected, OK does nothing and the dialog stays open.
        If TypeOf (icMacro.SelectedItem) Is WSCViewModel Then
            Me.DialogResult = True
            m_Page = CType(icMacro.SelectedItem, WSCViewModel).Page
            m_Name = CType(icMacro.SelectedItem, WSCViewModel).Name
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        m_Page = Nothing
        m_Name = Nothing
        Me.Close()
    End Sub

    Private Async Sub ListSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Clearing both lists first keeps a repeated Loaded event from duplicating rows.
        m_List.Clear()
        m_VMList.Clear()
        Me.Activate()
        Try
            ' The query runs on a worker thread, and the view models are built after the Await,
            ' back on the UI thread. Any failure leaves the list empty and is shown to the user.
            Await Task.Run(Sub() m_List.AddRange(SQL.DB.FillListSelector(m_NameFilter, m_PathFilter)))
            For Each itm As Object() In m_List
                Dim vm As New WSCViewModel
                ' Each row must have at least two columns: column 0 is passed to Load and column 1
                ' becomes the displayed Name.
                vm.Load(itm(0))
                vm.Name = itm(1)
                m_VMList.Add(vm)
            Next
            icMacro.ItemsSource = m_VMList
        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub


End Class
