' Use to dispose all and clear TreeView.Items.

Imports System.Windows.Controls

Module TreeViewExtension
    <Runtime.CompilerServices.Extension>
    Public Sub DisposeAndClear(Obj As TreeView)
        ' Every item must be a TreeViewItem, because DirectCast throws for any other item type.
        For Each Item In Obj.Items
            ClearTree(DirectCast(Item, TreeViewItem))
        Next

        Obj.Items.Clear()
    End Sub

    Private Sub ClearTree(Item As TreeViewItem)
        For Each i In Item.Items
            ClearTree(DirectCast(i, TreeViewItem))
        Next

        ' Children are handled first; then a disposable Tag is disposed and removed from the item.
        If TypeOf Item.Tag Is IDisposable Then
            CType(Item.Tag, IDisposable).Dispose()
            Item.Tag = Nothing
        End If
    End Sub

End Module
