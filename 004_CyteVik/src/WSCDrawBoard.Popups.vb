' Provides the drawing board's overlay and smart-screen layers, deletion and selection, script
' execution, the hover popup, the property windows and the CanExecute checks for routed commands.
' Most actions edit m_VM and then call m_VM.Render, while undo points go through m_MemCopy. The
' hover popup is driven by MouseMove together with m_PopupDelay and m_BlockPopupScan, and the
' popup's own mouse events reset those fields. The part and page property windows are created on
' first use and reused until their Closing handler drops the reference.
Imports Teldatra.CadLib
Imports Teldatra.Modules
Imports System.Windows.Controls
Imports System.Windows.Media
Imports CadControls
Imports ProgressDialog

Imports System.ComponentModel
Imports System.IO

Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Data


Imports Teldatra.CadLib.ExceptionHelper
Imports Extensions.WSPageExtension


Partial Public Class WSCDrawBoard : Inherits Canvas : Implements INotifyPropertyChanged : Implements IToolDockable
    ''' <summary>
    ''' Current mouse tool; popup scanning, part sizing and the copy checks only act in
    ''' MouseTool.Mark.
    ''' </summary>
    Private m_MouseMode As MouseTool
    ''' <summary>
    ''' Time before which the hover popup stays open even when no part is under the cursor.
    ''' </summary>
    Private m_PopupDelay As Date
    ''' <summary>
    ''' True while the mouse is inside the popup, so MouseMove neither retargets nor closes it;
    ''' ClosePopup clears it.
    ''' </summary>
    Private m_BlockPopupScan As Boolean
    Private WithEvents m_Link As MenuItem

    Private Sub ShowOverlay()
        ' The undo point is taken before the overlay is added, so everything done inside the
        ' overlay can be undone back to this state.
        m_MemCopy.AddUndoPoint(m_VM.Page)

        m_Overlay.SnapSize = m_VM.SnapSize

        ' The bindings make the overlay follow the board's actual size, so it keeps covering the
        ' board after resizes.
        Dim widthBinding As New Binding("ActualWidth")
        widthBinding.Source = Me
        BindingOperations.SetBinding(m_Overlay, WidthProperty, widthBinding)

        Dim heightBinding As New Binding("ActualHeight")
        heightBinding.Source = Me
        BindingOperations.SetBinding(m_Overlay, HeightProperty, heightBinding)

        m_Overlay.Zoom = m_VM.Zoom

        m_Overlay.Model.MouseRect = m_VM.MouseRect

        Me.Children.Add(m_Overlay)
        ' Focus moves to the board so keyboard input reaches it while the overlay is shown.
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Same setup as ShowOverlay, but without an undo point or a focus change.
    ''' </summary>
    Private Sub ShowSmartScreen()
        m_SmartScreen.SnapSize = m_VM.SnapSize

        Dim widthBinding As New Binding("ActualWidth")
        widthBinding.Source = Me
        BindingOperations.SetBinding(m_SmartScreen, WidthProperty, widthBinding)

        Dim heightBinding As New Binding("ActualHeight")
        heightBinding.Source = Me
        BindingOperations.SetBinding(m_SmartScreen, HeightProperty, heightBinding)

        m_SmartScreen.Zoom = m_VM.Zoom

        m_SmartScreen.Model.MouseRect = m_VM.MouseRect

        Me.Children.Add(m_SmartScreen)
    End Sub

    ''' <summary>
    ''' Only acts in Mark mode: a part being edited has its size recalculated, and any other editing
    ''' source raises TargetChanged instead.
    ''' </summary>
    Private Sub CalculatePartSize()
        If m_MouseMode = MouseTool.Mark Then
            If (TypeOf (m_VM.EditingSource) Is WSPart) Then
                DirectCast(m_VM.EditingSource, WSPart).CalculateSize()
            Else
                RaiseEvent TargetChanged(Me, New EventArgs)
            End If
        End If
    End Sub

    Public Sub [Delete](ByVal Obj As WSDataObject)
        m_VM.SelectionSource.Delete(CType(Obj, WSDataObject.ISelectable))
        CalculatePartSize()
        m_VM.Render()
    End Sub

    Public Sub [Delete](ByVal Obj As IEnumerable(Of WSDataObject))
        Dim Connect As WSPage = WSPage.CreateNew(m_VM.Page)

        ' CInt(True) is -1 in VB, so ascending order puts wires (-1) before all other objects (0),
        ' and wires are deleted first.
        For Each o As WSDataObject In Obj.OrderBy(Function(x) CInt(TypeOf x Is WSWire))
            m_VM.SelectionSource.Delete(CType(o, WSDataObject.ISelectable))

            If TypeOf o Is WSPart Then
                ' Each deleted part is also collected on a scratch page, so the PLC database can
                ' be told about all of them in one call.
                If AutoConnect Then DisconnectPart(m_VM.Page, o)
                Connect.Children.Add(o)
            End If
        Next

        ' Saving runs only when parts were deleted and the database reports a change; with no
        ' project PLCDisconnect returns False and nothing is saved.
        If Connect.Children.Any AndAlso PLCDisconnect(Connect) Then ApplicationCommands.Save.Execute(Nothing, Me)

        CalculatePartSize()
        m_VM.GetSelection()
        m_VM.Render()
    End Sub

    Public Sub [Select](ByVal list As IEnumerable(Of WSDataObject.ISelectable))
        m_VM.SetSelection(list)
        SetSettings()
    End Sub

    Public Sub UnSelect(ByVal list As IEnumerable(Of WSDataObject.ISelectable))
        m_VM.RemoveSelection(list)
        SetSettings()
    End Sub

    ''' <summary>
    ''' Returns the database's result for disconnecting the page's parts within the current page's
    ''' AOK ranges. Any exception shows a message and yields False. The database is closed on both
    ''' paths.
    ''' </summary>
    Private Function PLCDisconnect(ByVal Page As WSPage) As Boolean
        If Project Is Nothing Then Return False

        Dim Ranges As List(Of AOKRange) = m_VM.Page.GetAOKRanges

        Dim retvalue As Boolean = False
        Dim db As IPLCDatabase = Nothing

        Try
            db = Project.DrawingSource.GetPLCDatabase
            retvalue = db.DisconnectParts(Page, Ranges)
            db.Close()
            PLCEditor.Update()
        Catch ex As Exception
            If db IsNot Nothing Then db.Close()
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try

        Return retvalue
    End Function


    ''' <summary>
    ''' Loads the page stored in the row and gives it the current page's Id, so the result can stand
    ''' in for the current page. If the row name yields a script tag, the compiled object runs on
    ''' the page. Returns Nothing for a null row, a null file, or after an error message.
    ''' </summary>
    Private Function Script_Execute(ByVal Row As tree.FilterRow) As WSPage
        If Row IsNot Nothing Then
            Dim ThisId As WSDataObject.PageUri = m_VM.Page.Id

            Try
                If Not Row.IsFileNull Then
                    Dim Buffer As Byte() = Row.File
                    Dim m As New MemoryStream(Buffer)
                    Dim p As WSPage = WSPage.Open(m)
                    m.Close()
                    p.Id = ThisId

                    Dim Tag As String = Compiler.GetScriptTag(Row.Name)
                    If Tag IsNot Nothing Then

                        Dim o As Object = m_Compiler.CreateObject(Tag)
                        p.Execute(o)
                    End If

                    Return p
                End If
            Catch ex As Exception
                ErrorMsg.Show(ex, "Scriptfehler")
            End Try
        End If

        Return Nothing
    End Function


