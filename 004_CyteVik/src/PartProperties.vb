' Shows the texts of the current selection in a grid and writes each edit straight into the
' underlying WSText, so the grid edits the drawing objects themselves. UpdateToolBox rebuilds the
' rows on every new selection, hooking each row's PropertyChanged to Row_PropertyChanged, which
' passes it on as ToolboxPropertyChanged. Function keys pressed here are matched against the
' board's commands and run on CommandTarget.
Imports System.ComponentModel
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The board's info window (F3): the texts of the selected objects in a grid, editable in place.
''' Commands typed here go to the board (CommandTarget); every edit is reported through
''' ToolboxPropertyChanged so the board draws again.
''' </summary>
Public Class PartProperties
    Inherits Window

    ''' <summary>
    ''' Rows come only from UpdateToolBox; the user can edit values but cannot add or delete rows.
    ''' </summary>
    Private m_Grid As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False}

    Public Property CommandTarget As IInputElement
    Public Event ToolboxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    Public Sub New()
        Title = "Infofenster"
        Width = 360
        Height = 420
        Topmost = True
        ShowInTaskbar = False
        m_Grid.Columns.Add(New DataGridTextColumn With {.Header = "Objekt", .Binding = New Binding("Owner"), .IsReadOnly = True})
        m_Grid.Columns.Add(New DataGridTextColumn With {.Header = "Text", .Binding = New Binding("Kind"), .IsReadOnly = True})
        ' With the PropertyChanged trigger each keystroke writes into the text and raises
        ' ToolboxPropertyChanged, instead of only when the cell is left.
        m_Grid.Columns.Add(New DataGridTextColumn With {.Header = "Wert", .Binding = New Binding("Value") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}, .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})
        Content = m_Grid
    End Sub

    ''' <summary>
    ''' Lists the texts of the selected parts and the selected texts themselves.
    ''' </summary>
    Public Sub UpdateToolBox(ByVal Selection As IEnumerable(Of ISelectable))
        ' Unhooks the rows of the previous selection so they stop raising events. On the first
        ' call ItemsSource is Nothing, so an empty list is walked.
        For Each Row In If(TryCast(m_Grid.ItemsSource, List(Of TextRow)), New List(Of TextRow))
            RemoveHandler Row.PropertyChanged, AddressOf Row_PropertyChanged
        Next
        Dim Rows As New List(Of TextRow)
        If Selection IsNot Nothing Then
            For Each Obj In Selection
                If TypeOf Obj Is WSPart Then
                    Dim Part As WSPart = DirectCast(Obj, WSPart)
                    ' Id "K1" and name "Motor" give the owner "K1 Motor", shared by all rows of
                    ' that part.
                    Dim Owner As String = Part.Id.Value & " " & Part.Name.Value
                    ' A part gives one row for its Id text, one for its Name text and one for each
                    ' child text.
                    Rows.Add(New TextRow(Owner, Part.Id))
                    Rows.Add(New TextRow(Owner, Part.Name))
                    Rows.AddRange(Part.Children.OfType(Of WSText).Select(Function(x) New TextRow(Owner, x)))
                ElseIf TypeOf Obj Is WSText Then
                    ' A text selected on its own has no owning part, so its owner column is empty.
                    Rows.Add(New TextRow("", DirectCast(Obj, WSText)))
                End If
            Next
        End If
        For Each Row In Rows
            AddHandler Row.PropertyChanged, AddressOf Row_PropertyChanged
        Next
        m_Grid.ItemsSource = Rows
    End Sub

    Private Sub Row_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ToolboxPropertyChanged(sender, e)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        MyBase.OnPreviewKeyDown(e)
        ' Function keys (F2, F12 ...) are the board's commands; they are run on the board.
        If CommandTarget IsNot Nothing AndAlso e.Key >= Key.F1 AndAlso e.Key <= Key.F12 Then
            ' Runs the first shared RoutedUICommand of DrawboardCommands whose key gesture matches
            ' and that can execute on CommandTarget. Handled keeps the key from reaching the grid.
            For Each BoardCommand In GetType(DrawboardCommands).GetProperties.Select(Function(p) TryCast(p.GetValue(Nothing), RoutedUICommand)).Where(Function(c) c IsNot Nothing)
                If BoardCommand.InputGestures.OfType(Of KeyGesture).Any(Function(g) g.Matches(Nothing, e)) AndAlso BoardCommand.CanExecute(Nothing, CommandTarget) Then
                    BoardCommand.Execute(Nothing, CommandTarget)
                    e.Handled = True
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Class TextRow
        Implements INotifyPropertyChanged
        Private m_Text As WSText
        Public ReadOnly Property Owner As String
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(Owner As String, Text As WSText)
            Me.Owner = Owner
            m_Text = Text
        End Sub

        Public ReadOnly Property Kind As String
            Get
                ' The Kind column shows the text's Id, naming which text of the object the row
                ' holds.
                Return m_Text.Id.ToString
            End Get
        End Property

        Public Property Value As String
            Get
                Return m_Text.Value
            End Get
            Set(value As String)
                m_Text.Value = value
                ' This event reaches the window through Row_PropertyChanged, which raises
                ' ToolboxPropertyChanged so the board redraws.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            End Set
        End Property
    End Class
End Class
