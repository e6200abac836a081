' Copies the tree's selected item into a registered dependency property, SelectedItem_, so the
' selection can be read through a bindable property.
Imports System.Windows
Imports System.Windows.Controls

Public Class ExtendedTreeView
    Inherits TreeView

    Public Shared ReadOnly SelectedItem_Property As DependencyProperty =
                           DependencyProperty.Register("SelectedItem_",
                                                       GetType(Object),
                                                       GetType(ExtendedTreeView),
                                                       New UIPropertyMetadata(Nothing))

    Private Sub ExtendedTreeView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles MyBase.SelectedItemChanged
        ' When the selection becomes Nothing, the last stored item stays in place.
        If SelectedItem Is Nothing Then
        Else
            MyBase.SetValue(SelectedItem_Property, SelectedItem)
        End If

    End Sub

    Public Property SelectedItem_ As Object
        Get
            Return MyBase.GetValue(SelectedItem_Property)
        End Get
        Set(value As Object)
            ' Writing this property only stores the value; it does not change which item the tree
            ' selects.
            MyBase.SetValue(SelectedItem_Property, value)
        End Set
    End Property
End Class
