' A WPF tool window that shows and edits page and part text properties in four data-bound areas:
' the variable grid, the text grid, the page mode and the page size. UpdateToolBox rebuilds their
' view models from the shared WSCViewModel's current page and last selection. Before rebinding, it
' detaches PropertyChanged handlers from the old view models, so that edits reach outside code
' only through ToolboxPropertyChanged. The text-mode list chooses which text line of the parts the
' text grid shows. Ctrl+V and Ctrl+U in that grid fill the selected rows from tab-separated
' clipboard text or from the first selected row.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Public Class PageProperties
    Inherits WindowBase

    ''' <summary>
    ''' Supplies Page and LastSelection. It is set only by the public constructor, so it is still
    ''' Nothing while the private constructor runs, which is why lstTextMode_SelectionChanged checks
    ''' it.
    ''' </summary>
    Private wsc As WSCViewModel

    ''' <summary>
    ''' Raised again for every PropertyChanged of a view model bound in this window, keeping the
    ''' original sender, so outside code can react to edits without subscribing to each view model.
    ''' </summary>
    Public Event ToolboxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)


    ''' <summary>
    ''' Runs the private constructor first, so the controls and lists exist before the view model is
    ''' stored.
    ''' </summary>
    Public Sub New(VM As WSCViewModel)
        Me.New()
        wsc = VM

    End Sub

    ''' <summary>
    ''' Setting SelectedIndex here fires lstTextMode_SelectionChanged while wsc is still Nothing, so
    ''' no grid is filled until UpdateToolBox is called.
    ''' </summary>
    Private Sub New()
        InitializeComponent()

        ' Maps each display label to a text line of a part. Insertion order gives the list order,
        ' and the selected pair's Value is what both UpdateToolBox overloads pass on.
        Dim TextModes As New Dictionary(Of String, TextParameters)
        TextModes.Add("Funktionstext", TextParameters.FunctionLine)
        TextModes.Add("Zusatztext 1", TextParameters.SubLine1)
        TextModes.Add("Zusatztext 2", TextParameters.SubLine2)
        TextModes.Add("Zusatztext 3", TextParameters.SubLine3)
        TextModes.Add("Zusatztext 4", TextParameters.SubLine4)
        TextModes.Add("Zusatztext 5", TextParameters.SubLine5)
        TextModes.Add("Zusatztext 6", TextParameters.SubLine6)
        TextModes.Add("Zusatztext 7", TextParameters.SubLine7)
        TextModes.Add("Zusatztext 8", TextParameters.SubLine8)
        lstTextMode.ItemsSource = TextModes
        lstTextMode.SelectedIndex = 0
        ' The selected value of lstLineBreak is parsed as the line length whenever the filter
        ' wraps text.
        lstLineBreak.SelectedIndex = 1

    End Sub

    Private Sub PageProperties_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    ''' <summary>
    ''' Full rebuild. Handlers come off the lists that are still bound before anything new is bound.
    ''' Without this, replaced view models would keep forwarding changes and remain referenced by
    ''' this window.
    ''' </summary>
    Public Sub UpdateToolBox()

        Dim Page As WSPage = wsc.Page
        ' On the first call nothing is bound yet, so the list is Nothing and the loop is skipped.
        Dim Lst As IEnumerable(Of INotifyPropertyChanged) = VarGrid.DataContext

        If Lst IsNot Nothing Then
            For Each elem As INotifyPropertyChanged In Lst
                RemoveHandler elem.PropertyChanged, AddressOf OnToolboxPropertyChanged
            Next
        End If
        Lst = TextGrid.DataContext

        If Lst IsNot Nothing Then
            For Each elem As INotifyPropertyChanged In Lst
                RemoveHandler elem.PropertyChanged, AddressOf OnToolboxPropertyChanged
            Next
        End If

        Dim pst As INotifyPropertyChanged = PageSize.DataContext
        If pst IsNot Nothing Then RemoveHandler pst.PropertyChanged, AddressOf OnToolboxPropertyChanged

        ' With no page, all four areas are cleared and no handlers are attached.
        If Page Is Nothing Then
            VarGrid.DataContext = Nothing
            TextGrid.DataContext = Nothing
            PageMode.DataContext = Nothing
            PageSize.DataContext = Nothing
            Exit Sub
        End If

        Dim NewLst As IEnumerable(Of INotifyPropertyChanged) = PageTextViewModel.GetListFromPage(Page)
        For Each elem In NewLst
            AddHandler elem.PropertyChanged, AddressOf OnToolboxPropertyChanged
        Next
        VarGrid.DataContext = NewLst

        ' A non-empty selection limits the text grid to the selected parts; otherwise it is built
        ' from the page as a whole.
        If wsc.LastSelection.Any Then
            NewLst = PartTextViewModel.GetElementFromParts(wsc.LastSelection.OfType(Of WSPart), CType(lstTextMode.SelectedItem, KeyValuePair(Of String, TextParameters)).Value)
        Else
            NewLst = PartTextViewModel.GetElementFromPage(Page, CType(lstTextMode.SelectedItem, KeyValuePair(Of String, TextParameters)).Value)
        End If

        For Each elem In NewLst
            AddHandler elem.PropertyChanged, AddressOf OnToolboxPropertyChanged
        Next
        TextGrid.DataContext = NewLst
        ' No handler is attached to the page-mode view model, so its changes are not forwarded
        ' through ToolboxPropertyChanged.
        PageMode.DataContext = New PageTypeViewModel(Page)

        Dim PVM As New PageSizeViewModel(Page)
        PageSize.DataContext = PVM
        AddHandler PVM.PropertyChanged, AddressOf OnToolboxPropertyChanged

    End Sub

    ''' <summary>
    ''' Rebuilds only the text grid for the given parts and leaves the other three areas and their
    ''' handlers untouched. A Nothing list clears the grid.
    ''' </summary>
    Public Sub UpdateToolBox(List As IEnumerable(Of WSPart))

        Dim Lst As IEnumerable(Of INotifyPropertyChanged) = TextGrid.DataContext

        If Lst IsNot Nothing Then
            For Each elem As INotifyPropertyChanged In Lst
                RemoveHandler elem.PropertyChanged, AddressOf OnToolboxPropertyChanged
            Next
        End If

        If List Is Nothing Then
            TextGrid.DataContext = Nothing
            Exit Sub
        End If

        Dim NewLst As IEnumerable(Of INotifyPropertyChanged) = PartTextViewModel.GetElementFromParts(List, CType(lstTextMode.SelectedItem, KeyValuePair(Of String, TextParameters)).Value)

        For Each elem In NewLst
            AddHandler elem.PropertyChanged, AddressOf OnToolboxPropertyChanged
        Next
        TextGrid.DataContext = NewLst
    End Sub

    ''' <summary>
    ''' Every AddHandler and RemoveHandler in this class uses this one method, so each removal
    ''' matches the earlier addition.
    ''' </summary>
    Private Sub OnToolboxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ToolboxPropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reacts only when Control is the sole modifier; Ctrl+Shift+V, for example, falls through to
    ''' the grid's default handling.
    ''' </summary>
    Private Sub TextGrid_KeyDown(sender As Object, e As KeyEventArgs) Handles TextGrid.KeyDown

        If Keyboard.Modifiers <> ModifierKeys.Control Then Exit Sub
        Try
            Select Case e.Key
                Case Key.V
                    e.Handled = True
                    'Paste
                    'aus der Zwischenablage alles übernehmen

                    Dim lst As String() = CType(Clipboard.GetData(DataFormats.Text), String).Split(ControlChars.Lf)
                    ' Clipboard lines are split on tabs, and a trailing CR left from CR LF line
                    ' ends is cut off each cell. Rows whose cells are all empty are dropped. For
                    ' example, "A<Tab>B<CR><LF>" plus the empty piece after the last LF gives one
                    ' row {"A","B"}.
                    Dim lst2 = lst.Select(Function(row)
                                              Return row.Split(ControlChars.Tab).Select(Function(cell)
                                                                                            If cell.Length > 0 AndAlso cell(cell.Length - 1) = vbCr Then
                                                                                                Return cell.Substring(0, cell.Length - 1)
                                                                                            Else
                                                                                                Return cell
                                                                                            End If
                                                                                        End Function).ToArray

                                          End Function).Where(Function(elem) elem.Any(Function(x) x.Length > 0)).ToArray
                    ' Nothing to paste once empty rows are removed.
                    If lst2.Count <= 0 Then Exit Sub

                    ' The target is a contiguous block starting at the topmost selected row, as
                    ' long as the number of selected items, and ending at the last row.
                    Dim startIdx As Integer = TextGrid.SelectedCells.Min(Function(c) TextGrid.Items.IndexOf(c.Item))
                    Dim nbrRows As Integer = TextGrid.SelectedItems.Count
                    ' Row objects are read from the generated row containers, starting at startIdx
                    ' and cut off at the end of the grid.
                    Dim grd As PartTextViewModel() =
                                 Enumerable.Range(
                                        startIdx,
                                        Math.Min(TextGrid.Items.Count - startIdx, nbrRows)
                                    ).Select(Function(rowIndex) DirectCast(DirectCast(TextGrid.ItemContainerGenerator.ContainerFromIndex(rowIndex), DataGridRow).Item, PartTextViewModel)).Where(Function(a) a IsNot Nothing).ToArray

                    ' The column count of the first pasted row picks the layout. One column is the
                    ' text itself. Four columns take the text from the third. Five columns also
                    ' read visibility from the second and font size from the fifth. Any other
                    ' count pastes nothing.
                    Dim nbrCells = lst2.First.Count
                    Select Case nbrCells
                        Case 1
                            For i As Integer = 0 To grd.Length - 1
                                ' Pasted rows repeat when the target block is longer: two rows
                                ' pasted onto five targets use rows 0, 1, 0, 1, 0.
                                Dim row As String() = lst2(i Mod lst2.Length)
                                ' When the filter box is ticked, pasted text is wrapped with the
                                ' chosen line length before it is stored.
                                If chkFilter.IsChecked Then
                                    Dim nbr As Integer = 10
                                    Integer.TryParse(lstLineBreak.SelectedValue, nbr)
                                    grd(i).Text = If(row.Length >= 1, StringExtension.BreakLineEx(row(0), nbr), "")
                                Else
                                    grd(i).Text = If(row.Length >= 1, row(0), "")
                                End If
                            Next
                            'Text
                        Case 4
                            For i As Integer = 0 To grd.Length - 1
                                Dim row As String() = lst2(i Mod lst2.Length)
                                If chkFilter.IsChecked Then
                                    Dim nbr As Integer = 10
                                    Integer.TryParse(lstLineBreak.SelectedValue, nbr)
                                    grd(i).Text = If(row.Length >= 3, StringExtension.BreakLineEx(row(2), nbr), "")
                                Else
                                    grd(i).Text = If(row.Length >= 3, row(2), "")
                                End If

                            Next
                        Case 5
                            For i As Integer = 0 To grd.Length - 1
                                Dim row As String() = lst2(i Mod lst2.Length)
                                ' The second column must parse as a Boolean. A row with fewer than
                                ' four cells keeps the current visibility.
                                grd(i).IsVisible = If(row.Length >= 4, CBool(row(1)), grd(i).IsVisible)
                                grd(i).Text = If(row.Length >= 4, row(2), "")
                                ' The fifth column is parsed as a byte and looked up among the
                                ' FontSizes keys. No match leaves the font size unchanged.
                                Dim fsz = If(row.Length >= 5, FontSizeValuePair.FontSizes.FirstOrDefault(Function(x) x.Key = CByte(row(4))), Nothing)
                                If fsz IsNot Nothing Then grd(i).FontSize = fsz
                            Next
                        Case Else
                    End Select

                ' Ctrl+U copies the text of the first target row into every other row of the
                ' block. With fewer than two rows nothing changes.
                Case Key.U
                    e.Handled = True
                    Dim startIdx As Integer = TextGrid.SelectedCells.Min(Function(c) TextGrid.Items.IndexOf(c.Item))
                    Dim nbrRows As Integer = TextGrid.SelectedItems.Count
                    Dim grd As PartTextViewModel() =
                                 Enumerable.Range(
                                        startIdx,
                                        Math.Min(TextGrid.Items.Count - startIdx, nbrRows)
                                    ).Select(Function(rowIndex) DirectCast(DirectCast(TextGrid.ItemContainerGenerator.ContainerFromIndex(rowIndex), DataGridRow).Item, PartTextViewModel)).Where(Function(a) a IsNot Nothing).ToArray

                    If grd.Length <= 1 Then Exit Sub
                    For i As Integer = 1 To grd.Length - 1
                        grd(i).Text = grd(0).Text
                    Next


            End Select

        Catch ex As Exception
            ' Any failure during pasting, such as a cell that is not a Boolean or a byte, is
            ' reported in a message instead of leaving the key handler.
            ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")

        End Try

    End Sub

    ''' <summary>
    ''' Changing the text line rebuilds only the text grid. It uses the last selection if there is
    ''' one, otherwise the parts on the page.
    ''' </summary>
    Private Sub lstTextMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstTextMode.SelectionChanged
        If wsc IsNot Nothing Then
            If wsc.LastSelection.Count > 0 Then
                UpdateToolBox(wsc.LastSelection.OfType(Of WSPart))
            Else
                ' With no selection, all parts on the page are listed. With no page open the list is
                ' Nothing, which clears the grid.
                UpdateToolBox(wsc.Page?.Children.OfType(Of WSPart))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds all four areas from the current page and selection.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click
        UpdateToolBox()
    End Sub

    ''' <summary>
    ''' Ticking the box wraps the text of the rows selected at that moment. Rows selected later
    ''' change only through pasting.
    ''' </summary>
    Private Sub chkFilter_Checked(sender As Object, e As RoutedEventArgs) Handles chkFilter.Checked


        Dim lst As IList = TextGrid.SelectedItems
        Dim nbr As Integer = 10

        Integer.TryParse(lstLineBreak.SelectedValue, nbr)
        For Each pt As PartTextViewModel In lst
            pt.Text = StringExtension.BreakLineEx(pt.Text, nbr)
        Next

    End Sub

    ''' <summary>
    ''' Unwraps by turning each CR LF pair into a space, so "ab&lt;CR&gt;&lt;LF&gt;cd" becomes "ab
    ''' cd". A lone LF or CR stays.
    ''' </summary>
    Private Sub chkFilter_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkFilter.Unchecked

        Dim lst As IList = TextGrid.SelectedItems
        For Each pt As PartTextViewModel In lst
            pt.Text = pt.Text.Replace(ControlChars.CrLf, " ")
        Next
    End Sub
End Class
