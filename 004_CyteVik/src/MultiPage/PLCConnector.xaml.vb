' Steps through the PLC symbols on a list of drawing pages one at a time and lets the user connect
' each one to a data point row of the same type, delete it, or swap it for a library part.
' ShowDialog hands in the pages and candidate rows, Loaded sets up a page enumerator and a
' per-page part enumerator, and NextPart advances them, redrawing the preview and the filtered row
' list through FillUI and FillList. Connected rows move from m_Rows to m_RowResult, which
' ShowDialog returns when at least one was connected. Delete and Add steps are stacked in m_Action
' and reversed newest first by UnDo and DoAction, which walk both enumerators backwards.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports Teldatra.CadLib
Namespace MultiPage
Partial Public Class PLCConnector

    ''' <summary>
    ''' Preview model; FillUI reloads it with the current page and draws the current part's
    ''' highlight on top.
    ''' </summary>
    Private view As WSCViewModel = New WSCViewModel
    Private m_List As List(Of WSPage)

    ''' <summary>
    ''' PLC data of the current page, rebuilt by NextPart and UnDo whenever the page enumerator
    ''' moves.
    ''' </summary>
    Private m_PLCList As List(Of PLCData)
    ''' <summary>
    ''' Candidate rows not yet connected; ConnectRow's caller moves rows out of it into m_RowResult
    ''' and DoAction moves them back.
    ''' </summary>
    Private m_Rows As List(Of PLCDataPoint) = New List(Of PLCDataPoint)
    ''' <summary>
    ''' Bound to DPList, so FillList refills this same instance instead of replacing it.
    ''' </summary>
    Private m_FilteredRows As ObservableCollection(Of PLCDataPoint) = New ObservableCollection(Of PLCDataPoint)
    ''' <summary>
    ''' Connected rows in connection order, returned by ShowDialog.
    ''' </summary>
    Private m_RowResult As List(Of PLCDataPoint) = New List(Of PLCDataPoint)
    Private m_Enumerator As ITwoWayEnumerator(Of WSPage)
    Private m_PartEnumerator As ITwoWayEnumerator(Of PLCData)
    Private m_DeletedParts As List(Of WSPart) = New List(Of WSPart)
    ''' <summary>
    ''' The page each entry of m_DeletedParts was deleted from.
    ''' </summary>
    Private m_DeletedPages As List(Of WSPage) = New List(Of WSPage)
    ''' <summary>
    ''' Undo history, newest last. Each Delete pairs with the last entries of m_DeletedParts and
    ''' m_DeletedPages and each Add with the last entry of m_RowResult, so these lists must grow and
    ''' shrink together.
    ''' </summary>
    Private m_Action As List(Of UserAction) = New List(Of UserAction)

    Private Enum UserAction
        None
        Delete
        Add
    End Enum

    ''' <summary>
    ''' When set, these ranges are used for every ID assignment instead of each page's own ranges.
    ''' </summary>
    Private m_AOKRanges As List(Of AOKRange)
    ''' <summary>
    ''' Cleared on the first activation so the cursor is moved only once.
    ''' </summary>
    Protected m_PendingCursor As Boolean = True

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        btnBezug.IsChecked = My.Settings.PLCConIdSort
        ' Gives the preview the drawing-area colour from the shared system colour table.
        view.Background = WSDataObject.SystemColors(SystemColorType.DesignAere)
    End Sub


    ''' <summary>
    ''' Shows nothing and returns Nothing unless both inputs are given and the page list is not
    ''' empty. Cancel, or finishing without a single connection, also returns Nothing.
    ''' </summary>
    Public Overloads Function ShowDialog(list As List(Of WSPage), rows As IEnumerable(Of PLCDataPoint), Optional OverrideAOKRanges As List(Of AOKRange) = Nothing) As List(Of PLCDataPoint)
        If list IsNot Nothing AndAlso rows IsNot Nothing AndAlso list.Any Then
            m_List = list
            m_AOKRanges = OverrideAOKRanges
            ' Rows are appended, so calling this twice on the same window keeps the rows of the
            ' first call.
            m_Rows.AddRange(rows)

            If MyBase.ShowDialog Then
                Return m_RowResult
            End If
        End If
        Return Nothing
    End Function

    Private Sub PLCConnector_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Stores the ID-sort toggle so the next dialog opens with the same sort mode.
        My.Settings.PLCConIdSort = btnBezug.IsChecked.Value
        My.Settings.Save()
    End Sub

    Private Sub PLCConnector_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If m_List IsNot Nothing Then
            m_Enumerator = TwoWayEnumeratorHelper.GetTwoWayEnumerator(m_List)
            ' Starting with an empty part list makes the first NextPart fall through to loading
            ' the first page.
            m_PartEnumerator = TwoWayEnumeratorHelper.GetTwoWayEnumerator(New List(Of PLCData))
            Preview.DataContext = view
            DPList.ItemsSource = m_FilteredRows
            NextPart()
        End If
    End Sub


    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If DPList.SelectedItem IsNot Nothing Then
            If m_PartEnumerator.Current IsNot Nothing Then
                Dim row = CType(DPList.SelectedItem, PLCDataPoint)
                ' NextPart runs whether or not the row was connected, so on a data type mismatch
                ' the part is passed over and no Add is recorded.
                If ConnectRow(row, m_PartEnumerator.Current) Then


                    Dim Page = m_Enumerator.Current
                    row.BLATT = Page.Id.GetPageId
                    ' Horizontal position scaled to tenths of the page width, e.g. X 100 on a page
                    ' 420 wide gives 100 × 10 / 420 ≈ 2.38, which CInt rounds to 2.
                    row.XPFAD = CInt((CType(m_PartEnumerator.Current.Part, WSDataObject)).Position.X * 10.0# / Page.WSPageSize.X)
                    m_RowResult.Add(row)
                    m_Rows.Remove(row)

                    m_Action.Add(UserAction.Add)
                    btnUndo.IsEnabled = True
                End If
                NextPart()
            End If
        End If
    End Sub

    Private Sub btnDel_Click(sender As Object, e As RoutedEventArgs) Handles btnDel.Click
        ' The part is taken off the page at once; its page is kept alongside so undo can put it
        ' back on the right page.
        m_Enumerator.Current.Children.Remove(m_PartEnumerator.Current.Part)
        m_DeletedParts.Add(m_PartEnumerator.Current.Part)
        m_DeletedPages.Add(m_Enumerator.Current)

        m_Action.Add(UserAction.Delete)
        btnUndo.IsEnabled = True
        NextPart()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' With no result set, the base ShowDialog does not report True, so the overload returns
        ' Nothing and drops rows connected so far.
        Me.DialogResult = Nothing
        Me.Close()
    End Sub

    Private Sub btnUndo_Click(sender As Object, e As RoutedEventArgs) Handles btnUndo.Click
        UnDo()
    End Sub

    Private Sub btnChangeDP_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeDP.Click
        Try
            Dim dlg = New Microsoft.Win32.OpenFileDialog()
            ' Library files are expected under the application's SPS folder.
            dlg.InitialDirectory = IO.Path.Combine(Config.ApplicationPath, "SPS")
            dlg.Filter = "Bibliotheken|*.bib"
            If dlg.ShowDialog(Me) Then
                Dim sel As MacroSelector = New MacroSelector(Me)
                sel.NameFilter = "%"
                Dim page As WSPage = Nothing
                Dim name As String = Nothing
                If sel.ShowDialog("Bauteilwechsel", dlg.FileName, page, name, MacroSelector.UserInputOptions.None) Then
                    Dim plc = page.GetPLCData()

                    If plc IsNot Nothing Then
                        If plc.Count > 0 Then
                            ' The chosen macro page is kept as bytes so the other button can
                            ' repeat the same swap without asking again.
                            btnChangeDPToLast.Tag = page.ToArray()
                            If m_PartEnumerator.Current IsNot Nothing Then
                                ' The swap needs a transfer pin on both the old and the new part;
                                ' otherwise the page is left unchanged.
                                Dim transferPin = m_PartEnumerator.Current.Part.Pins.Where(Function(x) x.Mode = WSPin.PinMode.Transfer)
                                If transferPin.Any Then
                                    Dim part = plc.First.Part
                                    Dim transferPin2 = part.Pins.Where(Function(x) x.Mode = WSPin.PinMode.Transfer)
                                    If transferPin2.Any Then
                                        Dim distance = transferPin.First.AbsolutePosition.Relative(transferPin2.First.AbsolutePosition)
                                        ' Shifts the new part by the offset between the first
                                        ' transfer pin of each part so the two line up.
                                        part.Move(distance)
                                        ' The new part takes the old one's place in the page's
                                        ' child list, so drawing order is kept. This swap is not
                                        ' put on the undo history.
                                        m_Enumerator.Current.Children(m_Enumerator.Current.Children.IndexOf(m_PartEnumerator.Current.Part)) = plc.First.Part
                                        m_PartEnumerator.ReplaceCurrent(plc.First)
                                        FillUI()
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Bauteilwechsel fehlgeschlagen")
        End Try
    End Sub

    Private Sub btnChangeDPToLast_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeDPToLast.Click

        Try
            If btnChangeDPToLast.Tag IsNot Nothing Then
                Dim mstream As New IO.MemoryStream(CType(btnChangeDPToLast.Tag, Byte()))
                ' A fresh page is read from the stored bytes each time, so each swap places its
                ' own part objects rather than reusing an earlier one.
                Dim page = WSPage.Open(mstream)
                mstream.Close()
                Dim plc = page.GetPLCData()

                If plc IsNot Nothing AndAlso plc.Count > 0 Then
                    If m_PartEnumerator.Current IsNot Nothing Then
                        Dim transferPin = m_PartEnumerator.Current.Part.Pins.Where(Function(x) x.Mode = WSPin.PinMode.Transfer)
                        If transferPin.Any Then
                            Dim part = plc.First.Part
                            Dim transferPin2 = part.Pins.Where(Function(x) x.Mode = WSPin.PinMode.Transfer)
                            If transferPin2.Any Then
                                Dim distance = transferPin.First.AbsolutePosition.Relative(transferPin2.First.AbsolutePosition)
                                part.Move(distance)
                                m_Enumerator.Current.Children(m_Enumerator.Current.Children.IndexOf(m_PartEnumerator.Current.Part)) = plc.First.Part
                                m_PartEnumerator.ReplaceCurrent(plc.First)
                                FillUI()
                            End If
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Bauteilwechsel fehlgeschlagen")
        End Try
    End Sub


    ''' <summary>
    ''' Returns False with nothing changed when the types differ. On a match it copies text and
    ''' symbol from the row onto the part, marks both as used, gives the part an ID from the row's
    ''' reference and its position within the AOK ranges, and copies pin data.
    ''' </summary>
    Private Function ConnectRow(ByVal Row1 As PLCDataPoint, ByVal Row2 As PLCData) As Boolean
        If Row2.DataType = Row1.DataType Then
            Dim AOKRanges As List(Of AOKRange)
            If m_AOKRanges IsNot Nothing Then
                AOKRanges = m_AOKRanges
            Else
                AOKRanges = m_Enumerator.Current.GetAOKRanges()
            End If

            If String.IsNullOrWhiteSpace(Row1.KOMTEXT) Then
                Dim dlg = New UserInputEx(Me)
                Dim text = String.Empty
                ' If the user cancels, the part gets an empty value and the row keeps its empty
                ' text.
                If dlg.ShowDialog("Datenpunkt ohne Text", "Bitte Kommentartext eingeben:", "", text, UserInput.UserInputOptions.TextInput Or UserInput.UserInputOptions.Show_VK_KEY) Then
                    ' Text typed here is cut to 49 characters before it is written to both the row
                    ' and the part.
                    text = text.Truncate(49)
                    Row1.KOMTEXT = text
                    Row2.Value = text
                Else
                    Row2.Value = ""
                End If
            Else
                Row2.Value = Row1.KOMTEXT
            End If

            If Row1.SYMTEXT Is Nothing Then
                Row2.Symbol = String.Empty
            Else
                Row2.Symbol = Row1.SYMTEXT
            End If

            Row1.ISTDA = True
            Row2.Selected = True

            Row2.Part.Id.SetIdByPosition(Row1.BEZUG, Row2.Part.Position, AOKRanges)
            Row2.SetPinData(Row1)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' When the current page has no further parts, moves to the next page and calls itself again. A
    ''' page without PLC data keeps the exhausted enumerator, so the recursive call moves straight
    ''' on to the following page. Once no pages are left, the dialog closes with True only if
    ''' something was connected.
    ''' </summary>
    Private Sub NextPart()

        If m_PartEnumerator.MoveNext() Then
            FillUI()
        Else
            If m_Enumerator.MoveNext Then
                m_PLCList = m_Enumerator.Current.GetPLCData
                If m_PLCList IsNot Nothing Then
                    m_PartEnumerator = TwoWayEnumeratorHelper.GetTwoWayEnumerator(m_PLCList)
                End If
                NextPart()
            Else
                Me.DialogResult = m_RowResult.Any()
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sort key for text mode: rows without text get a run of z's so they sort after rows that have
    ''' text.
    ''' </summary>
    Private Function Sort(ByVal Row As PLCDataPoint) As String
        If String.IsNullOrEmpty(Row.KOMTEXT) Then
            Return "zzzzzzzzzzzz"
        Else
            Return Row.KOMTEXT
        End If
    End Function

    ''' <summary>
    ''' Undoes the newest history entry. It first steps back one part on the current page. If that
    ''' is not possible, it searches earlier pages for the last one with PLC data and places the
    ''' part enumerator on its last part. The action is then reversed at that position.
    ''' </summary>
    Private Function UnDo() As Boolean

        If m_Action.Count = 0 Then
            Return False
        Else

            If m_Action.Last = UserAction.None Then
                ' A None entry is only dropped; the method then returns False.
                m_Action.Remove(m_Action.Last)
            Else
                If m_PartEnumerator.MovePrevious() Then
                    Return DoAction()
                Else
                    Dim Page = m_Enumerator.Current
                    Do While m_Enumerator.MovePrevious()

                        m_PLCList = m_Enumerator.Current.GetPLCData
                        ' A symbol deleted from this page is no longer on it, so its data is added
                        ' last, where undo puts the symbol back and the part enumerator ends.
                        If m_Action.Last = UserAction.Delete AndAlso m_Enumerator.Current Is m_DeletedPages.Last Then
                            m_PLCList = If(m_PLCList, New List(Of PLCData))
                            m_PLCList.AddRange(m_Enumerator.Current.GetPLCData(m_DeletedParts.Last))
                        End If
                        If m_PLCList IsNot Nothing Then
                            m_PartEnumerator = TwoWayEnumeratorHelper.GetTwoWayEnumerator(m_PLCList)
                            ' Runs the new enumerator to its end so the undo acts on the page's
                            ' last part.
                            While m_PartEnumerator.MoveNext
                            End While
                            Return DoAction()
                        End If
                    Loop
                    ' No earlier page had data, so the page enumerator is walked forward again to
                    ' the page where the search began.
                    Do While m_Enumerator.Current IsNot Page

                        If Not m_Enumerator.MoveNext() Then
                            Exit Do
                        End If
                    Loop
                    m_PLCList = m_Enumerator.Current.GetPLCData
                    ' Restarts that page at its first part and disables undo, since nothing
                    ' further back can be reversed.
                    m_PartEnumerator = TwoWayEnumeratorHelper.GetTwoWayEnumerator(m_PLCList)
                    m_PartEnumerator.MoveNext()
                    btnUndo.IsEnabled = False
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reverses the newest history entry at the enumerators' current position, pops it, and
    ''' redraws. It returns False only for an entry that is neither Delete nor Add.
    ''' </summary>
    Private Function DoAction() As Boolean

        Select Case m_Action.Last
            Case UserAction.Delete
                ' The part goes back onto the page that is current after UnDo's repositioning,
                ' appended at the end of the child list rather than at its old index.
                m_Enumerator.Current.Children.Add(m_DeletedParts.Last)
                m_DeletedParts.Remove(m_DeletedParts.Last)
                m_DeletedPages.RemoveAt(m_DeletedPages.Count - 1)
                m_Action.RemoveAt(m_Action.Count - 1)
                btnUndo.IsEnabled = m_Action.Any

            Case UserAction.Add
                Dim Row = m_RowResult.Last()
                ' Clears what btnOK_Click and ConnectRow wrote to the row and returns it to the
                ' candidates.
                Row.BLATT = Nothing
                Row.XPFAD = Nothing
                Row.ISTDA = False
                m_RowResult.Remove(Row)
                m_Rows.Add(Row)

                m_Action.RemoveAt(m_Action.Count - 1)
                btnUndo.IsEnabled = m_Action.Any

            Case Else
                Return False

        End Select
        FillUI()
        Return True
    End Function


    Private Sub FillUI()
        view.Load(m_Enumerator.Current)
        ' Highlight elements are added after Load, so they sit on top of the freshly loaded page.
        Dim subElements = m_PartEnumerator.Current.Part.Highlight
        If subElements IsNot Nothing Then
            For Each subElement In subElements
                view.Content.Children.Add(subElement)
            Next
        End If

        FillList()
    End Sub


    Private Sub FillList()

        ' Only rows whose PNAME starts with the part's data type, compared ordinally, are listed;
        ' e.g. type "BE" matches "BE12" but not "be12".
        Dim currentType As String = m_PartEnumerator.Current.DataType
        Dim rows As IOrderedEnumerable(Of PLCDataPoint)
        ' These queries are deferred, so an error in them is thrown inside the loop below and is
        ' caught there.
        If txtFilter.Text.Length > 0 Then
            ' The text filter is a case-insensitive substring match on KOMTEXT, and rows without
            ' text are dropped while a filter is set. Text mode sorts by text, then by reference
            ' ID, then by PNAME; otherwise rows are sorted by reference ID and then PNAME.
            If btnText.IsChecked = True Then
                rows = m_Rows.Where(Function(x) x.KOMTEXT IsNot Nothing AndAlso x.KOMTEXT.ToUpper.Contains(txtFilter.Text.ToUpper) AndAlso (x.PNAME.StartsWith(currentType, StringComparison.Ordinal))).Select(Function(x) x).OrderBy(Function(x) Sort(x)).ThenBy(Function(x) x.BEZUG.BuildIdSort).ThenBy(Function(x) x.PNAME)
            Else
                rows = m_Rows.Where(Function(x) x.KOMTEXT IsNot Nothing AndAlso x.KOMTEXT.ToUpper.Contains(txtFilter.Text.ToUpper) AndAlso (x.PNAME.StartsWith(currentType, StringComparison.Ordinal))).Select(Function(x) x).OrderBy(Function(x) x.BEZUG.BuildIdSort).ThenBy(Function(x) x.PNAME)
            End If
        Else
            If btnText.IsChecked = True Then
                rows = m_Rows.Where(Function(x) x.PNAME.StartsWith(currentType, StringComparison.Ordinal)).Select(Function(x) x).OrderBy(Function(x) Sort(x)).ThenBy(Function(x) x.BEZUG.BuildIdSort).ThenBy(Function(x) x.PNAME)
            Else
                rows = m_Rows.Where(Function(x) x.PNAME.StartsWith(currentType, StringComparison.Ordinal)).Select(Function(x) x).OrderBy(Function(x) x.BEZUG.BuildIdSort).ThenBy(Function(x) x.PNAME)
            End If
        End If

        ' These queries are evaluated only in the loop, so the list is cleared before m_Rows is
        ' actually read.
        m_FilteredRows.Clear()
        Try
            For Each row In rows
                m_FilteredRows.Add(row)
            Next
        Catch ex As Exception
            ErrorMsg.Show(ex, "Beim Filtern der Datenpunkte ist ein Fehler aufgetreten")
        End Try
    End Sub

    Private Sub Sortmode_Checked(sender As Object, e As RoutedEventArgs)
        ' Checked can fire from the constructor's IsChecked assignment, before Loaded creates the
        ' part enumerator.
        If m_PartEnumerator IsNot Nothing Then FillList()
    End Sub

    ''' <summary>
    ''' Win32 index of the window style word and the style bits for the maximize and minimize
    ''' buttons.
    ''' </summary>
    Private Const GWL_STYLE As Integer = -16
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    ''' <summary>
    ''' The dialog is answered through its own buttons, so the title bar keeps only Close.
    ''' </summary>
    Private Sub HideButtons(sender As Object, e As EventArgs)
        ' The handle is only valid once the native window exists, so this must run after it has
        ' been created.
        Dim hWnd = New Interop.WindowInteropHelper(Me).Handle
        ' Reads the style, clears both button bits and writes it back, keeping every other style
        ' bit.
        SetWindowLong(hWnd, GWL_STYLE, GetWindowLong(hWnd, GWL_STYLE) And Not (WS_MAXIMIZEBOX Or WS_MINIMIZEBOX))
    End Sub

    Private Sub Me_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If m_PendingCursor Then
            m_PendingCursor = False
            ' Centre of the data point list in screen coordinates, so the cursor starts over the
            ' list the user picks from.
            Dim p = DPList.PointToScreen(New Point(DPList.ActualWidth / 2.0#, DPList.ActualHeight / 2.0#))
            Native.SetCursorPos(CInt(p.X), CInt(p.Y))
        End If
    End Sub

End Class
End Namespace
