' Editor window for XAML page files: a loaded adapter object is shown as a tree, and the selected
' node's object is shown three ways: as a property grid, as its XAML text and, for database
' macros, as a rendered preview. The field m_Adapter holds the current document; opening,
' creating, pasting and node commands all change it and then rebuild the tree with FillTree.
' Refresh rebuilds the tree and reselects an object by reference, so edits keep the user's place.
' Paste reads clipboard XAML through ParseModelText, which allows only model, string, value and
' generic list types before any object is built.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xaml
Imports Teldatra.CadLib

Namespace MultiPage

    Public Class ClicknDraw
        Inherits WindowBase

        ''' <summary>
        ''' Set on left mouse down in either tool list and read on mouse move to decide whether the
        ''' pointer has moved far enough to start a drag.
        ''' </summary>
        Dim dragStartPoint As Point
        ''' <summary>
        ''' The document being edited; replaced by OpenFile and btnNew_Click and written out by
        ''' btnSaveAs_Click. It stays Nothing until a file is opened or a new one is created.
        ''' </summary>
        Dim m_Adapter As AdapterBase


#Region "Constructors"
        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Runs the default constructor first so that the named controls exist before OpenFile
        ''' fills them.
        ''' </summary>
        Public Sub New(strFile As String)
            Me.New
            OpenFile(strFile)
        End Sub

#End Region


#Region "Load File"

        Private Sub OpenFile(strFile As String)
            ' A path that does not exist leaves the window and the current adapter unchanged.
            If IO.File.Exists(strFile) Then

                m_Adapter = XamlAdapter.Create(strFile, New Project(0))
                ' If no adapter is created, the error is shown, but the steps below still run: the
                ' title takes the new file name and FillTree empties the tree.
                If m_Adapter Is Nothing Then MsgBox("Um einen Adapter erstellen zu können, muss im Editor eine Seite geöffnet sein.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Fehler bei der Erstellung des Adapters")

                ' Keeps the title text before the first " - " and appends the file name, so
                ' "Editor - a.xaml" opening b.xaml becomes "Editor - b.xaml" and names never pile
                ' up.
                Title = Title.Split({" - "}, StringSplitOptions.None)(0) & " - " & IO.Path.GetFileName(strFile)

                FillTree(m_Adapter)
                txtCode.Text = ""
            End If
        End Sub
#End Region

#Region "TreeView"

        ''' <summary>
        ''' Rebuilds the whole tree and then selects the node whose Tag is the same instance as Obj.
        ''' Only the children of root items are searched, so the root node itself is never
        ''' reselected.
        ''' </summary>
        Private Sub Refresh(Obj As Object)
            FillTree(m_Adapter)

            For Each Item As TreeViewItem In TreeModel.Items
                ' SelectItem returns False once it finds the match, which ends the search.
                If Not SelectItem(Item, Obj) Then Return
            Next


        End Sub

        Private Sub FillTree(Adapter As AdapterBase)
            ' Old nodes are removed before new ones are added; with a Nothing adapter the tree
            ' simply stays empty.
            TreeViewExtension.DisposeAndClear(TreeModel)

            If Adapter IsNot Nothing Then
                Dim RootNode = New TreeViewItem
                RootNode.Header = "Root"
                ' The root's Tag is the adapter itself, so selecting it shows the adapter's own
                ' scalar properties in the grid.
                RootNode.Tag = Adapter

                ' Only class-typed properties other than String become child branches; scalar
                ' properties are left to the property grid built by Build.
                For Each Prop In (From x As Reflection.PropertyInfo In Adapter.GetType.GetProperties Where x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String" Select x)
                    XamlTreeNode.Build(RootNode, Adapter, Prop)
                Next

                TreeModel.Items.Add(RootNode)
            End If
        End Sub

#End Region

#Region "Build DataGrid"

        ''' <summary>
        ''' Makes the property grid rows for one object: a first "ToString" row without property
        ''' info, then one row for each value-type or String property. Returns Nothing for a Nothing
        ''' object, which clears the grid.
        ''' </summary>
        Private Function Build(ByRef Obj As Object) As List(Of PropertyObject)
            If Obj Is Nothing Then Return Nothing
            Dim lstData As New List(Of PropertyObject)

            lstData.Add(New PropertyObject() With {.Name = "ToString", .Source = Obj})

            For Each Prop In (From x As Reflection.PropertyInfo In Obj.GetType.GetProperties Where x.PropertyType.IsValueType Or x.PropertyType.Name = "String" Select x)

                Dim m = Prop.GetGetMethod


                ' Indexed properties have getters that take parameters and cannot be read without
                ' an index, so they are skipped.
                If m.GetParameters.Length = 0 Then
                    lstData.Add(New PropertyObject() With {.Name = Prop.Name, .Source = Obj, .Info = Prop})
                End If


            Next

            Return lstData
        End Function

