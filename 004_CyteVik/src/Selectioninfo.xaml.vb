' Selects the ISelectable held in a clicked menu item's Tag on the WSCDrawBoard DataContext, or
' unselects it while left Shift is held.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Teldatra.CadLib.WSDataObject

Public Class SelectionInfo
    Private Sub SelectedItem_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim aMenu = DirectCast(sender, MenuItem)
        If Not Keyboard.IsKeyDown(Key.LeftShift) Then
            CType(DataContext, WSCDrawBoard).Select(DirectCast(aMenu.Tag, ISelectable))
        Else
            CType(DataContext, WSCDrawBoard).UnSelect(DirectCast(aMenu.Tag, ISelectable))
        End If
    End Sub
End Class
