' Gives a TextBox a history of submitted texts, one list per HistoryID, shared by every box in the
' process and kept newest first in a static dictionary. Slot 0 of each list is a placeholder for
' the box's own current text: Initialize inserts it, Loaded fills it, Unloaded or a HistoryID
' change removes it, and Submit inserts new entries after it at slot 1. PageUp/PageDown and the
' mouse wheel step m_ListPos through the list and show it in a tooltip ListView bound to that same
' list. With Ctrl held, the same inputs step the text's trailing number instead, and Ctrl+Right
' applies replacement rows read once from replacements.xml. RecentTextColumn uses the box as a
' DataGrid cell editor and submits on commit.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Teldatra.WinUI
Imports Teldatra.Model

Public Class RecentBox
    Inherits TextBox

    ''' <summary>
    ''' One list per HistoryID, shared by all instances, with the placeholder at index 0 and
    ''' submitted entries after it, newest first. The String.Empty list is created in the shared
    ''' constructor and other keys on first use in HistoryID.
    ''' </summary>
    Private Shared m_History As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Each row is the inner texts of one element's children, in document order; elements without
    ''' children add no row.
    ''' </summary>
    Private Shared m_RepList As New List(Of List(Of String))

    Public Property HistoryID As String
        Get
            Return m_HistoryID
        End Get
        Set(value As String)
            If m_HistoryID = value Then Return
            ' Drops this box's placeholder from the old list before switching, so that list keeps
            ' only submitted entries.
            If m_HasPlaceholder Then m_History(m_HistoryID).RemoveAt(0)
            m_HistoryID = value
            If Not m_History.ContainsKey(m_HistoryID) Then m_History(m_HistoryID) = New List(Of String)
            ' Initialize rebinds the tooltip to the new list and inserts a fresh placeholder
            ' there.
            Initialize()
        End Set
    End Property

    Public ReadOnly Property LastText As String
        Get
            ' Index 1 holds the most recent Submit because index 0 is the placeholder; when only
            ' the placeholder is present the result is empty.
            If m_History(m_HistoryID).Count > 1 Then
                Return m_History(m_HistoryID)(1)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Position shown in the box: 0 is the placeholder (the text being edited), and higher values
    ''' are older entries.
    ''' </summary>
    Private m_ListPos As Integer = 0
    Private m_List As ListView
    ''' <summary>
    ''' Digit width for Ctrl stepping; 0 means not yet measured, so the next Ctrl step takes it from
    ''' the current text's last numeric part. Browsing history resets it to the new entry's width.
    ''' </summary>
    Private m_TargetPadWidth As Integer = 0

    Private m_HistoryID As String = String.Empty
    ''' <summary>
    ''' True while slot 0 of the list is this box's placeholder.
    ''' </summary>
    Private m_HasPlaceholder As Boolean

    ''' <summary>
    ''' Takes the UITextTip tooltip from the UserInputDic resources, binds its ListView to the
    ''' current list and adds an empty placeholder at slot 0; it also resets AutoSelect to True.
    ''' </summary>
    Private Sub Initialize()
        Dim aUserInputResource = New Uri("/CyteVik;component/UI/UserInputDic.xaml", UriKind.Relative)
        Me.Resources = CType(Application.LoadComponent(aUserInputResource), ResourceDictionary)
        AutoSelect = True
        Dim TextTip = CType(Me.Resources("UITextTip"), ToolTip)
        Me.ToolTip = TextTip
        ' Starts collapsed; only history browsing makes it visible and opens it.
        TextTip.Visibility = Visibility.Collapsed
        TextTip.PlacementTarget = Me
        TextTip.Placement = Controls.Primitives.PlacementMode.Left
        TextTip.DataContext = m_History(m_HistoryID)
        Me.SetValue(ToolTipService.ShowDurationProperty, 1000)
        m_List = CType(TextTip.Content, ListView)

        m_History(m_HistoryID).Insert(0, String.Empty)
        m_HasPlaceholder = True
        ' Caps the list at 19: a full list of 19 becomes 20 after the insert, and the oldest entry
        ' at index 19 is dropped. Each call removes at most one entry.
        If m_History(m_HistoryID).Count > 19 Then m_History(m_HistoryID).RemoveAt(19)
        m_List.SelectedIndex = m_ListPos
    End Sub

    Shared Sub New()
        m_History(String.Empty) = New List(Of String)
        ' Any failure (missing file, bad XML, no replacements root) is swallowed, leaving
        ' m_RepList with the rows read so far, possibly none, so Ctrl+Right then changes nothing.
        Try
            Dim aDoc As New Xml.XmlDocument
            ' With no resolver, loading does not fetch external entities or DTDs.
            aDoc.XmlResolver = Nothing
            Dim aStream = Application.GetContentStream(New Uri("/replacements.xml", UriKind.Relative)).Stream
            aDoc.Load(aStream)
            Dim aChildren = aDoc("replacements").ChildNodes
            For Each aChild As Xml.XmlNode In aChildren
                Dim aRep As New List(Of String)
                For Each aSub As Xml.XmlNode In aChild.ChildNodes
                    aRep.Add(aSub.InnerText)
                Next
                If aRep.Count > 0 Then m_RepList.Add(aRep)
            Next
            aStream.Close()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()
        ' Runs with the empty HistoryID, so a new box uses the String.Empty history until
        ' HistoryID is set.
        Initialize()
    End Sub

    ''' <summary>
    ''' When True, every text change from stepping or replacement selects all the text; otherwise
    ''' the caret moves to the end.
    ''' </summary>
    Property AutoSelect As Boolean
    Property MultiEdit

    ''' <summary>
    ''' Moves Text to slot 1, just after the placeholder, and removes an older equal entry; empty
    ''' text is returned but not stored. Example: with [placeholder, "x", "y"] and Text "y", the
    ''' list becomes [placeholder, "y", "x"].
    ''' </summary>
    Public Function Submit() As String
        For i = 1 To m_History(m_HistoryID).Count - 1
            ' The loop bound is fixed at the start and RemoveAt shortens the list, so this check
            ' stops indexing past the end.
            If i >= m_History(m_HistoryID).Count Then Exit For
            If m_History(m_HistoryID)(i) = Text Then
                m_History(m_HistoryID).RemoveAt(i)
            End If
        Next
        If Text.Length > 0 Then
            m_History(m_HistoryID).Insert(1, Text)
        End If
        Return Text
    End Function

    ''' <summary>
    ''' Without Ctrl, wheel down moves to older entries and wheel up to newer ones, stopping at both
    ''' ends. With Ctrl, wheel down adds 1 to the text's number and wheel up subtracts 1.
    ''' </summary>
    Private Sub RecentBox_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles Me.PreviewMouseWheel

        If Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.LeftCtrl) Then
            ' The width is measured once and reused for each later Ctrl step until history
            ' browsing resets it.
            If m_TargetPadWidth = 0 Then
                m_TargetPadWidth = Text.GetLastNumericPart.Length
            End If
            If e.Delta < 0 Then
                Text = Text.AddNumeric(1, m_TargetPadWidth)
                If AutoSelect() Then
                    SelectAll()
                Else
                    [Select](Text.Length, 0)
                End If
                e.Handled = True
            End If
            If e.Delta > 0 Then
                Text = Text.AddNumeric(-1, m_TargetPadWidth)
                If AutoSelect() Then
                    SelectAll()
                Else
                    [Select](Text.Length, 0)
                End If
                e.Handled = True
            End If
        Else
            If e.Delta < 0 Then
                If m_ListPos < m_History(m_HistoryID).Count - 1 Then
                    m_ListPos += 1
                    Text = m_History(m_HistoryID)(m_ListPos)
                    m_TargetPadWidth = Text.GetLastNumericPart.Length
                    m_List.SelectedIndex = m_ListPos
                    Dim aTextTip = CType(ToolTip, ToolTip)
                    aTextTip.Visibility = Windows.Visibility.Visible
                    aTextTip.IsOpen = True
                    If AutoSelect() Then
                        SelectAll()
                    Else
                        [Select](Text.Length, 0)
                    End If
                    e.Handled = True
                End If
            End If
            If e.Delta > 0 Then
                If m_ListPos > 0 Then
                    m_ListPos -= 1
                    Text = m_History(m_HistoryID)(m_ListPos)
                    m_TargetPadWidth = Text.GetLastNumericPart.Length
                    m_List.SelectedIndex = m_ListPos
                    Dim aTextTip = CType(ToolTip, ToolTip)
                    aTextTip.Visibility = Windows.Visibility.Visible
                    aTextTip.IsOpen = True
                    If AutoSelect() Then
                        SelectAll()
                    Else
                        [Select](Text.Length, 0)
                    End If
                    e.Handled = True
                End If
            End If
        End If
        ' The wheel is marked handled even at a list end or with zero delta, so a scrolling parent
        ' does not act on it.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Key.Next is PageDown and Key.Prior is PageUp. With Ctrl, PageDown adds 1, PageUp subtracts 1
    ''' and Right applies Replace; without Ctrl, PageUp moves to newer entries, PageDown to older
    ''' ones, and any other key closes the list.
    ''' </summary>
    Private Sub Me_previewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.KeyboardDevice.IsKeyDown(Input.Key.LeftCtrl) Then
            If m_TargetPadWidth = 0 Then
                m_TargetPadWidth = Text.GetLastNumericPart.Length
            End If
            Select Case e.Key

                Case Windows.Input.Key.Next
                    Text = Text.AddNumeric(1, m_TargetPadWidth)
                    If AutoSelect() Then
                        SelectAll()
                    Else
                        [Select](Text.Length, 0)
                    End If
                    e.Handled = True
                Case Windows.Input.Key.Prior
                    Text = Text.AddNumeric(-1, m_TargetPadWidth)
                    If AutoSelect() Then
                        SelectAll()
                    Else
                        [Select](Text.Length, 0)
                    End If
                    e.Handled = True
                Case Windows.Input.Key.Right 'Suchen und Ersetzen
                    Text = Replace(Text)
                    If AutoSelect() Then
                        SelectAll()
                    Else
                        [Select](Text.Length, 0)
                    End If
                    e.Handled = True
            End Select

        Else
            Select Case e.Key
                Case Windows.Input.Key.Prior
                    If m_ListPos > 0 Then
                        m_ListPos -= 1
                        Text = m_History(m_HistoryID)(m_ListPos)
                        m_TargetPadWidth = Text.GetLastNumericPart.Length
                        m_List.SelectedIndex = m_ListPos
                        Dim aTextTip = CType(ToolTip, ToolTip)
                        aTextTip.Visibility = Windows.Visibility.Visible
                        aTextTip.IsOpen = True
                        If AutoSelect() Then
                            SelectAll()
                        Else
                            [Select](Text.Length, 0)
                        End If
                        e.Handled = True
                    End If
                Case Windows.Input.Key.Next
                    If m_ListPos < m_History(m_HistoryID).Count - 1 Then
                        m_ListPos += 1
                        Text = m_History(m_HistoryID)(m_ListPos)
                        m_TargetPadWidth = Text.GetLastNumericPart.Length
                        m_List.SelectedIndex = m_ListPos
                        Dim aTextTip = CType(ToolTip, ToolTip)
                        aTextTip.Visibility = Windows.Visibility.Visible
                        aTextTip.IsOpen = True
                        If AutoSelect() Then
                            SelectAll()
                        Else
                            [Select](Text.Length, 0)
                        End If
                        e.Handled = True
                    End If
                ' Ctrl combinations other than the three above are not handled and do not close
                ' the list.
                Case Else
                    Dim aTextTip = CType(ToolTip, ToolTip)
                    aTextTip.IsOpen = False
            End Select
        End If

    End Sub


    ''' <summary>
    ''' Tries rows in order and changes only the first occurrence of the first matching alternative
    ''' in the first matching row, turning it into the next alternative and wrapping from the last
    ''' to the first. Example: with row ["mm","cm","m"], repeated calls turn "10mm" into "10cm",
    ''' then "10m", then back to "10mm".
    ''' </summary>
    Private Function Replace(strText As String) As String

        If strText Is Nothing OrElse strText.Length = 0 Then Return strText
        For Each aRow In m_RepList
            Dim index As Integer = -1
            Dim len As Integer = 0
            For Each astr In aRow
                If index > -1 Then
                    ' The previous alternative matched, so this one is spliced in its place.
                    Return strText.Substring(0, index) & astr & strText.Substring(len + index)
                Else
                    index = strText.IndexOf(astr)
                    len = astr.Length
                End If
            Next
            ' The row's last alternative matched, so it wraps to the first.
            If index > -1 Then
                Return strText.Substring(0, index) & aRow.First & strText.Substring(len + index)
            End If
        Next
        Return strText
    End Function

    Private Sub RecentBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A box loaded again after Unloaded has no placeholder left, so it inserts a new one
        ' instead of overwriting the newest entry.
        If m_HasPlaceholder Then
            ' Slot 0 takes the text the box holds when it is shown, so stepping back to position 0
            ' restores that text.
            m_History(m_HistoryID)(0) = Text
        Else
            m_History(m_HistoryID).Insert(0, Text)
            m_HasPlaceholder = True
        End If
    End Sub

    Private Sub RecentBox_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Removes the placeholder so the shared list holds only submitted entries while the box is
        ' not shown.
        If m_HasPlaceholder Then m_History(m_HistoryID).RemoveAt(0)
        m_HasPlaceholder = False
    End Sub
