' Builds a WPF tree from the backslash-separated paths in the first column of the loaded
' collection table, with one node per path segment. Rename changes a node's last segment through
' the database layer and then refills the tree. Each node's Tag holds its path from the root,
' which Rename uses to form the new path.
Imports System.Windows.Controls

Public Class DataTreeView
    Inherits TreeView
    Dim Col As New tree

    Sub Fill()
        Dim adapt As New treeTableAdapters.CollectionTableAdapter
        adapt.Fill(Col.Collection)

        Me.Items.Clear()

        If Col.Collection.Rows.Count = 0 Then Exit Sub

        Dim strPathOld As String

        Dim strPath As String = Col.Collection.Rows.Item(0).Item(0).ToString & "\"
        Dim strNodes As String()
        Dim I As TreeViewItem = New TreeViewItem

        For Each Coll As DataRow In Col.Collection.Rows
            strPathOld = strPath
            strPath = Coll.Item(0).ToString & "\"

            ' A path is built only when the next row does not start with it, so a path that is a
            ' prefix of its successor adds nothing by itself. A root node is reused only when the
            ' previous build made it, so rows sharing a root must be consecutive.
            If strPath.IndexOf(strPathOld) <> 0 Then
                strNodes = strPathOld.Split("\"c)
                If I.Header <> strNodes(0) Then
                    I = New TreeViewItem
                    I.Header = strNodes(0)
                    I.Tag = strNodes(0)
                    ' The trailing backslash leaves an empty last element, so "A\B\" splits to A,
                    ' B and an empty string; an upper bound above 1 means at least two segments.
                    If strNodes.GetUpperBound(0) > 1 Then Build(I, strNodes, 1)
                    Me.Items.Add(I)
                Else
                    If strNodes.GetUpperBound(0) > 1 Then Build(I, strNodes, 1)
                End If
            End If
        Next

        ' The last row has no successor, so it is built here.
        strNodes = strPath.Split("\"c)
        If I.Header <> strNodes(0) Then
            I = New TreeViewItem
            I.Header = strNodes(0)
            I.Tag = strNodes(0)
            If strNodes.GetUpperBound(0) > 1 Then Build(I, strNodes, 1)
            Me.Items.Add(I)
        Else
            If strNodes.GetUpperBound(0) > 1 Then Build(I, strNodes, 1)
        End If
    End Sub

    ''' <summary>
    ''' Walks down from Node along strNodes from index intNode, reusing a child with a matching
    ''' header and adding missing ones, and stops before the empty last element.
    ''' </summary>
    Private Sub Build(ByRef Node As TreeViewItem, ByRef strNodes As String(), ByVal intNode As Integer)
        For Each N As TreeViewItem In Node.Items
            If N.Header = strNodes(intNode) Then
                intNode += 1
                If intNode < strNodes.GetUpperBound(0) Then Build(N, strNodes, intNode)
                Exit Sub
            End If
        Next

        Dim I As TreeViewItem = New TreeViewItem
        I.Header = strNodes(intNode)
        ' This is the path up to this segment: A\B for segments A, B, C at index 1.
        I.Tag = String.Join("\", strNodes, 0, intNode + 1)
        intNode += 1
        Node.Items.Add(I)
        If intNode < strNodes.GetUpperBound(0) Then Build(I, strNodes, intNode)
    End Sub

    Public Sub Rename(Item As TreeViewItem, NewName As String)
        If Item Is Nothing OrElse NewName Is Nothing Then Exit Sub

        NewName = NewName.Replace("\", "")
        If NewName.Length <= 0 OrElse NewName = Item.Header Then Exit Sub

        Dim OldTag As String = Item.Tag.ToString
        ' Swaps the last segment of the path: Tag A\B with header B and new name X gives A\X.
        NewName = OldTag.Substring(0, OldTag.Length - Item.Header.ToString.Length) & NewName

        Try
            SQL.DB.RenameTreePath(OldTag, NewName)
            Fill()
        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try

    End Sub

End Class