#Region "Popup"
    ''' <summary>
    ''' Uses the shell "open" verb on the text shown in the link's header.
    ''' </summary>
    Private Sub m_Link_Click(sender As Object, e As RoutedEventArgs)
        Dim p As New Process
        p.StartInfo.Verb = "open"
        p.StartInfo.FileName = DirectCast(m_Link.Header, System.Windows.Controls.TextBlock).Text
        p.Start()
    End Sub

    ''' <summary>
    ''' A double press of left Ctrl wires the pins of each selected pin group in a chain.
    ''' </summary>
    Private Sub m_DoubleKeyHandler_DoubleKey(sender As Object, Key As Input.Key)
        Select Case Key
            Case Input.Key.LeftCtrl
                Dim Pins As IEnumerable(Of IGrouping(Of Short, WSPin)) = m_VM.GetSelectedPinGroups
                Dim Page As WSPage = m_VM.Page

                For Each p As IGrouping(Of Short, WSPin) In Pins
                    Dim first As WSPin = Nothing
                    Dim linked As WSPin = Nothing

                    Dim enumer As IEnumerator(Of WSPin) = p.GetEnumerator
                    Dim ws As Byte = 0
                    ' The wire style becomes the style byte only when its text parses as a Byte;
                    ' otherwise ws stays 0.
                    Byte.TryParse(m_WireStyle.ToString, ws)

                    ' Walks the pins of one group in order and wires each pin to the one before
                    ' it. Pins on the same part are skipped, and so is any pair where either end
                    ' already lies on a wire not drawn by this walk.
                    While enumer.MoveNext
                        If first IsNot Nothing AndAlso first.Parent IsNot enumer.Current.Parent Then
                            ' For pins A, B, C: A–B is wired and linked becomes B. B now lies on a
                            ' wire, but first Is linked lets B–C be wired too.
                            If (first Is linked OrElse Not Page.IsOnAnyWire(first.AbsolutePosition)) AndAlso
                                Not Page.IsOnAnyWire(enumer.Current.AbsolutePosition) Then
                                Dim NewWire As WSWire = WSFactory.CreateWSWire(ws)
                                NewWire.Points.Add(first.AbsolutePosition)
                                NewWire.Points.Add(enumer.Current.AbsolutePosition)

                                m_VM.AddAndRender(NewWire)
                                linked = enumer.Current
                            End If
                        End If

                        first = enumer.Current
                    End While
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Only one part window exists at a time: the first call creates and shows it, later calls
    ''' bring it to the front. Either way it receives the current selection.
    ''' </summary>
    Private Sub ShowPartProperties()
        If m_PartProperties Is Nothing Then
            m_PartProperties = New PartProperties With {.CommandTarget = Me}
            AddHandler m_PartProperties.Closing, AddressOf OnPartPropertiesClosed
            AddHandler m_PartProperties.ToolboxPropertyChanged, AddressOf OnPartPropertiesPropertyChanged
            m_PartProperties.Show()
        Else
            m_PartProperties.Activate()
        End If

        'Selektierten Inhalt zuweisen
        Dim Selection As List(Of WSDataObject.ISelectable) = m_VM.LastSelection
        If m_PartProperties IsNot Nothing Then
            m_PartProperties.UpdateToolBox(Selection)
        End If
    End Sub

    Public Sub ClosePartProperties()
        If m_PartProperties IsNot Nothing Then m_PartProperties.Close()
    End Sub

    ''' <summary>
    ''' Detaching the handlers and clearing the field lets the next ShowPartProperties create a
    ''' fresh window.
    ''' </summary>
    Private Sub OnPartPropertiesClosed(sender As Object, e As EventArgs)
        RemoveHandler m_PartProperties.Closing, AddressOf OnPartPropertiesClosed
        RemoveHandler m_PartProperties.ToolboxPropertyChanged, AddressOf OnPartPropertiesPropertyChanged
        m_PartProperties.CommandTarget = Nothing
        m_PartProperties = Nothing
    End Sub

    ''' <summary>
    ''' Edits in the property window change the objects directly, so the board just redraws.
    ''' </summary>
    Private Sub OnPartPropertiesPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        m_VM.Render()
    End Sub

    ''' <summary>
    ''' Same single-window pattern as ShowPartProperties, but the page window takes the view model
    ''' and needs no selection.
    ''' </summary>
    Private Sub ShowPageProperties()
        If m_PageProperties Is Nothing Then
            m_PageProperties = New PageProperties(m_VM)
            AddHandler m_PageProperties.Closing, AddressOf OnPagePropertiesClosed
            AddHandler m_PageProperties.ToolboxPropertyChanged, AddressOf OnPagePropertiesPropertyChanged
            m_PageProperties.Show()
        Else
            m_PageProperties.Activate()
        End If

        If m_PageProperties IsNot Nothing Then
            m_PageProperties.UpdateToolBox()
        End If
    End Sub

    Public Sub ClosePageProperties()
        If m_PageProperties IsNot Nothing Then m_PageProperties.Close()
    End Sub

    Private Sub OnPagePropertiesClosed(sender As Object, e As EventArgs)
        RemoveHandler m_PageProperties.Closing, AddressOf OnPagePropertiesClosed
        RemoveHandler m_PageProperties.ToolboxPropertyChanged, AddressOf OnPagePropertiesPropertyChanged
        m_PageProperties = Nothing
    End Sub

    Private Sub OnPagePropertiesPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        m_VM.Render()
    End Sub


#End Region

#Region "Drawings"

    ''' <summary>
    ''' Looks up drawings by part name and article number. An empty string is used when the part has
    ''' no article-number text.
    ''' </summary>
    Private Function GetDrawings(ByVal Part As WSPart) As List(Of WSPart)
        Dim t1 As WSText = Part.GetTextParameter(WSDataObject.TextParameters.ArticleNumber)
        Dim p1 As String
        If t1 IsNot Nothing Then
            p1 = t1.Value
        Else
            p1 = String.Empty
        End If

        Return GetDrawings(Part.Name.Value, p1)
    End Function

    Private Function GetDrawings(ByVal Name As String, ByVal Article As String) As List(Of WSPart)
        Try
            ' Rows matching the name are filtered to the exact article, and only the first match
            ' is opened. A row without a file gives Nothing, which ends in an empty list.
            Dim drawing As WSPage = (From x In (New CyteVik.MatDataTableAdapters.DrawingsTableAdapter).GetDataBy(Name)
                                     Where x.Article = Article).
                Select(Function(x)
                           If x.IsFileNull Then
                               Return Nothing
                           End If
                           Dim BufferStream As New MemoryStream(x.File)
                           Dim p As WSPage = WSPage.Open(BufferStream)
                           BufferStream.Close()

                           Return p
                       End Function).FirstOrDefault

            If drawing IsNot Nothing Then
                ' Only the WSPart children of the stored drawing page are returned.
                Return drawing.Children.OfType(Of WSPart).ToList
            End If
        Catch ex As Exception
        End Try

        Return New List(Of WSPart)
    End Function


    ''' <summary>
    ''' Requires a part with a non-empty Id; otherwise, or after any exception, the result is an
    ''' empty list. The parse result, one list per configured file, is flattened into one list.
    ''' </summary>
    Private Function GetPartsFromFileGroups(ByVal Part As WSPart) As List(Of WSPart)
        If Part IsNot Nothing AndAlso Part.Id.Value <> String.Empty Then
            Try
                Dim Page As WSPage = Part.Parent
                Dim p As WSPage = Page.ShallowCopy

                Dim Ranges As List(Of AOKRange) = p.GetAOKRanges
                Dim fullID As String = Part.Id.FullId(Ranges).ToString
                p.Children.RemoveAt(Page.Children.IndexOf(Part))

                Return CadAutomatics.Parse(Project, {Config.CadDefaultCabinetFile, Config.CadDefaultFile}). _
                                     SelectMany(Function(z) z).ToList
            Catch ex As Exception

            End Try
        End If

        Return New List(Of WSPart)
    End Function


#End Region

#Region "Popup2"
    ''' <summary>
    ''' When a different part is under the cursor, the popup switches to it and stays open for 3
    ''' seconds. Example: it opens at t=0 and the cursor leaves the part at t=1, so the popup stays;
    ''' the first move after t=3 with no part under the cursor closes it.
    ''' </summary>
    Private Sub WSCDrawBoard_MouseMove(sender As Object, e As MouseEventArgs)
        If m_MouseMode = MouseTool.Mark AndAlso Not m_BlockPopupScan Then
            Dim tar As WSDataObject.ISelectable = m_VM.GetObjectByRelativePosition(GetRelativePoint(e.GetPosition(Me)), GetType(WSPart))
            Dim hasTarget As Boolean = tar IsNot Nothing

            If tar IsNot Nothing Then
                If m_Popup.DataContext IsNot tar Then
                    m_PopupDelay = Now.AddSeconds(3)
                    m_Popup.DataContext = tar
                    m_Popup.IsOpen = True
                End If
            End If

            ' Both operands are evaluated because of And, but the result matches AndAlso here.
            If Not hasTarget And m_PopupDelay < Now Then
                ClosePopup()
            End If
        End If
    End Sub

    Private Sub ClosePopup()
        m_BlockPopupScan = False
        m_Popup.IsOpen = False
        m_Popup.DataContext = Nothing
    End Sub

    Private Sub m_Popup_MouseLeave(sender As Object, e As MouseEventArgs) Handles m_Popup.MouseLeave
        ClosePopup()
    End Sub

    ''' <summary>
    ''' Blocking the scan keeps the popup open while the user moves inside it, since the board under
    ''' it would report no target.
    ''' </summary>
    Private Sub m_Popup_MouseEnter(sender As Object, e As MouseEventArgs) Handles m_Popup.MouseEnter
        m_BlockPopupScan = True
    End Sub

    ''' <summary>
    ''' Only clicks coming from a Button act. The button's DataContext is passed to OpenNewWindow,
    ''' then the popup closes and scanning resumes.
    ''' </summary>
    Private Sub m_Popup_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf e.Source Is Button Then
            DrawboardCommands.OpenNewWindow.Execute(DirectCast(e.Source, Button).DataContext, Me)
            ClosePopup()
        End If
    End Sub


