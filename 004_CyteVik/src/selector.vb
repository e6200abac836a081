' Shows a modal list of T items and returns the one the user accepts. Both ShowDialog overloads
' store the data and options and then run the window, and Loaded hands the items to icMacro. Only
' btnOK_Click with a T selected sets m_Selection and DialogResult True, after which ShowDialog
' copies the selection into Value. Cancel and Escape close the window without touching Value.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows

Public Class Selector(Of T)
    Inherits SelectorBase

    Private m_List As IEnumerable(Of T)
    Private m_Options As UserInputOptions
    Private m_Selection As T

    Public Overloads Function ShowDialog(TitleText As String, Data As IEnumerable(Of T), ByRef Value As T, Optional DisplayMemberPath As String = Nothing, Optional Options As UserInputOptions = UserInputOptions.None) As Boolean?
        icMacro.DisplayMemberPath = DisplayMemberPath
        m_Options = Options
        m_List = Data
        Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0
        If TitleText IsNot Nothing Then Title = TitleText
        If MyBase.ShowDialog Then Value = m_Selection
        Return DialogResult
    End Function

    Public Overloads Function ShowDialog(TitleText As String, Data As IEnumerator(Of T), ByRef Value As T, Optional DisplayMemberPath As String = Nothing, Optional Options As UserInputOptions = UserInputOptions.None) As Boolean?
        icMacro.DisplayMemberPath = DisplayMemberPath
        m_Options = Options
        ' A Nothing enumerator returns the still unset DialogResult without showing the window;
        ' otherwise the enumerator is read to its end into a list first.
        If Data IsNot Nothing Then
            Dim ItemList As New List(Of T)
            While Data.MoveNext
                ItemList.Add(Data.Current)
            End While
            m_List = ItemList
        Else
            Return DialogResult
        End If
        Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0
        If TitleText IsNot Nothing Then Title = TitleText
        If MyBase.ShowDialog Then Value = m_Selection
        Return DialogResult
    End Function

    ''' <summary>
    ''' Items are assigned on Loaded, after ShowDialog has stored them.
    ''' </summary>
    Private Sub Selector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        icMacro.ItemsSource = m_List
    End Sub

    Private Sub Selector_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Closing without setting DialogResult makes ShowDialog return False, so Value keeps what
        ' the caller passed.
        If e.Key = Input.Key.Escape Then
            e.Handled = True
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs through the base class's Handles btnOK.Click. A Nothing selection fails the TypeOf
    ''' test, so the dialog stays open until an item is picked.
    ''' </summary>
    Protected Overrides Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If TypeOf icMacro.SelectedItem Is T Then
            DialogResult = True
            m_Selection = CType(icMacro.SelectedItem, T)
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        DialogResult = False
        m_Selection = Nothing
        Me.Close()
    End Sub

End Class