End Class

''' <summary>
''' DataGrid text column that edits with a RecentBox and pushes the committed text into history.
''' Nothing here sets HistoryID, so these editors share the String.Empty history.
''' </summary>
Public Class RecentTextColumn
    Inherits DataGridTextColumn
    Property AutoSelect As Boolean

    Property MultiLine As Boolean

    Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim aEdit As New RecentBox
        If EditingElementStyle IsNot Nothing Then aEdit.Style = EditingElementStyle
        If Binding IsNot Nothing Then
            If TypeOf Binding Is MultiBinding Then
                ' For a MultiBinding, its second inner binding drives AcceptsReturn and MultiLine
                ' is ignored; the whole binding is still applied to Text below.
                BindingOperations.SetBinding(aEdit, Primitives.TextBoxBase.AcceptsReturnProperty, CType(Binding, MultiBinding).Bindings(1))
            Else
                aEdit.AcceptsReturn = MultiLine
            End If


            BindingOperations.SetBinding(aEdit, TextBox.TextProperty, Binding)
        Else
            BindingOperations.ClearBinding(aEdit, TextBox.TextProperty)
        End If
        aEdit.AutoSelect = AutoSelect
        Return aEdit
    End Function

    Protected Overrides Function CommitCellEdit(editingElement As FrameworkElement) As Boolean
        If TypeOf editingElement Is RecentBox Then
            ' Submit runs before the base commit, and its return value is not used.
            CType(editingElement, RecentBox).Submit()
        End If
        Return MyBase.CommitCellEdit(editingElement)
    End Function
End Class
