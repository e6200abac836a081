' Builds the drawing board's small modal dialogs in code. BoardDialog lays out a body panel above
' a right-aligned OK/Cancel row, and each derived dialog adds its own fields to m_Body before
' calling the base ShowDialog, whose result is True only through OK (or, in LibSelector, a
' double-click on a list item). ArticleSelector and CableSelector both turn the three entered
' texts into an ArticleFilterRow through the shared CreateRow. LibSelector instead returns the
' part picked from a library the user opens inside the dialog. Fields are added inside each
' ShowDialog call, not in the constructors.
Imports Teldatra.CadLib

''' <summary>
''' Small dialogs of the drawing board, built in code: a simple window with a content area and
''' OK/Cancel.
''' </summary>
Public MustInherit Class BoardDialog
    Inherits Window

    ''' <summary>
    ''' The content area. Derived dialogs add children here, and they stack top to bottom in the
    ''' order they are added.
    ''' </summary>
    Protected m_Body As New StackPanel With {.Margin = New Thickness(8)}

    Protected Sub New(ByVal Owner As Window, ByVal Caption As String)
        Me.Owner = Owner
        Title = Caption
        SizeToContent = SizeToContent.WidthAndHeight
        MinWidth = 320
        ' The dialog is centred over its owner when one is given; with no owner, CenterOwner would
        ' have nothing to centre on, so the screen is used.
        WindowStartupLocation = If(Owner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)
        ShowInTaskbar = False
        Dim Buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
        Dim OK As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 70, .Margin = New Thickness(4)}
        ' Setting DialogResult closes the modal window and makes ShowDialog return True. The
        ' Cancel button below has IsCancel, so it and Esc close the window with False.
        AddHandler OK.Click, Sub() DialogResult = True
        Buttons.Children.Add(OK)
        Buttons.Children.Add(New Button With {.Content = "Abbrechen", .IsCancel = True, .MinWidth = 70, .Margin = New Thickness(4)})
        Dim Root As New DockPanel With {.Margin = New Thickness(4)}
        ' The buttons are docked to the bottom and added first, so m_Body, added last, fills the
        ' rest of the DockPanel as its last child.
        DockPanel.SetDock(Buttons, Dock.Bottom)
        Root.Children.Add(Buttons)
        Root.Children.Add(m_Body)
        Content = Root
    End Sub

    ''' <summary>
    ''' Adds a caption and an editable box under the fields already there. The box is returned so
    ''' the caller can read its Text after the dialog closes.
    ''' </summary>
    Protected Function AddField(ByVal Label As String, ByVal Value As String) As TextBox
        m_Body.Children.Add(New TextBlock With {.Text = Label, .Margin = New Thickness(0, 4, 0, 0)})
        Dim Box As New TextBox With {.Text = Value}
        m_Body.Children.Add(Box)
        Return Box
    End Function
End Class

