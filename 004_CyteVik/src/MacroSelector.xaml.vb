' A modal WPF dialog that lets the user pick one macro page, either from the database or from a
' library file, filtered by a name pattern. One of the ShowDialog overloads sets the source and
' filters. Loaded binds the search box to the dialog and runs FillGrid. FillGrid gathers rows of
' page and name on a worker thread, then builds one view model per row on the UI thread for
' icMacro. An item's OK button stores that item's page and name, and ShowDialog passes them back
' through its ByRef arguments only when the dialog result is True.
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Data
Imports System.Windows.Controls
Imports CyteVik.SQL
Imports Teldatra.CadLib

Public Class MacroSelector
  Public Enum UserInputOptions
    None = &H0
    ''' <summary>
    ''' A bit flag; ShowDialog tests it with And, so it can be combined with other values.
    ''' </summary>
    WindowTopMost = &H80
  End Enum
  Private Enum MacroSource
    SQL = 1
    Library = 2
  End Enum

  ''' <summary>
  ''' Each row holds the page that WSCViewModel.Load receives at index 0 and the display name at
  ''' index 1.
  ''' </summary>
  Private m_List As New List(Of Object())
  Private m_VMList As New List(Of WSCViewModel)()

  Private m_Options As UserInputOptions
  Private m_Page As WSPage
  Private m_NameFilter As String
  ''' <summary>
  ''' The search box binds to this because Loaded makes the dialog its DataContext.
  ''' </summary>
  Public Property NameFilter() As String
    Set(ByVal value As String)
      m_NameFilter = value
    End Set
    Get
      Return m_NameFilter
    End Get
  End Property
  Private m_PathFilter As String

  Private m_Name As String
  Private m_MacroSource As MacroSource

  Public Sub New()
    InitializeComponent()

    icMacro.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background)
  End Sub
  Public Sub New(MyOwner As Window)
    Me.New()
    Owner = MyOwner
  End Sub

  Public Overloads Function ShowDialog(TitleText As String, NameFilter As String, PathFilter As String _
                             , ByRef Value As WSPage, ByRef Tag As String _
                             , Options As UserInputOptions) As Boolean?
    m_Options = Options
    m_MacroSource = MacroSource.SQL
    ' Both Nothing and a lone "%" become "", which the database query turns into "%%" and so
    ' matches every name.
    If NameFilter Is Nothing Then
      m_NameFilter = ""
    Else
      m_NameFilter = NameFilter
    End If
    If m_NameFilter = "%" Then m_NameFilter = ""
    ' Without a path filter, "%" is passed so the path does not narrow the query.
    If PathFilter Is Nothing Then
      m_PathFilter = "%"
    Else
      m_PathFilter = PathFilter
    End If

    Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0

    If Not TitleText Is Nothing Then Title = TitleText

    ' ByRef arguments are written only on a True result; otherwise the caller keeps its own
    ' values.
    If MyBase.ShowDialog Then
      Value = m_Page
      Tag = m_Name
    End If

    Return DialogResult
  End Function
  Public Overloads Function ShowDialog(TitleText As String, Library As String _
                             , ByRef Value As WSPage, ByRef Tag As String _
                             , Options As UserInputOptions) As Boolean?
    m_Options = Options
    ' Here the path filter is the library to open, and the name filter is left as it already was.
    m_MacroSource = MacroSource.Library
    m_PathFilter = Library

    Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0

    If Not TitleText Is Nothing Then Title = TitleText

    If MyBase.ShowDialog Then
      Value = m_Page
      Tag = m_Name
    End If

    Return DialogResult
  End Function
  Private Sub MacroSelector_Closed(sender As Object, e As EventArgs) Handles Me.Closed

  End Sub
  Private Sub MacroSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Activate()

    txtSearch.Focus()
    txtSearch.DataContext = Me

    FillGrid()
  End Sub
  Private Sub txtSearch_SourceUpdated(sender As Object, e As DataTransferEventArgs) Handles txtSearch.SourceUpdated
    FillGrid()
  End Sub

  ''' <summary>
  ''' "X" empties the search text; the binding passes that on and the list is filled again.
  ''' </summary>
  Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
    txtSearch.Clear()
    txtSearch.Focus()
  End Sub

  Private Sub MacroSelector_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
    ' Closing without setting DialogResult makes ShowDialog return False, so nothing is passed
    ' back.
    If e.Key = Key.Escape Then
      e.Handled = True
      Close()
    End If
  End Sub
  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    ' Each item has its own OK button, whose DataContext is that item's view model.
    If TypeOf sender Is Button Then
      Dim btn = DirectCast(sender, Button)
      If TypeOf btn.DataContext Is WSCViewModel Then
        DialogResult = True
        m_Page = CType(btn.DataContext, WSCViewModel).Page
        m_Name = CType(btn.DataContext, WSCViewModel).Name

        Close()
      End If
    End If
  End Sub
  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    DialogResult = False
    m_Page = Nothing
    m_Name = Nothing

    Close()
  End Sub
  Private Async Sub FillGrid()
    m_List.Clear()
    m_VMList.Clear()
    ' The old list is detached first, so the control shows nothing while the new rows load.
    icMacro.ItemsSource = Nothing

    Select Case m_MacroSource
      Case MacroSource.Library
        Try
          Await Task.Run(Sub()
                           Dim [lib] = WSLib.Open(m_PathFilter)
                           ' "%" becomes the Like wildcard and both sides are lowercased, so "ab%"
                           ' becomes "ab*" and matches a child named "ABC".
                           For Each p In [lib].Children.Where(Function(x) x.Name.Value.ToLower Like (m_NameFilter.Replace("%", "*").ToLower)).Select(Function(x) x)
                             ' Each library child is wrapped in its own new page, so its row has
                             ' the same shape as a database row.
                             Dim pg = WSPage.CreateNew
                             pg.Children.Add(p)
                             m_List.Add(New Object() {pg, p.Name.Value})
                           Next
                         End Sub)

          ' View models are built after the Await returns, on the UI thread.
          For Each row In m_List
            Dim vm = New WSCViewModel()
            vm.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background)
            vm.Load(row(0))
            vm.Name = row(1)

            m_VMList.Add(vm)
          Next
          icMacro.ItemsSource = m_VMList
        Catch ex As Exception
        End Try
      Case MacroSource.SQL
        Try
          ' The name filter is wrapped in "%" on both sides, so "abc" becomes "%abc%" and matches
          ' names that contain it.
          Await Task.Run(Sub() m_List.AddRange(DB.FillListSelector("%" & m_NameFilter & "%", m_PathFilter)))

          For Each row In m_List
            Dim vm = New WSCViewModel()
            vm.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background)
            vm.Load(row(0))
            vm.Name = row(1)

            m_VMList.Add(vm)
          Next
          icMacro.ItemsSource = m_VMList
        Catch ex As Exception
          ' Every exception shows the same German message, which says the database connection
          ' could not be established.
          ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Select

  End Sub
End Class
