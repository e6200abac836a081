' A WPF canvas drawing board that edits page texts in place, nudges the selection from the
' keyboard, sizes a drag selection rectangle and loads pages, handing page data, selection and
' rendering to its view model. An edit starts in ShowTextBox, which asks the text object for an
' editor, records an undo point, scales the box to the current zoom and wires the key and focus
' handlers. TextBox_KeyDown, TextBox_LostFocus, TextBox_PreviewKeyDown and SubmitTextBox all end
' in CloseTextBox, which finishes the edit, inserts or deletes the object, raises events and may
' open the next edit. Typed values pass through ChangeTextValue, which caps their length by text
' type and renames PLC parts that share an Id together. The Load overloads reset the editing
' state, smart screen, undo list and popups, and refresh the attached property panels.
Option Strict Off

Imports Teldatra.CadLib
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.IO

Partial Public Class WSCDrawBoard
    Inherits Canvas
    Implements INotifyPropertyChanged, IToolDockable


    ''' <summary>
    ''' View model that owns the page, selection sources, content canvas and rendering; almost every
    ''' method here reads or changes state through it.
    ''' </summary>
    Private m_VM As WSCViewModel
    Private m_SmartScreen As WSSmartScreen
    ''' <summary>
    ''' Undo list: ShowTextBox records a page snapshot before each edit opens, and every Load
    ''' overload empties it.
    ''' </summary>
    Private m_MemCopy As UndoList
    ''' <summary>
    ''' Drag selection rectangle; ResizeRectangle sizes it from m_SelStart to the current pointer
    ''' position.
    ''' </summary>
    Private m_Rect As System.Windows.Shapes.Rectangle
    ''' <summary>
    ''' The single open editor, or Nothing when no edit is open; ShowTextBox closes any previous box
    ''' first, so at most one is referenced.
    ''' </summary>
    Private m_Textbox As RecentBox
    Private m_SelStart As Point
    Private m_Overlay As WSLayerBase
    Private m_PartEditImage As Image
    ''' <summary>
    ''' m_X and m_Y add up the keyboard moves made by MoveSelection and are reported as the X and Y
    ''' property changes.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer


    Public Event TextBoxShown As TextBoxShownEventHandler
    Public Event TextBoxClosed As TextBoxClosedEventHandler
    Public Event TargetChanged As TargetChangedEventHandler 'Changing Id

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Only the byte-buffer Load overload sets this from the page CRC32; the file and page
    ''' overloads leave the earlier value.
    ''' </summary>
    Public CurrentCRC As UInteger

    Private m_PartProperties As PartProperties 'Attached Dockable
    Private m_PageProperties As PageProperties 'Attached Dockable

    ''' <summary>
    ''' Tab commits any text type and closes. Return commits only pin name, pin number, symbol id,
    ''' wire and AOK texts, which ShowTextBox opens with AcceptsReturn off; other texts keep
    ''' AcceptsReturn and take Return as typed input.
    ''' </summary>
    Private Sub TextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Tab
                If TypeOf (CType(sender, RecentBox).Tag) Is WSText Then
                    ChangeTextValue(CType(CType(sender, RecentBox).Tag, WSText), CType(sender, RecentBox).Submit())
                End If

                ' The box is closed as submitted even when its Tag is not a WSText and nothing was
                ' written.
                CloseTextBox(True)

            Case Key.Return
                If TypeOf (CType(sender, RecentBox).Tag) Is WSPinNameText Then
                    ChangeTextValue(CType(CType(sender, RecentBox).Tag, WSText), CType(sender, RecentBox).Submit())
                    CloseTextBox(True)

                    ' The cast chain assumes a pin name text sits under a WSPin, which sits under
                    ' a WSPart; any other parent throws an InvalidCastException.
                    Dim CurPart As WSPart = CType(CType(CType(CType(sender, RecentBox).Tag, WSPinNameText).Parent, WSPin).Parent, WSPart)
                    Dim Detect As Boolean = False

                    ' Detect is set on the edited pin, so the next pass opens the following pin's
                    ' name; Return on the last pin commits and opens nothing.
                    For Each Pin As WSPin In CurPart.Pins
                        If (Detect) Then
                            ShowTextBox(Pin.GetNameText())
                            e.Handled = True
                            Return
                        ElseIf Pin.GetNameText.Equals(CType(sender, RecentBox).Tag) Then
                            Detect = True
                        End If
                    Next

                ElseIf TypeOf (CType(sender, RecentBox).Tag) Is WSPinNrText Then
                    ChangeTextValue(CType(CType(sender, RecentBox).Tag, WSText), CType(sender, RecentBox).Submit())
                    CloseTextBox(True)

                    Dim CurPart As WSPart = CType(CType(CType(CType(sender, RecentBox).Tag, WSPinNrText).Parent, WSPin).Parent, WSPart)
                    Dim Detect As Boolean = False

                    ' A PLC part can appear as several parts with the same Id, visited in
                    ' Position.ToLinear order, so numbering carries into the next part. Example:
                    ' parts A (pins 1, 2) and B (pins 3, 4); Return on pin 2 scrolls to B and
                    ' opens pin 3.
                    If CurPart.Mode = WSDataObject.PartMode.Plc AndAlso TypeOf (Me.m_VM.SelectionSource) Is WSPage Then
                        For Each SubPart As WSPart In (From x In Me.m_VM.Page.Children.OfType(Of WSPart)() Where x.Id.Value.Equals(CurPart.Id.Value)).OrderBy(Function(x) x.Position.ToLinear)

                            For Each Pin As WSPin In SubPart.Pins
                                If (Detect) Then
                                    Me.ViewModel.SetViewPort(SubPart)
                                    ShowTextBox(Pin.GetNumberText())
                                    e.Handled = True
                                    Return
                                ElseIf Pin.GetNumberText.Equals(CType(sender, RecentBox).Tag) Then
                                    Detect = True
                                End If
                            Next

                        Next


                    ElseIf CurPart.Mode = WSDataObject.PartMode.SPS AndAlso TypeOf (Me.m_VM.SelectionSource) Is WSPage Then

                        ' Both branches that do not open a box end in Exit For, so only the first
                        ' pin of each SPS part is checked. Return on the first pin number of one
                        ' SPS part opens the first pin number of the next SPS part in linear
                        ' order.
                        For Each Part As WSPart In (From x In Me.m_VM.Page.Children.OfType(Of WSPart)() Where x.Mode = WSDataObject.PartMode.SPS).OrderBy(Function(x) x.Position.ToLinear)

                            For Each Pin As WSPin In Part.Pins
                                If (Detect) Then
                                    Me.ViewModel.SetViewPort(Part)
                                    ShowTextBox(Pin.GetNumberText())
                                    e.Handled = True
                                    Return
                                ElseIf Pin.GetNumberText.Equals(CType(sender, RecentBox).Tag) Then
                                    Detect = True
                                    Exit For
                                Else
                                    Exit For
                                End If
                            Next

                        Next

                    Else

                        For Each Pin As WSPin In CurPart.Pins
                            If (Detect) Then
                                ShowTextBox(Pin.GetNumberText())
                                e.Handled = True
                                Return
                            ElseIf Pin.GetNumberText.Equals(CType(sender, RecentBox).Tag) Then
                                Detect = True
                            End If
                        Next

                    End If

                ElseIf TypeOf (CType(sender, RecentBox).Tag) Is WSSymbolIdText _
                    OrElse TypeOf (CType(sender, RecentBox).Tag) Is WSWireText _
                    OrElse TypeOf (CType(sender, RecentBox).Tag) Is WSAOKText Then
                    ChangeTextValue(CType(CType(sender, RecentBox).Tag, WSText), CType(sender, RecentBox).Submit())
                    CloseTextBox(True)

                End If

            Case Key.Escape
                CloseTextBox(False)

            Case Key.F
                ' Ctrl+F on a page closes any running multi-edit without submitting it, then
                ' starts a new one for the selected text, or clears the selection rectangle when
                ' nothing is selected.
                If e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) AndAlso TypeOf (Me.m_VM.SelectionSource) Is WSPage Then
                    Dim rBox As RecentBox = CType(sender, RecentBox)
                    If rBox.MultiEdit IsNot Nothing Then
                        CType(rBox.MultiEdit, MultiEdit).Close(False)
                    End If

                    If rBox.SelectedText.Length > 0 Then
                        rBox.MultiEdit = New MultiEdit(m_VM, rBox)
                    Else
                        rBox.MultiEdit = Nothing
                        m_VM.ClearSelectionRect(False)
                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Focus lost while the left button is down, such as a click elsewhere, commits the text; any
    ''' other focus loss discards it.
    ''' </summary>
    Private Sub TextBox_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If (Mouse.LeftButton = MouseButtonState.Pressed) Then
            Dim tb As RecentBox = CType(sender, RecentBox)
            If TypeOf (tb.Tag) Is WSText Then
                ChangeTextValue(CType(tb.Tag, WSText), tb.Submit())
            End If
            CloseTextBox(True)
        Else
            CloseTextBox(False)
        End If
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.Key
            Case Key.PageUp
                ' The typed text is applied and the box closed, as Tab does, before the page turns;
                ' handled, the key turns no second page from the board, which now has the focus.
                SubmitTextBox()
                CadEditorCommands.Previous.Execute(Nothing, Me)
                e.Handled = True
            Case Key.PageDown
                SubmitTextBox()
                CadEditorCommands.Next.Execute(Nothing, Me)
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' The move is applied to the selection, rendered, added to m_X and m_Y, passed to the overlay
    ''' and followed by a new part size. The second argument to MoveSelection is true only when
    ''' Shift is not held.
    ''' </summary>
    Private Sub MoveSelection(moveX As Integer, moveY As Integer, e As KeyEventArgs)
        ' CShort throws an OverflowException for a delta outside -32768 to 32767.
        Dim p As New Teldatra.CadLib.WSDataObject.WSPoint(CShort(moveX), CShort(moveY))
        m_VM.MoveSelection(p, (e.KeyboardDevice.Modifiers And ModifierKeys.Shift) = 0)
        m_VM.Render()
        If moveX <> 0 Then
            m_X += moveX
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("X"))
        End If
        If moveY <> 0 Then
            m_Y += moveY
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Y"))
        End If
        e.Handled = True
        If TypeOf (m_Overlay) Is WSOverlay Then
            DirectCast(m_Overlay, WSOverlay).Move(p)
        End If
        CalculatePartSize()

    End Sub


    ''' <summary>
    ''' Normalises a drag in any direction to a positive width and height. Example: start (100, 50),
    ''' pointer (60, 80): d = (-40, 30), so Left 60, Width 40, Top 50, Height 30, with a blue
    ''' stroke. Only a right-to-left drag turns the stroke blue; a left-to-right drag uses the
    ''' inverted background brush, and vertical direction never changes the colour.
    ''' </summary>
    Private Sub ResizeRectangle(ByVal current As Point)
        Dim d As New Point(current.X - m_SelStart.X, current.Y - m_SelStart.Y)
        Dim m As Thickness = m_Rect.Margin
        If (d.X < 0) Then
            m.Left = m_SelStart.X + d.X
            m_Rect.Width = -d.X
            m_Rect.Stroke = System.Windows.Media.Brushes.Blue
        Else
            m.Left = m_SelStart.X
            m_Rect.Width = d.X
            m_Rect.Stroke = WSCViewModel.InvertedBackgroundBrush
        End If
        If (d.Y < 0) Then
            m.Top = m_SelStart.Y + d.Y
            m_Rect.Height = -d.Y
        Else
            m.Top = m_SelStart.Y
            m_Rect.Height = d.Y
        End If
        m_Rect.Margin = m
    End Sub

    ''' <summary>
    ''' Converts canvas pixels to fractions of the content size. S is the larger content-per-pixel
    ''' ratio, so the view rect fits centred with a margin on one axis. Example: canvas 800×600, R =
    ''' (0, 0, 1600, 900), content 1600×900: S = 2, vertical offset (600 − 450) × 0.5 = 75, so pixel
    ''' (400, 375) gives (400 × 2 / 1600, (375 − 75) × 2 / 900) = (0.5, 0.667).
    ''' </summary>
    Private Function GetRelativePoint(ByVal Position As Point) As Point
        Dim R As Rect = m_VM.MouseRect
        Dim S As Double = Math.Max(R.Width / Me.ActualWidth, R.Height / Me.ActualHeight)
        Return New Point((((Position.X - (Me.ActualWidth - (R.Width / S)) * 0.5) * S + R.X)) / m_VM.Content.Width, ((Position.Y - (Me.ActualHeight - (R.Height / S)) * 0.5) * S + R.Y) / m_VM.Content.Height)
    End Function

    ''' <summary>
    ''' Inverse of GetRelativePoint: takes content fractions and returns canvas pixels. With the
    ''' same numbers, (0.5, 0.667) maps back to (400, 375).
    ''' </summary>
    Private Function GetAbsolutePoint(ByVal Position As Point) As Point
        Dim R As Rect = m_VM.MouseRect
        Dim S As Double = Math.Max(R.Width / Me.ActualWidth, R.Height / Me.ActualHeight)
        Return New Point((Position.X - R.X / m_VM.Content.Width) / S * m_VM.Content.Width + (Me.ActualWidth - (R.Width / S)) * 0.5, (Position.Y - R.Y / m_VM.Content.Height) / S * m_VM.Content.Height + (Me.ActualHeight - (R.Height / S)) * 0.5)
    End Function

    ''' <summary>
    ''' Symbol ids are capped at 49 characters. A PLC-mode part renames every page part that carries
    ''' its old Id. PLC sub parts are left unchanged, and PLC main parts go through RenameMainPart.
    ''' </summary>
    Private Sub ChangeTextValue(ByVal ObjText As WSText, ByVal Text As String)
        If TypeOf (ObjText) Is WSSymbolIdText Then
            Dim Value As String = StringExtension.Truncate(Text, 49)
            Dim CurPart As WSPart = DirectCast(ObjText.Parent, WSPart)

            If CurPart IsNot Nothing AndAlso CurPart.Mode = WSDataObject.PartMode.Plc Then
                ' The old Id is captured before the loop, so the deferred query keeps matching the
                ' old name while parts are renamed.
                Dim OldID As String = CurPart.Id.Value

                For Each Part As WSPart In From prt In m_VM.Page.Children.OfType(Of WSPart)() Where (prt.Id.Value.Equals(OldID))
                    Part.Id.Value = Value
                Next

            ElseIf WSPartExtension.IsPLCSubPart(CurPart) Then
                'PLC sub parts are not renamed here

            Else
                If (WSPartExtension.IsPLCMainPart(CurPart)) Then
                    RenameMainPart(CurPart, Value)
                Else
                    ObjText.Value = Value
                End If
            End If

        ElseIf (TypeOf (ObjText) Is WSPinNrText) Then 'Max. 5 characters
            ObjText.Value = StringExtension.Truncate(Text, 5)
        ElseIf (TypeOf (ObjText) Is WSPinNameText) Then 'Max. 9 characters
            ObjText.Value = StringExtension.Truncate(Text, 9)
        ElseIf (TypeOf (ObjText) Is WSFreeText) Then 'Max. 99 characters
            ObjText.Value = StringExtension.Truncate(Text, 99)
        Else
            ObjText.Value = StringExtension.Truncate(Text, 49)
        End If
    End Sub

    ''' <summary>
    ''' Ends part editing by clearing the view model's editing source, hides the part edit image and
    ''' tells bindings that IsEditing changed.
    ''' </summary>
    Private Sub ClearEditingSource()
        m_VM.EditingSource = Nothing
        m_PartEditImage.Visibility = Windows.Visibility.Collapsed
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEditing"))
    End Sub


#Region "Token & File Handling"

    ''' <summary>
    ''' A Nothing buffer loads a new page from WSPage.CreateNew; otherwise the bytes are read
    ''' through a memory stream that is closed after m_VM.Load.
    ''' </summary>
    Public Overloads Sub Load(ByVal buffer() As Byte)
        Me.ClearEditingSource()
        If buffer IsNot Nothing Then
            Dim mem As New System.IO.MemoryStream(buffer)
            m_VM.Load(mem)
            mem.Close()
        Else
            m_VM.Load(Teldatra.CadLib.WSPage.CreateNew)
        End If
        m_SmartScreen.Clear()
        Me.CurrentCRC = m_VM.Page.CalculateCRC32()
        m_MemCopy.Clear()
        ClosePopup()
        If m_PartProperties IsNot Nothing Then
            m_PartProperties.UpdateToolBox(m_VM.LastSelection)
        End If
        If m_PageProperties IsNot Nothing Then
            m_PageProperties.UpdateToolBox()
        End If
    End Sub

    ''' <summary>
    ''' Same reset order as the buffer overload, except that CurrentCRC is not recomputed.
    ''' </summary>
    Public Overloads Sub Load(ByVal strFile As String)
        Me.ClearEditingSource()
        m_VM.Load(strFile)
        m_SmartScreen.Clear()
        m_MemCopy.Clear()
        ClosePopup()
        If m_PartProperties IsNot Nothing Then
            m_PartProperties.UpdateToolBox(m_VM.LastSelection)
        End If
        If m_PageProperties IsNot Nothing Then
            m_PageProperties.UpdateToolBox()
        End If
    End Sub

    ''' <summary>
    ''' Loads an existing page object with the same reset order, again leaving CurrentCRC unchanged.
    ''' </summary>
    Public Overloads Sub Load(ByVal Page As WSPage)
        Me.ClearEditingSource()
        m_VM.Load(Page)
        m_SmartScreen.Clear()
        m_MemCopy.Clear()
        ClosePopup()
        If m_PartProperties IsNot Nothing Then
            m_PartProperties.UpdateToolBox(m_VM.LastSelection)
        End If
        If m_PageProperties IsNot Nothing Then
            m_PageProperties.UpdateToolBox()
        End If

    End Sub

#End Region

#Region "Textbox"

    Public Sub ShowTextBox(ByVal Obj As WSText)
        Dim ViewPort As Rect
        Dim Scale As Double
        Dim Margin As Point

        ' Any open box is closed without submitting, so a new edit never commits the previous one.
        CloseTextBox(False)
        m_VM.ClearSelectionRect(False)
        Dim rBox As New RecentBox
        AddHandler rBox.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
        If TypeOf (Obj) Is WSSymbolIdText Then
            ' Symbol id and pin number boxes each get their own input history key.
            rBox.HistoryID = "bmkz"
        End If
        If TypeOf (Obj) Is WSPinNrText Then
            rBox.HistoryID = "pin"
        End If

        m_Textbox = CType(Obj.StartEdit(rBox), RecentBox)

        ' A text with an empty value that returned no editor is rendered once with a one-space
        ' value, restored to empty and asked again, so empty texts can still be edited.
        If m_Textbox Is Nothing AndAlso Obj.Value.Length = 0 Then
            Obj.Value = " "
            Obj.RenderTo(m_VM.Content.Children)
            Obj.Value = ""
            m_Textbox = CType(Obj.StartEdit(rBox), RecentBox)
        End If

        If m_Textbox IsNot Nothing Then

            ' The undo point is recorded only when a box actually opens, and before any value
            ' changes.
            m_MemCopy.AddUndoPoint(m_VM.Page)
            ' The box margin comes back in content units; dividing by the content size gives
            ' fractions that GetAbsolutePoint maps to canvas pixels, then the box is shifted 3
            ' left and 1 up.
            Margin = GetAbsolutePoint(New Point(m_Textbox.Margin.Left / m_VM.Content.Width, m_Textbox.Margin.Top / m_VM.Content.Height))
            ViewPort = m_VM.MouseRect
            ' Scale has a floor of 0.1, so sizes grow at most tenfold and never divide by zero.
            ' Example: Scale 0.5 turns width 60 into 60 / 0.5 × 1.5 = 180 and font 12 into 24. The
            ' width, height and font have minimums of 100, 50 and 10.
            Scale = Math.Max(Math.Max(ViewPort.Width / Me.ActualWidth, ViewPort.Height / Me.ActualHeight), 0.1)

            m_Textbox.Margin = New Thickness(Margin.X - 3, Margin.Y - 1, 0, 0)
            m_Textbox.Width = Math.Max(100, m_Textbox.Width / Scale * 1.5)
            m_Textbox.Height = Math.Max(50, m_Textbox.Height / Scale * 1.5)
            m_Textbox.FontSize = Math.Max(10, m_Textbox.FontSize / Scale)
            ' Line height is FontSize × 1.66667 / 1.6, about 1.04 × FontSize (font 24 gives 25);
            ' BlockLineHeight applies it to every line, with a top padding of 10% of it.
            Dim fntLineHt As Double = m_Textbox.FontSize / 1.6 * 1.66667
            TextBlock.SetLineHeight(m_Textbox, fntLineHt)
            TextBlock.SetLineStackingStrategy(m_Textbox, LineStackingStrategy.BlockLineHeight)
            m_Textbox.Padding = New Thickness(0, fntLineHt * 0.1, 0, 0)

            If TypeOf (Obj) Is WSPinNameText OrElse TypeOf (Obj) Is WSPinNrText OrElse TypeOf (Obj) Is WSWireText _
                OrElse TypeOf (Obj) Is WSSymbolIdText OrElse TypeOf (Obj) Is WSAOKText Then
                ' These single-line types pass Return to TextBox_KeyDown, which commits them and
                ' may move to the next pin.
                m_Textbox.AcceptsReturn = False
            End If
            Me.Children.Add(m_Textbox)

            AddHandler m_Textbox.KeyDown, AddressOf TextBox_KeyDown
            AddHandler m_Textbox.LostFocus, AddressOf TextBox_LostFocus

            ' Selecting everything lets typing replace the old value at once.
            m_Textbox.SelectAll()
            m_Textbox.Focus()
            ' A TextBoxShown listener can veto the edit by setting Submit to False; the box is
            ' then closed without committing.
            Dim tbea As New TextBoxEventArgs(m_Textbox, True)
            RaiseEvent TextBoxShown(Me, tbea)
            If (tbea.Submit = False) Then
                CloseTextBox(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the open box's text into its object and closes the box, as Tab does, for a save or a
    ''' page turn; a box that continue-edit opens next is closed again unchanged.
    ''' </summary>
    Public Sub SubmitTextBox()
        If m_Textbox IsNot Nothing AndAlso TypeOf (m_Textbox.Tag) Is WSText Then ChangeTextValue(CType(m_Textbox.Tag, WSText), m_Textbox.Submit())
        CloseTextBox(True)
        CloseTextBox(False)
    End Sub

    ''' <summary>
    ''' Ends the edit. A submitted text with no parent and a non-empty value is inserted into the
    ''' selection source unless it is already there. A text left empty is deleted whether or not the
    ''' edit was submitted.
    ''' </summary>
    Public Sub CloseTextBox(ByVal Submit As Boolean)
        If m_Textbox IsNot Nothing Then

            Dim DbText As WSText = Nothing

            If TypeOf (m_Textbox.Tag) Is WSText Then
                DbText = CType(m_Textbox.Tag, WSText)

                DbText.EndEdit()

                If Submit AndAlso DbText.Parent Is Nothing AndAlso DbText.Value.Length > 0 Then
                    If Not m_VM.SelectionSource.Contains(DbText) Then
                        m_VM.SelectionSource.Insert(DbText)
                    End If
                ElseIf DbText.Value.Length = 0 Then
                    m_VM.SelectionSource.Delete(DbText)

                    ' Deleting the empty symbol id of a Wire-mode part adds a contact line for
                    ' that part to the page and renders it.
                    If (TypeOf (DbText) Is WSSymbolIdText) Then
                        Dim Part As WSPart = CType(DbText.Parent, WSPart)

                        If (Part.Mode = WSDataObject.PartMode.Wire) Then
                            Dim Line As WSLine = WSFactory.CreateContactLine(Part)
                            If (Line IsNot Nothing) Then
                                Me.m_VM.Page.Children.Add(Line)
                                Line.RenderTo(m_VM.Content.Children)
                            End If
                        End If
                    End If

                End If
            End If

            Me.Children.Remove(m_Textbox)
            ' The handlers are removed before Me.Focus, so the box losing focus cannot re-enter
            ' TextBox_LostFocus and close again.
            RemoveHandler m_Textbox.KeyDown, AddressOf TextBox_KeyDown
            RemoveHandler m_Textbox.LostFocus, AddressOf TextBox_LostFocus
            If (m_Textbox.MultiEdit IsNot Nothing) Then
                CType(m_Textbox.MultiEdit, MultiEdit).Close(Submit)
                m_Textbox.MultiEdit = Nothing
            End If


            Me.Focus()

            ' m_Textbox is cleared before TextBoxClosed and continue-edit run, so a new box opened
            ' from there is not affected by this call.
            Dim rBox As RecentBox = m_Textbox
            m_Textbox = Nothing
            RaiseEvent TextBoxClosed(Me, New TextBoxEventArgs(rBox, Submit))


            If Submit Then

                If TypeOf (DbText) Is WSSymbolIdText Then
                    RaiseEvent TargetChanged(Me, New System.EventArgs)
                End If

                ' Continue-edit runs only when the left button is released, so closing by a click
                ' never opens a follow-up box; DbText is Nothing when the Tag was not a WSText.
                If Mouse.LeftButton = MouseButtonState.Released Then
                    ManageContinueEdit(DbText)
                End If

            End If

        End If
    End Sub

#End Region


End Class