''' <summary>
''' Article of a part: component name, article number and article text, pre-filled from the
''' search name and the old article. CoilOnly marks the choice for a coil in the title.
''' </summary>
Public Class ArticleSelector
    Inherits BoardDialog

    Public Property CoilOnly As Boolean

    Public Sub New(ByVal Owner As Window)
        MyBase.New(Owner, "Artikel auswählen")
    End Sub

    Public Overloads Function ShowDialog(ByVal Name As String, ByVal Mwst As String, ByVal Article As String) As Cables.ArticleFilterRow
        ' The suffix is appended to Title on each call, so it reflects CoilOnly at the time the
        ' dialog is shown.
        If CoilOnly Then Title &= " (Spule)"
        Dim NameBox = AddField("Bauteilname:", Name)
        Dim ArticleBox = AddField("Artikel:", Article)
        Dim TextBox = AddField("Artikeltext:", "")
        ' The VAT text is only displayed. It is not read back into the returned row.
        If Not String.IsNullOrEmpty(Mwst) Then m_Body.Children.Add(New TextBlock With {.Text = "MwSt: " & Mwst})
        ' Any close other than OK returns Nothing, which is how callers tell that the choice was
        ' cancelled.
        If MyBase.ShowDialog <> True Then Return Nothing
        Return ArticleSelector.CreateRow(NameBox.Text, ArticleBox.Text, TextBox.Text)
    End Function

    ''' <summary>
    ''' An empty article or text is stored as a null column.
    ''' </summary>
    Friend Shared Function CreateRow(ByVal Name As String, ByVal Article As String, ByVal Text As String) As Cables.ArticleFilterRow
        ' Each call creates a new Cables dataset, so every returned row belongs to its own
        ' ArticleFilter table.
        Dim Table = New Cables().ArticleFilter
        Dim Row = Table.NewArticleFilterRow
        Row.Bauteilname = Name
        ' Columns that are not set stay null, which is how empty input ends up as a null column.
        If Not String.IsNullOrEmpty(Article) Then Row.Artikel = Article
        If Not String.IsNullOrEmpty(Text) Then Row.Text2 = Text
        ' The row is added to its table so it is attached, not a detached NewRow.
        Table.AddArticleFilterRow(Row)
        Return Row
    End Function
End Class

''' <summary>
''' Cable article for the contacts of one cable; shows how many parts it will change.
''' </summary>
Public Class CableSelector
    Inherits BoardDialog

    Public Sub New(ByVal Owner As Window)
        MyBase.New(Owner, "Kabel auswählen")
    End Sub

    Public Overloads Function ShowDialog(ByVal Count As Integer, ByVal OldArticle As String) As Cables.ArticleFilterRow
        ' The count is only shown as information. The returned row does not carry it.
        m_Body.Children.Add(New TextBlock With {.Text = Count.ToString & " Adern werden geändert."})
        ' The type name is pre-filled as "Kabel", and the article with the cable's old article.
        Dim NameBox = AddField("Kabeltyp:", "Kabel")
        Dim ArticleBox = AddField("Artikel:", OldArticle)
        Dim TextBox = AddField("Artikeltext:", "")
        If MyBase.ShowDialog <> True Then Return Nothing
        Return ArticleSelector.CreateRow(NameBox.Text, ArticleBox.Text, TextBox.Text)
    End Function
End Class

''' <summary>
''' Picks a symbol from a .bib part library.
''' </summary>
Public Class LibSelector
    Inherits BoardDialog

    ''' <summary>
    ''' DisplayMemberPath makes each list entry show its Name.Value.
    ''' </summary>
    Private m_List As New ListBox With {.Height = 300, .DisplayMemberPath = "Name.Value"}

    Public Sub New(ByVal Owner As Window)
        MyBase.New(Owner, "Symbol laden")
        Dim Browse As New Button With {.Content = "Bibliothek öffnen...", .HorizontalAlignment = HorizontalAlignment.Left}
        AddHandler Browse.Click, Sub() OpenLibrary()
        m_Body.Children.Add(Browse)
        m_Body.Children.Add(m_List)
        ' A double-click acts like OK, but only when an item is selected, so double-clicking empty
        ' list space does not close the dialog.
        AddHandler m_List.MouseDoubleClick, Sub() If m_List.SelectedItem IsNot Nothing Then DialogResult = True
    End Sub

    Private Sub OpenLibrary()
        Dim Dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = "Bibliothek (*.bib)|*.bib|Alle Dateien (*.*)|*.*"}
        If Dlg.ShowDialog(Me) = True Then
            Try
                ' ItemsSource is replaced only when the library opens. If opening fails, the error
                ' is shown and the previously listed symbols stay.
                m_List.ItemsSource = WSLib.Open(Dlg.FileName).Children
            Catch ex As Exception
                ErrorMsg.Show(ex, "Die Bibliothek konnte nicht gelesen werden")
            End Try
        End If
    End Sub

    Public Overloads Function ShowDialog() As WSPart
        If MyBase.ShowDialog <> True Then Return Nothing
        ' TryCast gives Nothing when no item is selected or the selected child is not a WSPart.
        Return TryCast(m_List.SelectedItem, WSPart)
    End Function
End Class
