' A WPF window that combines a script code editor with a viewer for a WSPage. It renders the page
' in Preview, mirrors the page's object graph as a tree built by reflection, and lists the
' selected node's simple properties in a property grid. The constructor chosen sets the mode: with
' a page it loads the view and the tree; with only a script name it hides the page row and buttons
' and edits code alone; with a database row it decodes the page from the row's File column and
' keeps the row and adapter for saving and testing. Every page change (refresh, clipboard, copy,
' delete) reloads the view and rebuilds the tree from m_Page. While the tooltip-list checkbox is
' on, the wheel, arrow keys and clicks move through the tooltip's list of clipboard texts and
' write entries into WSText objects on the page.
Imports System.IO
Imports System.Reflection
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Teldatra.CadLib

Partial Public Class frmScriptEdit
    Inherits WindowBase

    ''' <summary>
    ''' Page currently shown and edited. It is Nothing in script-only mode, which the refresh
    ''' handler checks for.
    ''' </summary>
    Private m_Page As WSPage
    ''' <summary>
    ''' Renders the page into Preview and maps relative positions back to the page's objects.
    ''' </summary>
    Private view As New WSCViewModel
    ''' <summary>
    ''' Taken from the UITextTip tooltip in the parameterless constructor. Every other constructor
    ''' chains to that one, so the list-handling handlers can rely on this field being set.
    ''' </summary>
    Private m_TTList As ListView
    ''' <summary>
    ''' Accumulated wheel delta. The list moves one step only after the total passes 100 in either
    ''' direction, and then the total resets to zero.
    ''' </summary>
    Private m_Scroll As Integer
    Private m_TableAdapter As CyteVik.treeTableAdapters.FilterTableAdapter
    ''' <summary>
    ''' Set together with m_TableAdapter only by the DataRow constructor. Save and Test do nothing
    ''' without a row.
    ''' </summary>
    Private m_Row As DataRow
    ''' <summary>
    ''' Path that Compile writes to. It stays Nothing if OpenScript failed, and then Compile does
    ''' nothing.
    ''' </summary>
    Private m_ScriptFile As String

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' The tooltip resources are loaded here so that the UITextTip tooltip can be attached to
        ' Preview.
        Dim TipResources As ResourceDictionary = [Application].LoadComponent(New Uri("/CyteVik;component/UI/UserInputDic.xaml", System.UriKind.Relative))
        Preview.Resources = TipResources
        Dim TipToDisplay As ToolTip = Preview.Resources("UITextTip")
        Preview.ToolTip = TipToDisplay
        ' The tooltip's content is converted to a ListView, so the resource has to contain one or
        ' this conversion fails at run time.
        m_TTList = TipToDisplay.Content
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Sub New(ByVal Page As WSPage)
        Me.New
        m_Page = Page
        ' The view is loaded before the tree is built, so the preview and the tree reflect the
        ' same page.
        view.Load(Page)
        Me.Preview.DataContext = view
        FillTree(m_Page)
    End Sub

    Public Sub New(ByVal ScriptName As String)
        Me.New
        ' Script-only mode: collapsing grid row 1 and the page-related controls leaves just the
        ' code editor.
        Me.MainGrid.RowDefinitions(1).Height = New GridLength(0)
        btnSave.Visibility = Visibility.Collapsed
        btnLoadClipboard.Visibility = Visibility.Collapsed
        btnTest.Visibility = Visibility.Collapsed
        chkToolTipList.Visibility = Visibility.Collapsed
        OpenScript(ScriptName)
    End Sub

    Public Sub New(ByVal Page As WSPage, ByVal ScriptName As String)
        Me.New(Page)
        OpenScript(ScriptName)
    End Sub

    Public Sub New(ByVal Row As DataRow, ByVal Adapter As CyteVik.treeTableAdapters.FilterTableAdapter)
        ' The page is decoded from the row's File bytes and the script tag from column 1. The
        ' chained constructors run before m_Row and m_TableAdapter are assigned.
        Me.New(GetPage(Row), Compiler.GetScriptTag(CStr(Row(1))))
        m_Row = Row
        m_TableAdapter = Adapter
    End Sub

    Private Sub frmScriptEdit_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click
        If m_Page Is Nothing Then Exit Sub
        view.Load(m_Page)
        FillTree(m_Page)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        ' Only row-backed windows save. The page is serialized with ToArray into the File column
        ' and written back through the adapter.
        If m_TableAdapter IsNot Nothing AndAlso m_Row IsNot Nothing Then
            Try
                m_Row.Item("File") = m_Page.ToArray
                m_TableAdapter.Update(m_Row)
            Catch ex As Exception
                Call ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
            End Try
        End If
    End Sub

    Private Sub btnCompile_Click(sender As Object, e As RoutedEventArgs) Handles btnCompile.Click
        If Me.txtCode.Text IsNot Nothing AndAlso m_ScriptFile IsNot Nothing Then
            ' The script file is overwritten as UTF-8 before compiling, and this write happens
            ' even when m_Compiler is Nothing.
            Dim sWriter As New StreamWriter(m_ScriptFile, False, System.Text.Encoding.UTF8)
            sWriter.Write(Me.txtCode.Text)
            sWriter.Flush()
            sWriter.Close()
            If m_Compiler Is Nothing Then Exit Sub
            m_Compiler.Compile()
        End If
    End Sub

    Private Sub btnLoadClipboard_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadClipboard.Click
        ' On an empty clipboard the current page stays loaded.
        Dim Page As WSPage = CyteVik.Clip.ReadClipboard.FromArray
        If Page Is Nothing Then Exit Sub
        m_Page = Page
        view.Load(m_Page)
        FillTree(m_Page)
    End Sub

    Private Sub btnTest_Click(sender As Object, e As RoutedEventArgs) Handles btnTest.Click
        If m_Row IsNot Nothing Then
            Try
                ' The script runs on a fresh page decoded from the stored row, not on m_Page. The
                ' result appears only in the preview; the tree and m_Page stay as they were.
                Dim Page As WSPage = GetPage(m_Row)
                Dim obj As Object = m_Compiler.CreateObject(Compiler.GetScriptTag(CStr(m_Row(1))))
                Page.Execute(obj)
                view.Load(Page)
            Catch ex As Exception
                Call ErrorMsg.Show(ex, "Scriptfehler")
            End Try
        End If
    End Sub

    Private Sub chkToolTipList_Click(sender As Object, e As RoutedEventArgs) Handles chkToolTipList.Click
        ' The list is refilled only when the box becomes checked; unchecking keeps it. Each data
        ' point's text becomes one entry, and the first entry is preselected.
        If chkToolTipList.IsChecked Then
            Dim tt As New ObservableCollection(Of String)
            Dim DataPointList As XMLDataPointList = XMLDataPointList.CreateFromClipboard("Data")
            If DataPointList IsNot Nothing Then
                For Each Entry As XMLDataPoint In DataPointList
                    tt.Add(Entry.Text)
                Next
                m_TTList.DataContext = tt
                If tt.Any Then m_TTList.SelectedIndex = 0
            Else
                ' When no data point list can be read, the list is cleared.
                m_TTList.DataContext = Nothing
            End If
        End If
    End Sub

    Private Sub Preview_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Preview.MouseWheel
        ' Acts only while the list is visible; otherwise any partial delta is dropped. Example:
        ' one standard wheel notch down gives Delta -120, so m_Scroll reaches -120, passes -100
        ' and selects the next entry. Smaller deltas add up until they cross the threshold.
        If m_TTList.IsVisible = False Then
            m_Scroll = 0
            Exit Sub
        End If
        m_Scroll += e.Delta
        If m_Scroll < -100 Then
            If m_TTList.SelectedIndex < (m_TTList.Items.Count - 1) Then
                m_TTList.SelectedIndex += 1
                m_TTList.ScrollIntoView(m_TTList.SelectedItem)
            End If
            m_Scroll = 0
            Exit Sub
        End If
        If m_Scroll > 100 Then
            If m_TTList.SelectedIndex > 0 Then
                m_TTList.SelectedIndex -= 1
                m_TTList.ScrollIntoView(m_TTList.SelectedItem)
            End If
            m_Scroll = 0
            Exit Sub
        End If
    End Sub

    Private Sub Preview_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Preview.MouseLeftButtonDown
        ' With the list open, a hit part gets a list entry written into each of its
        ' SdiAssemblerText children. Every write removes the entry it used, so each child takes
        ' the next one in turn. A lone WSText hit keeps its entry unless left Ctrl is held.
        If m_TTList.IsVisible Then
            Dim MousePosition As Point = e.GetPosition(Preview)
            Dim Part As Teldatra.CadLib.WSPart = view.GetPartByRelativePosition(GetRelativePoint(MousePosition))
            If Part IsNot Nothing Then
                For Each TextObject As WSText In Part.Children.Where(Function(x) TypeOf x Is WSText AndAlso CType(x, WSText).Id = WSDataObject.TextParameters.SdiAssemblerText).Select(Function(x) x)
                    SetWSTextValue(TextObject, True)
                Next
            Else
                Dim TextObject As WSText = view.GetObjectByRelativePosition(GetRelativePoint(MousePosition), GetType(WSText))
                If TextObject IsNot Nothing Then
                    SetWSTextValue(TextObject, Keyboard.IsKeyDown(Key.LeftCtrl))
                Else
                    Exit Sub
                End If
            End If
        Else
            ' Without the list, a click selects the hit object in the tree. SelectItem returns
            ' False once the object is found, which ends the loop over the root items.
            Dim MousePosition As Point = e.GetPosition(Preview)
            Dim obj As Teldatra.CadLib.WSDataObject.ISelectable = view.GetObjectByRelativePosition(GetRelativePoint(MousePosition))
            If obj IsNot Nothing Then
                For Each item In TreeModel.Items
                    If SelectItem(item, obj) = False Then Exit Sub
                Next
            End If
        End If
    End Sub

    Private Sub Preview_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Preview.MouseLeftButtonUp
        If chkToolTipList.IsChecked Then
            ' The tooltip is reopened after each click so the list stays visible while entries are
            ' being assigned.
            DirectCast(Preview.ToolTip, ToolTip).IsOpen = True
        End If
    End Sub

    Private Sub Preview_KeyDown(sender As Object, e As KeyEventArgs) Handles Preview.KeyDown
        ' Up and Down move the selection the same way the wheel does, reset the wheel total, and
        ' mark the key as handled.
        If m_TTList.IsVisible = False Then Exit Sub
        Select Case e.Key
            Case Key.Up
                If m_TTList.SelectedIndex > 0 Then
                    m_TTList.SelectedIndex -= 1
                    m_TTList.ScrollIntoView(m_TTList.SelectedItem)
                End If
                m_Scroll = 0
                e.Handled = True
            Case Key.Down
                If m_TTList.SelectedIndex < (m_TTList.Items.Count - 1) Then
                    m_TTList.SelectedIndex += 1
                    m_TTList.ScrollIntoView(m_TTList.SelectedItem)
                End If
                m_Scroll = 0
                e.Handled = True
        End Select
    End Sub

    Private Sub Preview_MouseEnter(sender As Object, e As MouseEventArgs) Handles Preview.MouseEnter
        If chkToolTipList.IsChecked Then
            ' Focus goes to Preview so that its KeyDown handler receives the arrow keys.
            Keyboard.Focus(Preview)
        End If
    End Sub

    Private Sub TreeModel_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeModel.SelectedItemChanged
        If TreeModel.SelectedItem Is Nothing Then
            Me.PropertyGrid.ItemsSource = Nothing
        Else
            ' The view is reloaded before this object's Highlight elements are added on top of its
            ' content.
            If TypeOf TreeModel.SelectedItem.Tag Is WSDataObject Then
                view.Load(m_Page)
                Dim areas As List(Of FrameworkElement) = CType(TreeModel.SelectedItem.Tag, WSDataObject).Highlight
                If areas IsNot Nothing Then
                    For Each area As FrameworkElement In areas
                        view.Content.Children.Add(area)
                    Next
                End If
            End If
            ' The grid is filled for any selected tag, whether or not it is a WSDataObject.
            Me.PropertyGrid.ItemsSource = Build(TreeModel.SelectedItem.Tag)
        End If
    End Sub

    Private Sub mnuCopy_Click(sender As Object, e As RoutedEventArgs) Handles mnuCopy.Click
        If TreeModel.SelectedItem Is Nothing Then Exit Sub
        If TypeOf TreeModel.SelectedItem.Tag Is WSDataObject Then
            ' The selected object is duplicated by serializing it with ToArray and reading it back
            ' through WSDataObject.Create. The copy is added to the page's own children, wherever
            ' the original sits in the tree.
            Dim MemoryBuffer As Byte() = CType(TreeModel.SelectedItem.Tag, WSDataObject).ToArray
            Dim s As New MemoryStream
            s.Write(MemoryBuffer, 0, MemoryBuffer.Length)
            s.Seek(0, SeekOrigin.Begin)
            m_Page.Children.Add(WSDataObject.Create(s))
            s.Close()
            view.Load(m_Page)
            FillTree(m_Page)
        End If
    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles mnuDelete.Click
        If TreeModel.SelectedItem Is Nothing Then Exit Sub
        If TypeOf TreeModel.SelectedItem.Tag Is WSDataObject Then
            Dim obj As WSDataObject = CType(TreeModel.SelectedItem.Tag, WSDataObject)
            ' Remove is called on the page's direct children only, and the view and tree are
            ' rebuilt afterwards either way.
            m_Page.Children.Remove(obj)
            view.Load(m_Page)
            FillTree(m_Page)
        End If
    End Sub

    ''' <summary>
    ''' "Löschen" of the property grid: empties the selected value and shows the page again.
    ''' </summary>
    Private Sub btnDel_Click(sender As Object, e As RoutedEventArgs) Handles btnDel.Click
        Dim Prop = TryCast(PropertyGrid.SelectedItem, PropertyObject)
        If Prop Is Nothing OrElse Not Prop.IsEditable Then Exit Sub
        Prop.Value = String.Empty
        PropertyGrid.Items.Refresh()
        ' The page view is reloaded only when a page exists; in script-only mode there is none.
        If m_Page IsNot Nothing Then view.Load(m_Page)
    End Sub

    ''' <summary>
    ''' Depth-first search for the item whose Tag is the same instance as Obj. When found, it
    ''' selects, expands and scrolls to that item and returns False. True means the subtree does not
    ''' contain Obj, so False tells the callers to stop.
    ''' </summary>
    Private Function SelectItem(ByRef Item As TreeViewItem, ByRef Obj As Object) As Boolean
        For Each SubItem As TreeViewItem In Item.Items
            If SubItem.Tag Is Obj Then
                SubItem.IsSelected = True
                SubItem.ExpandSubtree()
                SubItem.BringIntoView()
                Return False
            End If
            If SelectItem(SubItem, Obj) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the whole tree under a single Page root. Its children come from the page's
    ''' class-typed properties, String excluded, and Build walks them recursively.
    ''' </summary>
    Private Sub FillTree(ByVal Page As WSPage)
        TreeModel.DisposeAndClear()
        If Page IsNot Nothing Then
            Dim Root As New TreeViewItem
            Root.Header = "Page"
            Root.Tag = Page
            Dim Infos As IEnumerable(Of PropertyInfo) = Page.GetType.GetProperties.Where(Function(x) x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String").Select(Function(x) x)
            For Each Info As PropertyInfo In Infos
                Build(Root, Page, Info)
            Next
            TreeModel.Items.Add(Root)
        End If
    End Sub

    ''' <summary>
    ''' Adds nodes for one property of Obj. A getter with no parameters adds one node named after
    ''' the property, tagged with its value, and recurses over the declared property type's class
    ''' properties. A one-parameter getter is treated as an indexer: Obj itself is enumerated, and
    ''' each element gets a node named after its runtime type. Example: a List(Of T) property with a
    ''' class element type T gets its own node, and its Item indexer then adds one child per
    ''' element. Any other parameter count adds nothing.
    ''' </summary>
    Private Sub Build(ByRef Node As TreeViewItem, ByRef Obj As Object, ByRef Info As PropertyInfo)
        If Obj Is Nothing Then Exit Sub
        Dim Item As TreeViewItem
        Select Case Info.GetGetMethod.GetParameters.Length
            Case 0
                Item = New TreeViewItem
                Item.Header = Info.Name
                Item.Tag = Info.GetValue(Obj)
                Node.Items.Add(Item)
                Dim Infos As IEnumerable(Of PropertyInfo) = Info.PropertyType.GetProperties.Where(Function(x) x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String").Select(Function(x) x)
                For Each SubInfo As PropertyInfo In Infos
                    Build(Item, Item.Tag, SubInfo)
                Next
            Case 1
                For Each Entry As Object In Obj
                    Item = New TreeViewItem
                    Item.Header = Entry.GetType.Name
                    Item.Tag = Entry
                    Node.Items.Add(Item)
                    Dim Infos As IEnumerable(Of PropertyInfo) = Entry.GetType.GetProperties.Where(Function(x) x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String").Select(Function(x) x)
                    For Each SubInfo As PropertyInfo In Infos
                        Build(Item, Item.Tag, SubInfo)
                    Next
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Returns the property grid rows: a first ToString row for the object itself, then one row per
    ''' parameterless value-type or String property. A null tag returns Nothing, which empties the
    ''' grid.
    ''' </summary>
    Private Function Build(ByRef Obj As Object) As List(Of PropertyObject)
        If Obj Is Nothing Then Return Nothing
        Dim Result As New List(Of PropertyObject)
        Dim Infos As IEnumerable(Of PropertyInfo) = Obj.GetType.GetProperties.Where(Function(x) x.PropertyType.IsValueType OrElse x.PropertyType.Name = "String").Select(Function(x) x)
        Result.Add(New PropertyObject With {.Name = "ToString", .Source = Obj})
        For Each Info As PropertyInfo In Infos
            If Info.GetGetMethod.GetParameters.Length = 0 Then
                Result.Add(New PropertyObject With {.Name = Info.Name, .Source = Obj, .Info = Info})
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Converts a Preview pixel position into a fraction of the content size. The formula treats
    ''' MouseRect as scaled uniformly to fit Preview and centered in it. Example: MouseRect is
    ''' 0,0,200x100, Preview is 400x400 and Content is 200x100. Then Scale is 0.5, the vertical
    ''' margin is 100, and a click at (200,200) gives X = 100/200 = 0.5 and Y = 50/100 = 0.5.
    ''' </summary>
    Private Function GetRelativePoint(ByVal Position As Point) As Point
        Dim Area As Rect = view.MouseRect
        Dim Scale As Double = Math.Max(Area.Width / Preview.ActualWidth, Area.Height / Preview.ActualHeight)
        Dim X As Double = ((Position.X - (Preview.ActualWidth - Area.Width / Scale) * 0.5) * Scale + Area.X) / view.Content.Width
        Dim Y As Double = ((Position.Y - (Preview.ActualHeight - Area.Height / Scale) * 0.5) * Scale + Area.Y) / view.Content.Height
        Return New Point(X, Y)
    End Function

    Public Sub SetWSTextValue(ByVal Text As WSText, ByVal RemoveEntry As Boolean)
        ' The wrap width passed to BreakLine is the length of the text's current first line plus
        ' 5. An empty first line counts as 15, so the width becomes 20; a first line of 10
        ' characters gives 15.
        Dim LineLength As Integer = Text.Value.Split(ControlChars.Cr)(0).Length
        If LineLength = 0 Then LineLength = 15
        If m_TTList.SelectedItem IsNot Nothing Then
            Text.Value = m_TTList.SelectedItem.ToString.BreakLine(LineLength + 5)
            If RemoveEntry Then
                Dim Index As Integer = m_TTList.SelectedIndex
                CType(m_TTList.ItemsSource, ObservableCollection(Of String)).RemoveAt(Index)
                If m_TTList.Items.Count > 0 Then
                    ' Reselecting the same index after the removal selects the entry that followed
                    ' the removed one.
                    m_TTList.SelectedIndex = Index
                    m_TTList.ScrollIntoView(m_TTList.SelectedItem)
                End If
            End If
        End If
    End Sub

    Private Sub OpenScript(ByVal ScriptName As String)
        Try
            ' The script is ScriptName.vb in the compiler's directory. If it is missing, the
            ' Macro.vb resource template is loaded with RenameThisMacro replaced by the name, and
            ' m_ScriptFile still points to the new path, so the first Compile creates the file.
            Dim FileName As String = Path.Combine(Compiler.GetDirectory, ScriptName & ".vb")
            If File.Exists(FileName) Then
                txtCode.Text = File.ReadAllText(FileName)
                Title = "WS Script Editor - " & Path.GetFileName(FileName)
                m_ScriptFile = FileName
            Else
                Dim Reader As New StreamReader(Application.GetResourceStream(New Uri("/Scripting/Macro.vb", UriKind.Relative)).Stream)
                txtCode.Text = Reader.ReadToEnd.Replace("RenameThisMacro", ScriptName)
                Reader.Close()
                Title = "WS Script Editor - " & Path.GetFileName(FileName)
                m_ScriptFile = FileName
            End If
        Catch ex As Exception
            ' On any failure the editor is emptied and m_ScriptFile keeps its previous value.
            txtCode.Text = Nothing
            Title = "WS Script Editor"
        End Try
    End Sub

    Private Shared Function GetPage(ByVal Row As DataRow) As WSPage
        ' Only a Byte() in the File column is decoded as a page. Any other value returns Nothing,
        ' and the window then has no page.
        If TypeName(Row("File")) = "Byte()" Then
            Dim Buffer As Byte() = CType(Row("File"), Byte())
            Dim s As New MemoryStream(Buffer)
            Dim Page As WSPage = WSPage.Open(s)
            s.Close()
            Return Page
        Else
            Return Nothing
        End If
    End Function

End Class
