' A WPF menu entry whose submenu is rebuilt from the current selection each time it opens. On
' opening, it reads the view model from its own DataContext and, when exactly one object is
' selected, builds entries for a part or a pin. On closing, it detaches every click handler,
' empties the submenu and puts back one blank placeholder. Clicking a text entry opens an input
' dialog, writes the shortened answer into the text object, or creates a missing text parameter on
' the part, and re-renders the view model. Check entries flip flags on the part directly.
Imports System.Windows
Imports System.Windows.Controls
Imports Teldatra.CadLib.WSDataObject
Imports Teldatra.CadLib

Public Class PropertyMenu
    Inherits MenuItem

    Public Sub New()

        Header = "Eigenschaften"
        ' Blank placeholder child: without any item, WPF treats the entry as a leaf, shows no
        ' submenu arrow and never raises SubmenuOpened, so the real items could never be built.
        Items.Add(New MenuItem)

    End Sub

    ''' <summary>
    ''' Handlers are removed by the same rule BuildMenu used to attach them: checkable items got
    ''' Submenu_Toggle and all others got Submenu_Clicked. The placeholder is then restored so the
    ''' next opening fires again.
    ''' </summary>
    Private Sub PropertyMenu_SubmenuClosed(sender As Object, e As RoutedEventArgs) Handles Me.SubmenuClosed
        For Each i As MenuItem In Items
            If i.IsCheckable Then
                RemoveHandler i.Click, AddressOf Submenu_Toggle
            Else
                RemoveHandler i.Click, AddressOf Submenu_Clicked
            End If
        Next

        Items.Clear()
        Items.Add(New MenuItem)
    End Sub

    Private Sub PropertyMenu_SubmenuOpened(sender As Object, e As RoutedEventArgs) Handles Me.SubmenuOpened
        ' Clearing also drops the placeholder, so a selection of zero or several objects leaves an
        ' empty submenu.
        Items.Clear()

        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is WSCViewModel Then
            Dim lastSel = CType(DataContext, WSCViewModel).LastSelection

            ' Only a single selection gets entries; BuildMenu adds nothing for objects that are
            ' neither WSPart nor WSPin.
            If lastSel.Count = 1 Then
                BuildMenu(lastSel(0))
            End If

        End If
    End Sub

    ''' <summary>
    ''' The clicked item's DataContext selects the case: an existing WSText is edited in place,
    ''' while a WSPart means the text parameter named in the item's Tag does not exist yet and must
    ''' be created.
    ''' </summary>
    Private Sub Submenu_Clicked(sender As Object, e As RoutedEventArgs)
        If TypeOf (sender) Is MenuItem Then
            With DirectCast(sender, MenuItem)
                If TypeOf (.DataContext) Is WSText Then
                    Dim txt = DirectCast(.DataContext, WSText)
                    Dim Input = New UserInputEx(Window.GetWindow(Me))

                    ' Symbol ID, pin name, pin number and AOK texts are edited on one line; every
                    ' other text gets a multi-line box.
                    If TypeOf txt Is WSSymbolIdText OrElse
                        TypeOf txt Is WSPinNameText OrElse
                        TypeOf txt Is WSPinNrText OrElse
                        TypeOf txt Is WSAOKText Then
                        Input.MultiLine = False
                    Else
                        Input.MultiLine = True
                    End If

                    ' DataContext without a leading dot is this menu's own, meaning the view
                    ' model, not the clicked item's text object.
                    Dim vm = CType(DataContext, WSCViewModel)
                    Dim Answer As String = String.Empty
                    ' The current text is offered as the starting value. GetValueOrDefault turns a
                    ' Nothing result into False, so closing the dialog without a result changes
                    ' nothing.
                    If Input.ShowDialog("Text editieren",
                                    "Bitte geben Sie einen neuen Text ein:",
                                    txt.Value, Answer, UserInput.UserInputOptions.WindowTopMost).GetValueOrDefault Then

                        ' Length limits handed to Truncate: 5 for pin numbers, 9 for pin names and
                        ' 49 for all other texts.
                        If TypeOf txt Is WSPinNrText Then
                            txt.Value = Answer.Truncate(5)
                        ElseIf TypeOf txt Is WSPinNameText Then
                            txt.Value = Answer.Truncate(9)
                        ElseIf TypeOf txt Is WSSymbolIdText Then
                            ' This checks the old value, so it must run before the assignment
                            ' below. When a symbol ID is filled in for the first time on a part in
                            ' Terminal mode, the part is also marked as listed. DirectCast throws
                            ' if the text's parent is not a WSPart.
                            If txt.Value.Length = 0 Then
                                Dim pt = DirectCast(txt.Parent, WSPart)
                                If pt.Mode = PartMode.Terminal Then pt.IsListed = True
                            End If
                            txt.Value = Answer.Truncate(49)
                        Else
                            txt.Value = Answer.Truncate(49)
                        End If
                        vm.Render()
                    End If
                ElseIf TypeOf (.DataContext) Is WSPart Then
                    ' Tag was set by BuildMenu only for missing parameters. The dialog therefore
                    ' starts empty, because there is no old text to show.
                    Dim tt = CType(.Tag, TextParameters)
                    Dim pt = DirectCast(.DataContext, WSPart)
                    Dim Input = New UserInputEx(Window.GetWindow(Me))

                    Input.MultiLine = True

                    Dim vm = CType(DataContext, WSCViewModel)
                    Dim Answer As String = String.Empty
                    If Input.ShowDialog("Text editieren",
                                    "Bitte geben Sie einen neuen Text ein:",
                                    "", Answer,
                                        UserInput.UserInputOptions.WindowTopMost).GetValueOrDefault Then
                        ' CreateTextParameter returns the new text object, which takes the same 49
                        ' limit as other texts.
                        pt.CreateTextParameter(tt).Value = Answer.Truncate(49)
                        vm.Render()
                    End If


                End If
            End With

        End If
    End Sub

    ''' <summary>
    ''' Tag 1 flips IsIdLocked and Tag 2 flips IsListed. WPF toggles IsChecked itself on a checkable
    ''' click, so the check mark stays matched to the flag. Unlike text edits, no Render follows.
    ''' </summary>
    Private Sub Submenu_Toggle(sender As Object, e As RoutedEventArgs)
        If TypeOf (sender) Is MenuItem Then
            With DirectCast(sender, MenuItem)
                If TypeOf (.DataContext) Is WSPart Then
                    Dim part = DirectCast(.DataContext, WSPart)

                    Select Case .Tag
                        Case 1
                            part.IsIdLocked = Not part.IsIdLocked
                        Case 2
                            part.IsListed = Not part.IsListed
                    End Select

                End If
            End With

        End If
    End Sub

    ''' <summary>
    ''' Builds entries for one part or one pin. For a part, the five text parameters use two shapes.
    ''' An existing text becomes the DataContext and its value appears in the header. A missing one
    ''' puts the part in DataContext and the parameter in Tag. Example: a part without Hersteller
    ''' shows "Hersteller:". After the user enters X, the next opening shows "Hersteller: X" bound
    ''' to the new text.
    ''' </summary>
    Private Sub BuildMenu(Item As Object)
        If TypeOf Item Is WSPart Then
            Dim Part = DirectCast(Item, WSPart)
            Dim MenuItem As MenuItem

            MenuItem = New MenuItem
            MenuItem.DataContext = Part.Id
            MenuItem.Header = "BMKZ: " & Part.Id.Value
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            MenuItem.DataContext = Part.Name
            MenuItem.Header = "Symbolname: " & Part.Name.Value
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            Dim txt = Part.GetTextParameter(TextParameters.Artikel)
            If txt Is Nothing Then
                MenuItem.DataContext = Part
                MenuItem.Tag = TextParameters.Artikel
                MenuItem.Header = "Artikel:"
            Else
                MenuItem.DataContext = txt
                MenuItem.Header = "Artikel: " & txt.Value
            End If
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            txt = Part.GetTextParameter(TextParameters.Hersteller)
            If txt Is Nothing Then
                MenuItem.DataContext = Part
                MenuItem.Tag = TextParameters.Hersteller
                MenuItem.Header = "Hersteller:"
            Else
                MenuItem.DataContext = txt
                MenuItem.Header = "Hersteller: " & txt.Value
            End If
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            txt = Part.GetTextParameter(TextParameters.Funktionstext)
            If txt Is Nothing Then
                MenuItem.DataContext = Part
                MenuItem.Tag = TextParameters.Funktionstext
                MenuItem.Header = "Funktionstext:"
            Else
                MenuItem.DataContext = txt
                MenuItem.Header = "Funktionstext: " & txt.Value
            End If
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            txt = Part.GetTextParameter(TextParameters.Zusatz1)
            If txt Is Nothing Then
                MenuItem.DataContext = Part
                MenuItem.Tag = TextParameters.Zusatz1
                MenuItem.Header = "Zusatztext 1:"
            Else
                MenuItem.DataContext = txt
                MenuItem.Header = "Zusatztext 1: " & txt.Value
            End If
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            txt = Part.GetTextParameter(TextParameters.Zusatz2)
            If txt Is Nothing Then
                MenuItem.DataContext = Part
                MenuItem.Tag = TextParameters.Zusatz2
                MenuItem.Header = "Zusatztext 2:"
            Else
                MenuItem.DataContext = txt
                MenuItem.Header = "Zusatztext 2: " & txt.Value
            End If
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            ' "Auto-Nummerierung" is shown inverted. It is checked when the ID is not locked, so
            ' toggling it locks or unlocks automatic numbering.
            MenuItem = New MenuItem
            MenuItem.IsCheckable = True
            MenuItem.DataContext = Part
            MenuItem.Tag = 1
            MenuItem.Header = "Auto-Nummerierung"
            MenuItem.IsChecked = Not Part.IsIdLocked
            AddHandler MenuItem.Click, AddressOf Submenu_Toggle
            Items.Add(MenuItem)

            MenuItem = New MenuItem
            MenuItem.IsCheckable = True
            MenuItem.DataContext = Part
            MenuItem.Tag = 2
            MenuItem.Header = "In Materialliste"
            MenuItem.IsChecked = Part.IsListed
            AddHandler MenuItem.Click, AddressOf Submenu_Toggle
            Items.Add(MenuItem)

            Return

        End If

        ' Pin headers show the Number and Name values, while the text objects returned by
        ' GetNumberText and GetNameText become DataContext. Submenu_Clicked acts on a click only
        ' if that DataContext is a WSText.
        If TypeOf Item Is WSPin Then
            Dim Pin = DirectCast(Item, WSPin)
            Dim MenuItem As MenuItem

            MenuItem = New MenuItem
            MenuItem.DataContext = Pin.GetNumberText
            MenuItem.Header = "Nummer: " & Pin.Number
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)


            MenuItem = New MenuItem
            MenuItem.DataContext = Pin.GetNameText
            MenuItem.Header = "Name: " & Pin.Name
            AddHandler MenuItem.Click, AddressOf Submenu_Clicked
            Items.Add(MenuItem)

            Return
        End If
    End Sub


End Class
