Imports System.IO
Imports System.IO.Compression
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The main part of the editor window: it shows the pages of one file group of a project on a
''' WSCDrawBoard, one page at a time, and holds the page, file and project commands.
''' </summary>
Partial Public Class CadEditor

    Private Shared m_LastActive As CadEditor

    Private m_Project As Project
    Private m_FileGroup As String
    Private m_Pages As PageEnumerator

    ''' <summary>
    ''' Opens the page Uri of the file group; an invalid or missing page opens the first page.
    ''' </summary>
    Public Sub New(Project As Project, fileGroup As String, Uri As PageUri)
        InitializeComponent()
        m_Project = Project
        m_FileGroup = fileGroup
        m_Pages = Project.DrawingSource.GetPageEnumerator(fileGroup)
        preview.Project = Project
        AddBindings()
        SetupInterpreter()

        If Uri.IsInvalid OrElse Not GotoPage(Uri) Then
            If m_Pages.MoveFirst Then LoadPage(m_Pages.Current)
        End If
        Reload()
    End Sub

#Region "Window"

    ''' <summary>
    ''' Loads the layout (CadEditor.xaml) into this window and takes its named controls; the
    ''' markup declares no class, so the fields are declared and wired here.
    ''' </summary>
    Public Sub InitializeComponent()
        If _contentLoaded Then Exit Sub
        _contentLoaded = True
        Application.LoadComponent(Me, New Uri("/" & GetType(CadEditor).Assembly.GetName.Name & ";component/CadEditor.xaml", UriKind.Relative))

        mnuWireTargetsWithId = FindName("mnuWireTargetsWithId")
        TBTray = FindName("TBTray")
        mnuLoadTB = FindName("mnuLoadTB")
        mnuSaveTB = FindName("mnuSaveTB")
        chkAutoSave = FindName("chkAutoSave")
        SSConfig = FindName("SSConfig")
        cmdToolbar = FindName("cmdToolbar")
        MacroToolbar = FindName("MacroToolbar")
        partToolbar = FindName("partToolbar")
        preview = FindName("preview")
        ddInterpreter = FindName("ddInterpreter")
        lstInterpreter = FindName("lstInterpreter")
        txtInput = FindName("txtInput")
        txtOutput = FindName("txtOutput")
        btnClear = FindName("btnClear")
        btnOutput = FindName("btnOutput")

        ' The handlers that a page with a class would name in its markup.
        SSConfig.AddHandler(MenuItem.ClickEvent, New RoutedEventHandler(AddressOf SmartScreen_Click))
        Dim MenuHandlers As New Dictionary(Of String, RoutedEventHandler) From {
            {"btnAddItem", AddressOf btnAddItem_Click}, {"btnAddSubItem", AddressOf btnAddSubItem_Click},
            {"btnRenameCmd", AddressOf btnRenameCmd_Click}, {"btnRenameItem", AddressOf btnRenameItem_Click},
            {"btnAddPart", AddressOf btnAddPart_Click}, {"btnAddSubPart", AddressOf btnAddSubPart_Click},
            {"btnDeleteItem", AddressOf btnDeleteItem_Click}, {"btnMoveItemUp", AddressOf btnMoveItemUp_Click},
            {"btnMoveItemDown", AddressOf btnMoveItemDown_Click}}
        For Each Key In {"CmdMenu", "MacroMenu", "PartMenu", "CmdBarMenu", "PartBarMenu"}
            For Each Item In DirectCast(Resources(Key), ContextMenu).Items.OfType(Of MenuItem)()
                AddHandler Item.Click, MenuHandlers(CStr(Item.Tag))
            Next
        Next
        For Each Bar In {cmdToolbar, MacroToolbar, partToolbar}
            Bar.AddHandler(UIElement.PreviewMouseRightButtonDownEvent, New MouseButtonEventHandler(AddressOf Toolbar_MouseRightButtonDown))
        Next
        cmdToolbar.AddHandler(Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf CmdButton_Click))
        AddHandler DirectCast(FindName("mnuStickers"), MenuItem).Click, AddressOf mnuStickers_Click
        AddHandler DirectCast(FindName("mnuArticle"), MenuItem).Click, AddressOf mnuArticle_Click
        AddHandler DirectCast(FindName("mnuSelectionInfo"), MenuItem).Click, AddressOf mnuSelectionInfo_Click
        For Each MenuName In {"mnuMultiPage", "mnuClicknDraw"}
            DirectCast(FindName(MenuName), MenuItem).ItemsSource = MPResources.GetXamlFiles()
            AddHandler DirectCast(FindName(MenuName), MenuItem).Click, AddressOf mnuMultiPage_Click
        Next
        AddHandler Activated, Sub() m_LastActive = Me
        AddHandler Closed, AddressOf CadEditor_Closed
        AddHandler Loaded, AddressOf CadEditor_Loaded
    End Sub

    ''' <summary>
    ''' A right click on a toolbar button opens that button's menu for its item.
    ''' </summary>
    Private Sub Toolbar_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim Element As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While Element IsNot Nothing AndAlso Not TypeOf Element Is Button AndAlso Not Element Is sender
            Element = VisualTreeHelper.GetParent(Element)
        End While
        If TypeOf Element Is Button AndAlso DirectCast(Element, Button).ContextMenu IsNot Nothing Then
            ToolbarButton_MouseRightButtonDown(Element, e)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A command button runs its command lines in the interpreter.
    ''' </summary>
    Private Sub CmdButton_Click(sender As Object, e As RoutedEventArgs)
        Dim Cmd As Bars.Command = TryCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, Bars.Command)
        If Cmd IsNot Nothing Then txtInput.Execute(Cmd.CommandText)
    End Sub

    ''' <summary>
    ''' The toolbars are read once for all editors.
    ''' </summary>
    Private Async Sub CadEditor_Loaded(sender As Object, e As RoutedEventArgs)
        If m_Bars Is Nothing Then m_Bars = Await Bars.Load()
        TBTray.DataContext = m_Bars
        preview.Focus()
    End Sub

    Private Sub CadEditor_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not TrySave() Then e.Cancel = True
    End Sub

    Private Sub CadEditor_Closed(sender As Object, e As EventArgs)
        If m_LastActive Is Me Then m_LastActive = Nothing
        CloseFileExplorer()
        CloseLabelCreator()
        preview.ClosePartProperties()
        preview.ClosePageProperties()
    End Sub

    ''' <summary>
    ''' The editor window that is active now, or Nothing.
    ''' </summary>
    Public Shared Function GetActiveWindow() As CadEditor
        If Application.Current Is Nothing Then Return Nothing
        Return Application.Current.Windows.OfType(Of CadEditor).FirstOrDefault(Function(x) x.IsActive)
    End Function

    ''' <summary>
    ''' The editor window that was active last and is still open, or Nothing.
    ''' </summary>
    Public Shared Function GetLastActiveWindow() As CadEditor
        Return m_LastActive
    End Function

    Private Sub mnuLoadTB_Click(sender As Object, e As RoutedEventArgs) Handles mnuLoadTB.Click
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Symbolleisten (*.xml)|*.xml", .InitialDirectory = Config.ApplicationPath, .FileName = "editortoolbars.xml"}
        If Dialog.ShowDialog(Me).GetValueOrDefault Then LoadToolbars(Dialog.FileName)
    End Sub

    Private Async Sub LoadToolbars(Path As String)
        m_Bars = Await Bars.Load(Path)
        For Each Editor In Application.Current.Windows.OfType(Of CadEditor)
            Editor.TBTray.DataContext = m_Bars
        Next
    End Sub

    Private Sub mnuSaveTB_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveTB.Click
        If m_Bars Is Nothing Then Exit Sub
        Try
            m_Bars.Save()
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Symbolleisten konnten nicht gespeichert werden.")
        End Try
    End Sub

    ''' <summary>
    ''' A page template of the menus "Seiten erzeugen" (the pages it makes go into the project at
    ''' this editor's page) and "Seitenvorlage bearbeiten" (the template in its editor).
    ''' </summary>
    Private Sub mnuMultiPage_Click(sender As Object, e As RoutedEventArgs)
        Dim File = TryCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, ResFile)
        If File Is Nothing Then Exit Sub
        Try
            If sender Is FindName("mnuClicknDraw") Then
                Call New MultiPage.ClicknDraw(File.FileName).Show()
            Else
                Dim Adapter = MultiPage.XamlAdapter.Create(File.FileName, m_Project)
                If Adapter IsNot Nothing Then
                    ' The pages go to this editor's file group, not config.xml's default one.
                    Adapter.FileGroup = m_FileGroup
                    Adapter.SaveToDrawing()
                End If
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Seitenvorlage")
        End Try
    End Sub

    ''' <summary>
    ''' Stickers for the listed parts of this file group (Sticker.xml, Filter.xml), one printed
    ''' sheet per visual.
    ''' </summary>
    Private Sub mnuStickers_Click(sender As Object, e As RoutedEventArgs)
        Dim Parts = New WSCParser().GetSmallParts(m_Project.DrawingPath, m_FileGroup)
        Dim Dialog As New PrintDialog
        If Parts Is Nothing OrElse Not Dialog.ShowDialog().GetValueOrDefault Then Exit Sub
        For Each Sheet In New StickerPage(New Sticker(Parts)).Draw()
            Dialog.PrintVisual(Sheet, "Etiketten")
        Next
    End Sub

    ''' <summary>
    ''' The first selected part goes into the part drawings (Drawings table) under its name and
    ''' article.
    ''' </summary>
    Private Sub mnuArticle_Click(sender As Object, e As RoutedEventArgs)
        Dim Part = preview.ViewModel.LastSelection.OfType(Of WSPart).FirstOrDefault
        If Part IsNot Nothing Then Call New ArticleEditor(ArticleEditor.EditorMode.Insert) With {.Owner = Me}.ShowDialog(New ArticleViewModel(Part))
    End Sub

    ''' <summary>
    ''' The board's selection as a list: a click selects the item again, Shift+click unselects it.
    ''' </summary>
    Private Sub mnuSelectionInfo_Click(sender As Object, e As RoutedEventArgs)
        Call New Window With {.Owner = Me, .Title = "Auswahl", .SizeToContent = SizeToContent.WidthAndHeight, .Content = New SelectionInfo With {.DataContext = preview}}.Show()
    End Sub

#End Region

#Region "Page"

    Public ReadOnly Property CurrentProject As Project
        Get
            Return m_Project
        End Get
    End Property

    Public ReadOnly Property Page As WSPage
        Get
            Return preview.ViewModel.Page
        End Get
    End Property

    ''' <summary>
    ''' Pages are saved without asking when the page changes.
    ''' </summary>
    Public ReadOnly Property AutoSave As Boolean
        Get
            Return chkAutoSave.IsChecked.GetValueOrDefault
        End Get
    End Property

    Private ReadOnly Property CurrentNumber As Integer
        Get
            Return Page.Id.GetPageNumber
        End Get
    End Property

    ''' <summary>
    ''' Loads the page file onto the board. Pages with labelled parts (a Bennenung text) are
    ''' labelled group by group (Reload): parts of the same id share one label.
    ''' </summary>
    Private Sub LoadPage(File As String)
        m_Enumerator = Nothing
        Dim NewPage As WSPage = m_Project.DrawingSource.Load(File, False)
        preview.Load(NewPage)
        preview.CurrentCRC = NewPage.CalculateCRC32
        m_CurrentFile = File
        If NewPage.Children.OfType(Of WSPart).Any(Function(x) x.GetTextParameter(TextParameters.Bennenung) IsNot Nothing) Then
            m_GroupKey = Function(x) DirectCast(x, WSPart).Id.Value
        Else
            m_GroupKey = Nothing
        End If
        UpdateTitle()
        UpdateFileExplorer()
    End Sub

    ''' <summary>
    ''' Goes to the page; False when the group has no such page. A point in the Uri is shown.
    ''' </summary>
    Public Function GotoPage(Uri As PageUri) As Boolean
        m_Pages.Invalidate()
        If Uri.IsInvalid OrElse Not m_Pages.MoveTo(Uri) Then Return False
        LoadPage(m_Pages.Current)
        If Uri.Point <> WSPoint.Zero Then preview.ViewModel.MarkPoint(Uri.Point)
        Return True
    End Function

    ''' <summary>
    ''' True when the page may be left: it is unchanged, was saved, or the user drops the changes.
    ''' </summary>
    Public Function TrySave() As Boolean
        If Page Is Nothing OrElse preview.CurrentCRC = Page.CalculateCRC32 Then Return True
        If AutoSave Then Return Save()
        Select Case New MessageBox(Me).ShowDialog("Seite speichern", "Die Seite " & Page.Id.GetPageId & " wurde geändert. Speichern?", MessageBox.MessageBoxOptions.HasYes Or MessageBox.MessageBoxOptions.HasNo)
            Case MessageBox.MessageBoxResult.Yes
                Return Save()
            Case MessageBox.MessageBoxResult.No
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Writes the page into its file. A labelling pass ends here.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            preview.SubmitTextBox()
            m_Project.DrawingSource.Save(Page)
            preview.CurrentCRC = Page.CalculateCRC32
            m_Enumerator = Nothing
            UpdateTitle()
            Return True
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Seite konnte nicht gespeichert werden.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the page again from its file, e.g. after its parts were renamed in the files.
    ''' </summary>
    Public Sub ReloadFromFile()
        m_Pages.Invalidate()
        Dim Uri As PageUri = Page.Id
        If Not GotoPage(Uri) AndAlso m_Pages.MoveFirst Then LoadPage(m_Pages.Current)
        UpdateFileExplorer()
    End Sub

    Private Sub UpdateTitle()
        Title = m_Project.Name & " [" & m_FileGroup & "   Bl." & Page.Id.GetPageId & "]"
    End Sub

#End Region

End Class
