Imports System.Reflection
Imports System.Windows.Controls

Namespace MultiPage
    ''' <summary>
    ''' A node of the ClicknDraw model tree. Its Tag is the object it shows: a property's value (an
    ''' object or a list) or one entry of a list. Entries of a list can be deleted and moved.
    ''' </summary>
    Public Class XamlTreeNode
        Inherits TreeViewItem

        Private m_List As IList

        ''' <summary>
        ''' Adds a node for Prop of Owner below Parent, with the entries of a list value and the
        ''' class-typed properties of every object below it. A property that is Nothing adds no
        ''' node.
        ''' </summary>
        Public Shared Sub Build(Parent As ItemsControl, Owner As Object, Prop As PropertyInfo)
            If Prop.GetIndexParameters.Length > 0 Then Return
            Dim Value = Prop.GetValue(Owner)
            If Value Is Nothing Then Return
            Dim Node As New XamlTreeNode With {.Header = Prop.Name, .Tag = Value, .IsExpanded = True}
            Parent.Items.Add(Node)
            If TypeOf Value Is IList Then
                For Each Item In CType(Value, IList)
                    AddItem(Node, CType(Value, IList), Item)
                Next
            Else
                AddChildren(Node, Value)
            End If
        End Sub

        Private Shared Sub AddItem(Parent As XamlTreeNode, List As IList, Item As Object)
            If Item Is Nothing Then Return
            Dim Node As New XamlTreeNode With {.Header = GetHeader(Item), .Tag = Item, .IsExpanded = True, .m_List = List}
            Parent.Items.Add(Node)
            AddChildren(Node, Item)
        End Sub

        Private Shared Sub AddChildren(Node As XamlTreeNode, Obj As Object)
            If TypeOf Obj Is String Then Return
            For Each Prop In Obj.GetType.GetProperties.Where(Function(x) x.PropertyType.IsClass AndAlso x.PropertyType IsNot GetType(String) AndAlso x.CanRead AndAlso x.GetGetMethod IsNot Nothing AndAlso Not x.GetGetMethod.IsStatic)
                Build(Node, Obj, Prop)
            Next
        End Sub

        ''' <summary>
        ''' Type name and, where set, the Name or Key, e.g. "DBMacro: Motor".
        ''' </summary>
        Private Shared Function GetHeader(Item As Object) As String
            Dim Text As String = Nothing
            If TypeOf Item Is MacroBase Then Text = CType(Item, MacroBase).Name
            If TypeOf Item Is DataItem Then Text = CType(Item, DataItem).Key
            If String.IsNullOrEmpty(Text) Then Return Item.GetType.Name
            Return Item.GetType.Name & ": " & Text
        End Function

        ''' <summary>
        ''' Removes the entry from its list and the node from the tree. Nodes of properties stay.
        ''' </summary>
        Public Sub Delete()
            If m_List Is Nothing Then Return
            m_List.Remove(Tag)
            CType(Parent, ItemsControl).Items.Remove(Me)
        End Sub

        Public Sub Up()
            Move(-1)
        End Sub

        Public Sub Down()
            Move(1)
        End Sub

        ''' <summary>
        ''' Swaps the entry with its neighbour in the list and in the tree, and keeps it selected.
        ''' </summary>
        Private Sub Move(Offset As Integer)
            If m_List Is Nothing Then Return
            Dim Index = m_List.IndexOf(Tag)
            Dim NewIndex = Index + Offset
            If Index < 0 OrElse NewIndex < 0 OrElse NewIndex >= m_List.Count Then Return
            Dim Owner = CType(Parent, ItemsControl)
            m_List.RemoveAt(Index)
            m_List.Insert(NewIndex, Tag)
            Dim NodeIndex = Owner.Items.IndexOf(Me)
            Owner.Items.Remove(Me)
            Owner.Items.Insert(NodeIndex + Offset, Me)
            IsSelected = True
        End Sub
    End Class
End Namespace