#End Region

#Region "CanExecuteRoutedEventHandler"
    ''' <summary>
    ''' Allowed only for a project whose current page is a mechanical normal page.
    ''' </summary>
    Private Sub Me_IsMechanical(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = (Project IsNot Nothing AndAlso m_VM.Page IsNot Nothing AndAlso m_VM.Page.Type = WSDataObject.PageTypes.Normal_Mechanical)
    End Sub

    Private Sub Me_HasProject(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Project IsNot Nothing
    End Sub

    Private Sub Me_HasProjectAndDB(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = (Project IsNot Nothing AndAlso Project.DrawingSource.HasDataBase)
    End Sub

    ''' <summary>
    ''' Page changes are blocked while an overlay or an inline textbox is active.
    ''' </summary>
    Public Sub PageChange_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = m_Overlay Is Nothing AndAlso m_Textbox Is Nothing
    End Sub

    Private Sub Me_CanExecuteCopy(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Copying needs Mark mode and at least one selected object.
        e.CanExecute = m_MouseMode = MouseTool.Mark AndAlso m_VM.LastSelection.Any
    End Sub

    Private Sub Me_CanExecuteEdit(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim p As List(Of WSDataObject.ISelectable) = m_VM.LastSelection

        ' Allowed while editing, or when the selection is exactly one part.
        e.CanExecute = IsEditing OrElse (p.Count = 1 AndAlso TypeOf p(0) Is WSPart)
    End Sub

    Private Sub Me_CanExecuteAddFunText(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim p As List(Of WSDataObject.ISelectable) = m_VM.LastSelection

        ' Needs exactly one part and exactly one text in the selection; other selected objects do
        ' not matter.
        e.CanExecute = (p.OfType(Of WSPart).Count = 1 AndAlso p.OfType(Of WSText).Count = 1)
    End Sub

    Private Sub Me_CanExecutePropertyEdit(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = m_VM.LastSelection.Any
    End Sub

    Private Sub Me_CanExecuteSetArticle(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim p As IEnumerable(Of WSDataObject.ISelectable) = m_VM.LastSelection.Where(Function(x) TypeOf x Is WSPart)
        e.CanExecute = p.Any
    End Sub

    Private Sub Me_CanExecuteUndo(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = m_MemCopy.CanExecuteUndo
    End Sub

    Private Sub Me_CanExecuteRedo(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = m_MemCopy.CanExecuteRedo
    End Sub

    Private Sub Me_CanExecuteOpenNewWindow(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Takes the first selected text holding a destination, source or article reference.
        Dim a As WSText = m_VM.LastSelection.OfType(Of WSText).Where(Function(x) x.Id = WSDataObject.TextParameters.Destination OrElse
                                                                         x.Id = WSDataObject.TextParameters.Source OrElse
                                                                         x.Id = WSDataObject.TextParameters.Article).
            FirstOrDefault

        If a IsNot Nothing Then
            Try
                ' The last space-separated token is read as a page reference, so a value "A B C"
                ' uses "C". The command is enabled only for a valid reference to another page. A
                ' failed parse, or a reference to the current page, leaves it disabled.
                Dim p As New WSDataObject.PageUri(a.Value.Split(" "c).LastOrDefault)
                If Not p.IsInvalid Then
                    If p.GetPageId <> m_VM.Page.Id.GetPageId Then e.CanExecute = True
                End If
            Catch ex As Exception
                e.CanExecute = False
            End Try
        Else
            ' With no such text, the command is enabled only when the parameter is a WSCViewModel.
            e.CanExecute = TypeOf e.Parameter Is WSCViewModel
        End If
    End Sub


    Private Sub Me_IsPageEditAndCopy(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Needs the selection to come from a page rather than a part being edited, Mark mode, and
        ' a non-empty selection.
        e.CanExecute = TypeOf m_VM.SelectionSource Is WSPage AndAlso m_MouseMode = MouseTool.Mark AndAlso m_VM.LastSelection.Any
    End Sub

    Private Sub Me_Has2PinContacts(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim p As IEnumerable(Of WSPart) = m_VM.LastSelection.OfType(Of WSPart)
        ' Enabled when at least one selected part is a terminal with exactly two pins, the parts
        ' Me_ChangeContact converts.
        e.CanExecute = p.Where(Function(x) x.Mode = WSDataObject.PartMode.Terminal AndAlso x.Pins.Count = 2).Any
    End Sub

#End Region

#Region "ExecutedRoutedEventHandler"
    Private Sub Me_Paste(sender As Object, e As ExecutedRoutedEventArgs)
        ' Paste only switches the mouse tool; the objects are placed later by the paste mouse
        ' mode.
        MouseMode = MouseTool.Paste
    End Sub

#End Region
End Class
