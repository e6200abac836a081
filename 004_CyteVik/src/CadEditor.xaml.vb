' CadEditor is the editor window around a drawing board (preview). It has four jobs: walking
' through the labelled parts on a page to rename them, editing the command, macro and part
' toolbars held in the shared Bars object, managing one companion file explorer window and one
' label creator window, and switching the command-line interpreter. The renaming walk is a chain
' of calls. Reload builds the grouped enumerator and opens the first text box. Each TextBoxClosed
' applies the entered text and advances to the next group, and Save runs after the last group.
' TargetClicked saves, changes page and calls Reload to start a new walk.
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class CadEditor
    Inherits WindowBase

#Region "Private Fields"

    ''' <summary>
    ''' To iterate through the GroupAttribute.
    ''' </summary>
    Private m_Enumerator As IEnumerator(Of IGrouping(Of String, WSDataObject))

    ''' <summary>
    ''' Used for the group attribute of the WSDataObjects.
    ''' </summary>
    Private m_GroupKey As Func(Of WSDataObject, String)

    ''' <summary>
    ''' CurrentFile
    ''' </summary>
    Private m_CurrentFile As String

    ''' <summary>
    ''' Bars
    ''' </summary>
    Private Shared m_Bars As Bars

    ''' <summary>
    ''' Nothing while no explorer window is open. ShowFileExplorer sets it, OnFileExplorerClosed
    ''' clears it, and Reload uses it to keep the explorer's selection in step with the current
    ''' file.
    ''' </summary>
    Private m_FileExplorer As FileExplorer

    ''' <summary>
    ''' Nothing while no label creator window is open. ShowLabelCreator sets it and
    ''' OnLabelCreatorClosed clears it, so at most one label creator exists per editor.
    ''' </summary>
    Private m_LabelCreator As Labels.LabelCreator

#End Region 'Private Fields

#Region "Controls"

    Friend WithEvents mnuWireTargetsWithId As MenuItem
    Friend WithEvents TBTray As ToolBarTray
    Friend WithEvents mnuLoadTB As MenuItem
    Friend WithEvents mnuSaveTB As MenuItem
    Friend WithEvents chkAutoSave As CheckBox
    Friend WithEvents SSConfig As ContextMenu
    Friend WithEvents cmdToolbar As ToolBar
    Friend WithEvents MacroToolbar As ToolBar
    Friend WithEvents partToolbar As ToolBar
    ''' <summary>
    ''' Drawing board whose view model page supplies the parts for the renaming walk; its
    ''' TargetClicked and TextBoxClosed events drive that walk.
    ''' </summary>
    Friend WithEvents preview As WSCDrawBoard
    Friend WithEvents ddInterpreter As Xceed.Wpf.Toolkit.DropDownButton
    Friend WithEvents lstInterpreter As ListBox
    Friend WithEvents txtInput As CmdLine
    Friend WithEvents txtOutput As TextBox
    Friend WithEvents btnClear As Button
    Friend WithEvents btnOutput As Primitives.ToggleButton

#End Region 'Controls

    ''' <summary>
    ''' Syncs the file explorer, then starts the renaming walk. The walk starts only when both a
    ''' current file and a group key are set. Only WSParts with a Bennenung text parameter count,
    ''' ordered by Position.ToLinear() and then grouped by m_GroupKey. LINQ GroupBy keeps the order
    ''' in which each key first appears. Example: parts A(K1), B(K2), C(K1) in linear order give
    ''' groups K1{A,C}, then K2{B}, so K1 is edited first and covers both A and C.
    ''' </summary>
    Private Sub Reload()

        If m_FileExplorer IsNot Nothing Then
            ' Holding Left Shift adds the current file to the explorer's selection; otherwise it
            ' replaces the selection. The file name is lowercased, as in UpdateFileExplorer.
            If Keyboard.IsKeyDown(Key.LeftShift) Then
                m_FileExplorer.AddSelection(IO.Path.GetFileName(m_CurrentFile).ToLower)
            Else
                m_FileExplorer.SelectFile(IO.Path.GetFileName(m_CurrentFile).ToLower)
            End If
        End If

        Me.Activate()

        If m_CurrentFile IsNot Nothing Then
            If m_GroupKey IsNot Nothing Then
                Try
                    Dim LabelGroups = (From x As WSPart In preview.ViewModel.Page.Children.OfType(Of WSPart)() _
                                    Where x.GetTextParameter(WSDataObject.TextParameters.Bennenung) IsNot Nothing _
                                    Order By x.Position.ToLinear()).GroupBy(Of String)(m_GroupKey)

                    m_Enumerator = LabelGroups.GetEnumerator

                    ' Centres the view on the first part of the first group and opens its text
                    ' box. preview_TextBoxClosed continues from here, using the same m_Enumerator.
                    If m_Enumerator.MoveNext Then
                        Dim part As WSPart = DirectCast(m_Enumerator.Current.First, WSPart)

                        preview.ViewModel.SetViewPort(part)
                        preview.ShowTextBox(part.GetTextParameter(WSDataObject.TextParameters.Bennenung))
                    Else
                        Me.Close()
                    End If
                Catch ex As Exception
                    ' Any failure while grouping or showing the first text box also closes the
                    ' window, rather than leaving a walk half started.
                    Me.Close()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the TargetClicked event of the preview/WSCDrawBoard control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="TargetClickedEventArgs"/> instance containing the event data.</param>
    Private Sub preview_TargetClicked(sender As Object, e As TargetClickedEventArgs) Handles preview.TargetClicked
        ' The target value is split on spaces and only the last token is parsed as a page address;
        ' for example "A B C" yields "C".
        If e.Target IsNot Nothing Then
            Dim newerPage As New PageUri(e.Target.Value.Split(" "c).LastOrDefault)

            If Not newerPage.IsInvalid Then
                ' The order matters: the current page is saved first, and navigation stops if
                ' saving fails, so edits are not dropped. Reload runs only after a successful page
                ' change, which restarts the walk on the new page.
                If TrySave() Then
                    If GotoPage(newerPage) Then

                        Reload()

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only while a walk is active, meaning m_Enumerator is set. On submit, the text goes into
    ''' the Bennenung parameter of every part in the current group, so all parts sharing a group key
    ''' get the same name. Then the walk moves to the next group, or saves after the last one. On
    ''' cancel, the enumerator is cleared, which stops the walk; later text box closes are ignored.
    ''' </summary>
    Private Sub preview_TextBoxClosed(sender As Object, e As TextBoxEventArgs) Handles preview.TextBoxClosed
        If m_Enumerator IsNot Nothing Then
            If e.Submit Then
                For Each part As WSPart In m_Enumerator.Current
                    part.GetTextParameter(WSDataObject.TextParameters.Bennenung).Value = e.TextBox.Text
                Next

                If m_Enumerator.MoveNext Then
                    ' DirectCast is valid because Reload builds the groups only from WSPart items.
                    Dim part As WSPart = DirectCast(m_Enumerator.Current.First, WSPart)

                    preview.ViewModel.SetViewPort(part)
                    preview.ShowTextBox(part.GetTextParameter(WSDataObject.TextParameters.Bennenung))
                Else
                    Save()
                End If
            Else
                m_Enumerator = Nothing
            End If
        End If
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        txtOutput.Clear()
    End Sub

    ''' <summary>
    ''' The menu item's Tag holds an integer bit flag. Checking sets that bit with Or, and
    ''' unchecking clears it with And Not. Example: config 5 (binary 101) and Tag 4, unchecked,
    ''' gives 5 And Not 4 = 1; config 5 and Tag 2, checked, gives 7.
    ''' </summary>
    Private Sub SmartScreen_Click(sender As Object, e As RoutedEventArgs)
        Dim mnu As MenuItem = DirectCast(e.OriginalSource, MenuItem)
        Dim nConfig As Integer = CInt(mnu.Tag)

        If mnu.IsChecked Then
            preview.SmartScreenConfig = preview.SmartScreenConfig Or nConfig
        Else
            preview.SmartScreenConfig = preview.SmartScreenConfig And (Not nConfig)
        End If
    End Sub

    ''' <summary>
    ''' Offers a copy effect only for a "WSCData" payload that is a tree.FilterRow whose file is not
    ''' null. Other payloads are left unhandled, so the default drop effect applies.
    ''' </summary>
    Private Sub MacroToolbar_DragOver(sender As Object, e As DragEventArgs) Handles MacroToolbar.DragEnter, MacroToolbar.DragOver
        If e.Data.GetDataPresent("WSCData") AndAlso TypeOf e.Data.GetData("WSCData") Is tree.FilterRow AndAlso Not DirectCast(e.Data.GetData("WSCData"), tree.FilterRow).IsFileNull Then
            e.Effects = DragDropEffects.Copy
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Repeats the type and file checks because Drop can still be raised for data that DragOver did
    ''' not accept. m_Bars is Shared, so the macro is added to the list used by every CadEditor
    ''' instance.
    ''' </summary>
    Private Sub MacroToolbar_Drop(sender As Object, e As DragEventArgs) Handles MacroToolbar.Drop
        If e.Data.GetDataPresent("WSCData") AndAlso TypeOf e.Data.GetData("WSCData") Is tree.FilterRow Then
            Dim row = DirectCast(e.Data.GetData("WSCData"), tree.FilterRow)

            If Not row.IsFileNull Then
                Dim macro As New MultiPage.DBMacro With {.Name = row.Name, .Path = row.Path}
                m_Bars.MacroList.Add(macro)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only reacts when raised from a menu item. The multiline dialog is prefilled with the
    ''' clipboard text. GetValueOrDefault turns a null dialog result into False, so only an explicit
    ''' OK adds a new top-level command.
    ''' </summary>
    Private Sub btnAddItem_Click(sender As Object, e As RoutedEventArgs)

        If TypeOf sender Is MenuItem Then
            Dim uiex As New UserInputEx(Me)
            Dim txt As String

            uiex.MultiLine = True

            txt = String.Empty

            If uiex.ShowDialog("Neue Kommandoschaltfläche", "Bitte Kommandozeile eingeben:", Clipboard.GetText, txt, UserInput.UserInputOptions.Default).GetValueOrDefault Then
                m_Bars.CmdList.Add(New Bars.Command With {.CommandText = txt})
            End If
        End If
    End Sub


    ''' <summary>
    ''' Changes the command text and also sets CommandName to the same text, so the button caption
    ''' follows the command. Cancelling or entering empty text changes nothing.
    ''' </summary>
    Private Sub btnRenameCmd_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            Dim mnu As MenuItem = DirectCast(sender, MenuItem)
            If TypeOf mnu.DataContext Is Bars.Command Then
                Dim cmd As Bars.Command = DirectCast(mnu.DataContext, Bars.Command)
                Dim uiex As New UserInputEx(Me)
                Dim txt As String = Nothing
                uiex.MultiLine = True
                If uiex.ShowDialog("Kommando editieren", "Bitte das Kommando editieren:", cmd.CommandText, txt, UserInput.UserInputOptions.WindowTopMost).GetValueOrDefault AndAlso Not String.IsNullOrEmpty(txt) Then
                    cmd.CommandText = txt
                    cmd.CommandName = txt
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Adds a child command under the command in the menu's DataContext. That DataContext is put
    ''' there by ToolbarButton_MouseRightButtonDown.
    ''' </summary>
    Private Sub btnAddSubItem_Click(sender As Object, e As RoutedEventArgs)

        If TypeOf sender Is MenuItem Then
            Dim uiex As New UserInputEx(Me)
            Dim txt As String

            uiex.MultiLine = True

            txt = String.Empty

            If uiex.ShowDialog("Neue Kommandoschaltfläche", "Bitte Kommandozeile eingeben:", Clipboard.GetText, txt, UserInput.UserInputOptions.Default).GetValueOrDefault Then
                DirectCast(DirectCast(sender, MenuItem).DataContext, Bars.Command).Children.Add(New Bars.Command With {.CommandText = txt})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the first WSPart in the board's last selection; nothing is added when no part is
    ''' selected.
    ''' </summary>
    Private Sub btnAddPart_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            Dim selWSPart As WSPart = preview.ViewModel.LastSelection.OfType(Of WSPart).FirstOrDefault
            If selWSPart IsNot Nothing Then
                m_Bars.PartList.Add(New Bars.Part(preview.ViewModel, selWSPart))
            End If
        End If
    End Sub

    Private Sub btnAddSubPart_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            If TypeOf DirectCast(sender, MenuItem).DataContext Is Bars.Part Then
                Dim selWSPart As WSPart = preview.ViewModel.LastSelection.OfType(Of WSPart).FirstOrDefault
                If selWSPart IsNot Nothing Then
                    DirectCast(DirectCast(sender, MenuItem).DataContext, Bars.Part).Children.Add(New Bars.Part(preview.ViewModel, selWSPart))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the item type in the menu's DataContext. Commands and parts live in trees and
    ''' are removed recursively; macros form a flat list.
    ''' </summary>
    Private Sub btnDeleteItem_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            Dim mnu As MenuItem = DirectCast(sender, MenuItem)
            If TypeOf mnu.DataContext Is Bars.Command Then
                RemoveFromTree(Of Bars.Command)(DirectCast(mnu.DataContext, Bars.Command), m_Bars.CmdList)
            ElseIf TypeOf mnu.DataContext Is MultiPage.DBMacro Then
                m_Bars.MacroList.[Remove](DirectCast(mnu.DataContext, MultiPage.DBMacro))
            ElseIf TypeOf mnu.DataContext Is Bars.Part Then
                RemoveFromTree(Of Bars.Part)(DirectCast(mnu.DataContext, Bars.Part), m_Bars.PartList)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Depth-first search. The item is removed from the first list that contains it; otherwise each
    ''' sibling's Children are searched. The constraint T As ToolbarItemBase(Of T) makes Children a
    ''' list of the same type, so the recursion type-checks. An item found nowhere leaves the tree
    ''' unchanged.
    ''' </summary>
    Private Sub RemoveFromTree(Of T As CadEditor.Bars.ToolbarItemBase(Of T))(Item As T, Tree As IList(Of T))
        If Tree.Contains(Item) Then
            Tree.Remove(Item)
        Else
            For Each s As T In Tree
                RemoveFromTree(Of T)(Item, s.Children)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the caption changes; CommandText and the part itself stay as they are. Commands get a
    ''' multiline dialog and parts a single-line one, and empty input is ignored.
    ''' </summary>
    Private Sub btnRenameItem_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            Dim mnu As MenuItem = DirectCast(sender, MenuItem)
            If TypeOf mnu.DataContext Is Bars.Command Then
                Dim cmd As Bars.Command = DirectCast(mnu.DataContext, Bars.Command)
                Dim uiex As New UserInputEx(Me)
                Dim txt As String = Nothing
                uiex.MultiLine = True
                If uiex.ShowDialog("Schaltfläche umbenennen", "Bitte einen neuen Namen für die Schaltfläche eingeben:", cmd.CommandName, txt, UserInput.UserInputOptions.WindowTopMost).GetValueOrDefault AndAlso Not String.IsNullOrEmpty(txt) Then
                    cmd.CommandName = txt
                End If
            ElseIf TypeOf mnu.DataContext Is Bars.Part Then
                Dim prt As Bars.Part = DirectCast(mnu.DataContext, Bars.Part)
                Dim uiex As New UserInputEx(Me)
                Dim txt As String = Nothing
                If uiex.ShowDialog("Schaltfläche umbenennen", "Bitte einen neuen Namen für die Schaltfläche eingeben:", prt.PartName, txt, UserInput.UserInputOptions.WindowTopMost).GetValueOrDefault AndAlso Not String.IsNullOrEmpty(txt) Then
                    prt.PartName = txt
                End If
            End If
        End If
    End Sub

    Private Sub btnMoveItemUp_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            Dim mnu As MenuItem = DirectCast(sender, MenuItem)
            If TypeOf mnu.DataContext Is Bars.Command Then
                MoveUpInTree(Of Bars.Command)(DirectCast(mnu.DataContext, Bars.Command), m_Bars.CmdList)
            ElseIf TypeOf mnu.DataContext Is MultiPage.DBMacro Then
                ' Macros form a flat list, so the move is done inline. Index 0 stays where it is.
                Dim macro As MultiPage.DBMacro = DirectCast(mnu.DataContext, MultiPage.DBMacro)
                Dim index As Integer = m_Bars.MacroList.IndexOf(macro)
                If index > 0 Then
                    m_Bars.MacroList.Remove(macro)
                    m_Bars.MacroList.Insert(index - 1, macro)
                End If
            ElseIf TypeOf mnu.DataContext Is Bars.Part Then
                MoveUpInTree(Of Bars.Part)(DirectCast(mnu.DataContext, Bars.Part), m_Bars.PartList)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Swaps the item with its previous sibling by removing it and inserting it one place earlier.
    ''' Example: in [a,b,c], c has index 2; removing it gives [a,b], and inserting at 1 gives
    ''' [a,c,b]. An item never leaves its own sibling list, and the first item stays put.
    ''' </summary>
    Private Sub MoveUpInTree(Of T As CadEditor.Bars.ToolbarItemBase(Of T))(Item As T, Tree As IList(Of T))
        If Tree.Contains(Item) Then
            Dim index As Integer = Tree.IndexOf(Item)

            If index > 0 Then
                Tree.Remove(Item)
                Tree.Insert(index - 1, Item)
            End If
        Else
            For Each s As T In Tree
                MoveUpInTree(Of T)(Item, s.Children)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveUpInTree. Example: in [a,b,c], a has index 0; removing it gives [b,c], and
    ''' inserting at 1 gives [b,a,c]. The last item stays put because its index equals Count-1.
    ''' </summary>
    Private Sub MoveDownInTree(Of T As CadEditor.Bars.ToolbarItemBase(Of T))(Item As T, Tree As IList(Of T))
        If Tree.Contains(Item) Then
            Dim index As Integer = Tree.IndexOf(Item)

            If index < Tree.Count - 1 Then
                Tree.Remove(Item)
                Tree.Insert(index + 1, Item)
            End If
        Else
            For Each s As T In Tree
                MoveDownInTree(Of T)(Item, s.Children)
            Next
        End If
    End Sub

    Private Sub btnMoveItemDown_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is MenuItem Then
            Dim mnu As MenuItem = DirectCast(sender, MenuItem)
            If TypeOf mnu.DataContext Is Bars.Command Then
                MoveDownInTree(Of Bars.Command)(DirectCast(mnu.DataContext, Bars.Command), m_Bars.CmdList)
            ElseIf TypeOf mnu.DataContext Is MultiPage.DBMacro Then
                Dim macro As MultiPage.DBMacro = DirectCast(mnu.DataContext, MultiPage.DBMacro)
                Dim index As Integer = m_Bars.MacroList.IndexOf(macro)
                If index < m_Bars.MacroList.Count - 1 Then
                    m_Bars.MacroList.Remove(macro)
                    m_Bars.MacroList.Insert(index + 1, macro)
                End If
            ElseIf TypeOf mnu.DataContext Is Bars.Part Then
                MoveDownInTree(Of Bars.Part)(DirectCast(mnu.DataContext, Bars.Part), m_Bars.PartList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the button's DataContext onto its context menu before opening it. The menu item
    ''' handlers find the toolbar item they act on through mnu.DataContext.
    ''' </summary>
    Private Sub ToolbarButton_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        If TypeOf sender Is Button Then
            Dim btn As Button = DirectCast(sender, Button)
            btn.ContextMenu.DataContext = btn.DataContext
            btn.ContextMenu.IsOpen = True
        End If
    End Sub

#Region "FileExplorer"

    ''' <summary>
    ''' Keeps a single explorer window. The first call creates it for the board's project and the
    ''' current file name; later calls only bring it to the front.
    ''' </summary>
    Private Sub ShowFileExplorer()
        If m_FileExplorer Is Nothing Then
            m_FileExplorer = New FileExplorer(preview.Project, IO.Path.GetFileNameWithoutExtension(m_CurrentFile), IO.Path.GetFileName(m_CurrentFile))

            AddHandler m_FileExplorer.Closing, AddressOf OnFileExplorerClosed
            AddHandler m_FileExplorer.FileExplorerPropertyChanged, AddressOf OnFileExplorerPropertyChanged
            m_FileExplorer.Show()
        Else
            m_FileExplorer.Activate()
        End If
    End Sub

    Private Sub UpdateFileExplorer()
        If m_FileExplorer IsNot Nothing Then
            m_FileExplorer.UpdateFileExplorer(IO.Path.GetFileName(m_CurrentFile).ToLower)
        End If
    End Sub

    ''' <summary>
    ''' This overload always replaces any existing explorer. Closing the old one raises Closing, so
    ''' OnFileExplorerClosed detaches its handlers and clears the field before the new window is
    ''' assigned.
    ''' </summary>
    Private Sub ShowFileExplorer(list As List(Of PageFile))
        If m_FileExplorer IsNot Nothing Then
            m_FileExplorer.Close()
        End If

        m_FileExplorer = New FileExplorer(preview.Project, IO.Path.GetFileNameWithoutExtension(m_CurrentFile), list)

        AddHandler m_FileExplorer.Closing, AddressOf OnFileExplorerClosed
        AddHandler m_FileExplorer.FileExplorerPropertyChanged, AddressOf OnFileExplorerPropertyChanged
        m_FileExplorer.Show()
    End Sub


    ''' <summary>
    ''' Closes the FileExplorer
    ''' </summary>
    Public Sub CloseFileExplorer()
        If m_FileExplorer IsNot Nothing Then
            m_FileExplorer.Close()
        End If
    End Sub

    ''' <summary>
    ''' Called if the FileExplorer is closed.
    ''' </summary>
    Private Sub OnFileExplorerClosed(sender As Object, e As EventArgs)

        ' Detaching both handlers means the closed window's events no longer reach this editor.
        ' Clearing the field makes the next ShowFileExplorer create a fresh window.
        RemoveHandler m_FileExplorer.Closing, AddressOf OnFileExplorerClosed
        RemoveHandler m_FileExplorer.FileExplorerPropertyChanged, AddressOf OnFileExplorerPropertyChanged
        m_FileExplorer = Nothing
    End Sub

    Private Sub OnFileExplorerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    End Sub


#End Region 'FileExplorer

#Region "LabelCreator"

    ''' <summary>
    ''' Same single-window pattern as the file explorer. When the label creator is already open, it
    ''' is brought forward and its Update is called instead of a second window being created.
    ''' </summary>
    Private Sub ShowLabelCreator()
        If m_LabelCreator Is Nothing Then
            m_LabelCreator = New Labels.LabelCreator(Me)

            AddHandler m_LabelCreator.Closing, AddressOf OnLabelCreatorClosed
            m_LabelCreator.Show()
        Else
            m_LabelCreator.Activate()
            m_LabelCreator.Update()
        End If
    End Sub

    ''' <summary>
    ''' Closes the LabelCreator
    ''' </summary>
    Public Sub CloseLabelCreator()
        If m_LabelCreator IsNot Nothing Then
            m_LabelCreator.Close()
        End If
    End Sub

    ''' <summary>
    ''' Called if the LabelCreator is closed.
    ''' </summary>
    Private Sub OnLabelCreatorClosed(sender As Object, e As EventArgs)

        ' Clearing the field lets ShowLabelCreator create a new window next time.
        RemoveHandler m_LabelCreator.Closing, AddressOf OnLabelCreatorClosed
        m_LabelCreator = Nothing
    End Sub

#End Region 'LabelCreator

    ''' <summary>
    ''' Switches only when something is selected, an interpreter is active and the chosen name
    ''' differs from the current one. The new interpreter gets the board as its DataContext. The
    ''' choice is stored in the settings so it is kept for later sessions. Failures are shown as an
    ''' error, and the dropdown closes either way.
    ''' </summary>
    Private Sub lstInterpreter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstInterpreter.SelectionChanged
        Dim ActiveInterpreter As InterpreterBase = txtInput.Interpreter
        Dim lst As ListBox = DirectCast(sender, ListBox)

        If lst.SelectedValue IsNot Nothing Then
            Dim selInterpreter As String = lst.SelectedValue.ToString

            If ActiveInterpreter IsNot Nothing AndAlso Not String.IsNullOrEmpty(selInterpreter) Then
                If selInterpreter <> ActiveInterpreter.InterpreterName Then
                    ' Ein neuer Interpreter wurde in der Liste angeklickt.
                    Try
                        txtInput.SetInterpreter(selInterpreter, m_Compiler)
                        txtInput.Interpreter.DataContext = preview

                        My.Settings.Interpreter = selInterpreter
                        My.Settings.Save()
                    Catch ex As Exception
                        ErrorMsg.Show(ex, "Der Interpreter konnte nicht gestartet werden.")
                    End Try

                    ddInterpreter.IsOpen = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the dropdown on any click in the list. This also covers clicking the interpreter that
    ''' is already active, which SelectionChanged ignores.
    ''' </summary>
    Private Sub lstInterpreter_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lstInterpreter.MouseLeftButtonUp
        ddInterpreter.IsOpen = False
    End Sub

End Class