#End Region

#Region "Drag"
        Private Function IsDragging(ByVal dragStartPoint As Point, ByVal e As MouseEventArgs) As Boolean
            Dim difference As Vector = e.GetPosition(Nothing) - dragStartPoint
            ' The comparison is strict, so a move exactly equal to the system minimum on both axes
            ' does not count. For example, with a minimum of 4, moving from (10,10) to (14,12) is
            ' not a drag, while moving to (15,10) is.
            Return e.LeftButton = MouseButtonState.Pressed And (Math.Abs(difference.X) > SystemParameters.MinimumHorizontalDragDistance Or Math.Abs(difference.Y) > SystemParameters.MinimumVerticalDragDistance)
        End Function

#End Region

#Region "TreeView Helper"
        ''' <summary>
        ''' Depth-first search for a descendant whose Tag is Obj by reference. The result is
        ''' inverted: False means found (and selected) and tells callers to stop, True means keep
        ''' searching.
        ''' </summary>
        Private Function SelectItem(ByRef Item As TreeViewItem, ByRef Obj As Object) As Boolean

            For Each SubItem As TreeViewItem In Item.Items
                If SubItem.Tag Is Obj Then
                    SubItem.IsSelected = True
                    SubItem.BringIntoView()
                    Return False
                Else
                    ' A False from a deeper level is passed straight up, so the recursion unwinds
                    ' at the first match.
                    If Not SelectItem(SubItem, Obj) Then Return False
                End If
            Next


            Return True
        End Function

        Private Sub TreeModel_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles TreeModel.ContextMenuOpening

            ' The Create entry only makes sense when a DataItem list is selected, because
            ' mnuCreate_Click adds to exactly that kind of list.
            If TreeModel.SelectedItem IsNot Nothing AndAlso TypeOf (CType(TreeModel.SelectedItem, TreeViewItem).Tag) Is List(Of DataItem) Then
                mnuCreate.IsEnabled = True
            Else
                mnuCreate.IsEnabled = False
            End If

        End Sub

        ''' <summary>
        ''' The tree refuses every drag so that tool items dragged from the lists cannot be dropped
        ''' onto it.
        ''' </summary>
        Private Sub TreeModel_DragEnter(sender As Object, e As DragEventArgs) Handles TreeModel.DragEnter, TreeModel.DragOver
            e.Effects = DragDropEffects.None
        End Sub


        Private Sub TreeModel_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeModel.SelectedItemChanged
            If TreeModel.SelectedItem IsNot Nothing Then
                Dim ref As Object = CType(TreeModel.SelectedItem, TreeViewItem).Tag
                PropertyGrid.ItemsSource = Build(ref)
                ' The text box holds the XAML of the selected object, which is what Copy_Executed
                ' puts on the clipboard.
                txtCode.Text = XamlServices.Save(ref)

                ' Only DBMacro nodes get a live preview; every other selection clears it, so a
                ' stale preview never stays next to a different object.
                If TypeOf ref Is DBMacro Then
                    Dim mcr As WSMacro = CType(ref, MacroBase).CreateMacro()
                    If Not mcr Is Nothing Then
                        Dim vm As New WSCViewModel

                        vm.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background)
                        vm.Load(mcr.Page)
                        Preview.DataContext = vm
                    Else
                        Preview.DataContext = Nothing
                    End If
                Else
                    Preview.DataContext = Nothing
                End If

            Else
                PropertyGrid.ItemsSource = Nothing
                Preview.DataContext = Nothing
            End If

        End Sub


        Private Sub lstPageTools_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles lstPageTools.PreviewMouseLeftButtonDown, lstResTools.PreviewMouseLeftButtonDown
            ' Save mouse position.
            dragStartPoint = e.GetPosition(Nothing)
        End Sub

        ''' <summary>
        ''' The tool's key is turned into a type name and a new instance is dragged under the data
        ''' format "MultiPage". The drag starts only when the pointer is over a TextBlock bound to a
        ''' ResItem.
        ''' </summary>
        Private Sub lstPageTools_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles lstPageTools.PreviewMouseMove, lstResTools.PreviewMouseMove
            If IsDragging(dragStartPoint, e) And TypeOf e.OriginalSource Is TextBlock AndAlso TypeOf CType(e.OriginalSource, TextBlock).DataContext Is ResItem Then
                Dim currentItem = CType(CType(e.OriginalSource, TextBlock).DataContext, ResItem)
                ' The list key must be a type name in the CyteVik.MultiPage namespace with a
                ' public parameterless constructor.
                Dim obj = Activator.CreateInstance(Type.GetType("CyteVik.MultiPage." & currentItem.Key))

                If obj IsNot Nothing Then
                    ' DoDragDrop blocks until the drop ends, and marking the event handled keeps
                    ' the list from also treating the move as a selection gesture.
                    DragDrop.DoDragDrop(sender, New DataObject("MultiPage", obj), DragDropEffects.Copy)
                    e.Handled = True
                End If
            End If
        End Sub


        Private Sub mnuCreate_Click(sender As Object, e As RoutedEventArgs) Handles mnuCreate.Click
            If TreeModel.SelectedItem IsNot Nothing AndAlso TypeOf TreeModel.SelectedItem.Tag Is List(Of DataItem) Then
                Dim lst As List(Of DataItem) = TreeModel.SelectedItem.Tag
                ' Adds a placeholder entry, then Refresh rebuilds the tree and selects that same
                ' instance so it can be edited right away.
                Dim item As New DataItem With {.Key = "Neu", .Value = "Wert"}
                lst.Add(item)

                Refresh(item)

            End If
        End Sub

        Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles mnuDelete.Click
            If TreeModel.SelectedItem IsNot Nothing AndAlso TypeOf TreeModel.SelectedItem Is XamlTreeNode Then
                CType(TreeModel.SelectedItem, XamlTreeNode).Delete()
            End If
        End Sub

        Private Sub btnOpen_Click(sender As Object, e As RoutedEventArgs) Handles btnOpen.Click
            Dim dlg As New Microsoft.Win32.OpenFileDialog
            dlg.Filter = "MultiPage Datei|*.xaml"
            dlg.InitialDirectory = MPResources.GetResourceDirectory
            ' Opening replaces the current adapter without asking, whether or not it was saved.
            If dlg.ShowDialog(Me) Then
                OpenFile(dlg.FileName)
            End If
        End Sub

        Private Sub btnSaveAs_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAs.Click
            If m_Adapter IsNot Nothing Then
                Dim dlg As New Microsoft.Win32.SaveFileDialog
                dlg.Filter = "MultiPage Datei|*.xaml"
                dlg.InitialDirectory = MPResources.GetResourceDirectory
                If dlg.ShowDialog(Me) Then
                    ' The whole adapter, not the selected node, is written to the chosen file.
                    XamlServices.Save(dlg.FileName, m_Adapter)
                End If
            End If
        End Sub

        Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs) Handles btnNew.Click
            ' Starts an empty document whose start page is a file macro, then clears the XAML text
            ' since nothing is selected after the rebuild.
            m_Adapter = New XamlAdapter
            m_Adapter.StartPage = New FileMacro

            FillTree(m_Adapter)
            txtCode.Text = ""
        End Sub

        Private Sub Copy_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
            Clipboard.SetText(txtCode.Text)
        End Sub

        ''' <summary>
        ''' Pastes clipboard XAML into the selected list. A single object or a list is accepted only
        ''' when its element kind matches the target list (MacroBase or DataItem); any other
        ''' combination is silently ignored.
        ''' </summary>
        Private Sub Paste_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
            If TreeModel.SelectedItem IsNot Nothing Then
                Dim tvi As TreeViewItem = CType(TreeModel.SelectedItem, TreeViewItem)
                Dim ref As Object = tvi.Tag

                Dim Item As Object
                Dim str As String
                Try
                    str = Clipboard.GetText

                    If str IsNot Nothing Then
                        Item = ParseModelText(str)

                        If TypeOf Item Is MacroBase AndAlso TypeOf ref Is List(Of MacroBase) Then
                            CType(ref, List(Of MacroBase)).Add(Item)
                            Refresh(Item)
                        ElseIf TypeOf Item Is List(Of MacroBase) AndAlso TypeOf ref Is List(Of MacroBase) Then
                            Dim lst As List(Of MacroBase) = CType(Item, List(Of MacroBase))
                            ' An empty pasted list is skipped, because Refresh needs its first
                            ' element to reselect.
                            If lst.Any Then
                                For Each obj As MacroBase In lst
                                    CType(ref, List(Of MacroBase)).Add(obj)
                                Next

                                Refresh(lst(0))
                            End If
                        ElseIf TypeOf Item Is DataItem AndAlso TypeOf ref Is List(Of DataItem) Then
                            CType(ref, List(Of DataItem)).Add(Item)
                            Refresh(Item)
                        ElseIf TypeOf Item Is List(Of DataItem) AndAlso TypeOf ref Is List(Of DataItem) Then
                            Dim lst As List(Of DataItem) = CType(Item, List(Of DataItem))
                            If lst.Any Then
                                For Each obj As DataItem In lst
                                    CType(ref, List(Of DataItem)).Add(obj)
                                Next

                                Refresh(lst(0))
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Parse errors, including rejected types, are shown here and leave the target
                    ' list unchanged.
                    MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Fehler beim Einfügen")
                End Try

            End If


        End Sub

        ''' <summary>
        ''' Converts XAML text into objects node by node. Each node is checked before it is passed
        ''' to the writer, so a rejected type is never created. The result is the root object of the
        ''' text.
        ''' </summary>
        Private Function ParseModelText(str As String) As Object
            Dim modelAssemblies As New HashSet(Of Reflection.Assembly) From {GetType(MacroBase).Assembly, GetType(DataItem).Assembly, GetType(ClicknDraw).Assembly, GetType(XamlLanguage).Assembly}

            Using sr As New IO.StringReader(str)
                Using reader As New XamlXmlReader(sr)
                    Using writer As New XamlObjectWriter(reader.SchemaContext)
                        While reader.Read()
                            If reader.NodeType = XamlNodeType.StartObject Then
                                Dim t As Type = If(reader.Type Is Nothing, Nothing, reader.Type.UnderlyingType)
                                ' A start object is allowed only if its type comes from one of the
                                ' listed assemblies, is String, is a value type, or is a generic
                                ' List; types the reader cannot resolve are rejected as well.
                                If t Is Nothing OrElse Not (modelAssemblies.Contains(t.Assembly) OrElse t Is GetType(String) OrElse t.IsValueType OrElse (t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of )))) Then
                                    Throw New XamlObjectWriterException("Der Typ '" & If(reader.Type Is Nothing, "", reader.Type.Name) & "' ist an dieser Stelle nicht zulässig.")
                                End If
                            ElseIf reader.NodeType = XamlNodeType.StartMember AndAlso reader.Member = XamlLanguage.FactoryMethod Then
                                Throw New XamlObjectWriterException("x:FactoryMethod ist an dieser Stelle nicht zulässig.")
                            End If
                            writer.WriteNode(reader)
                        End While
                        Return writer.Result
                    End Using
                End Using
            End Using
        End Function

        Private Sub btnDown_Click(sender As Object, e As RoutedEventArgs) Handles btnDown.Click
            If TreeModel.SelectedItem IsNot Nothing AndAlso TypeOf TreeModel.SelectedItem Is XamlTreeNode Then
                CType(TreeModel.SelectedItem, XamlTreeNode).Down()
            End If
        End Sub

        Private Sub btnUp_Click(sender As Object, e As RoutedEventArgs) Handles btnUp.Click
            If TreeModel.SelectedItem IsNot Nothing AndAlso TypeOf TreeModel.SelectedItem Is XamlTreeNode Then
                CType(TreeModel.SelectedItem, XamlTreeNode).Up()
            End If
        End Sub

        Private Sub TreeModel_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TreeModel.PreviewKeyDown
            ' Only the left Shift key turns the arrow keys into move commands; the handlers are
            ' called with Nothing because they do not use their arguments.
            If Keyboard.IsKeyDown(Key.LeftShift) Then
                Select Case e.Key
                    Case Key.Up
                        btnUp_Click(Nothing, Nothing)
                        e.Handled = True
                    Case Key.Down
                        btnDown_Click(Nothing, Nothing)
                        e.Handled = True
                End Select
            End If
        End Sub

#End Region


        Private Sub frmClicknDraw_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        End Sub


    End Class


End Namespace
