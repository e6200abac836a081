Imports System.ComponentModel

''' <summary>
''' One row of a project's wiring worklist (sheet W01_02_VERDRAHTUNG): columns A-D identify the
''' row, E holds the value and F the comment. Row is the row in the list range (0 for a row not
''' yet in the sheet). A change of value or comment marks the row Dirty.
''' </summary>
Public Class TableRow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Row As Integer
    Public Property Param1 As String
    Public Property Param2 As String
    Public Property Param3 As String
    Public Property Param4 As String
    Public Property Parent As Project
    Public Property ToOrder As Boolean
    Public Property Ordered As Boolean
    Public Property Checked As Boolean

    Private m_Value As Double
    Public Property Value As Double
        Get
            Return m_Value
        End Get
        Set(value As Double)
            m_Value = value
            Changed(NameOf(Value))
        End Set
    End Property

    Private m_Comment As String
    Public Property Comment As String
        Get
            Return m_Comment
        End Get
        Set(value As String)
            m_Comment = value
            Changed(NameOf(Comment))
        End Set
    End Property

    Private m_Dirty As Boolean
    Public Property Dirty As Boolean
        Get
            Return m_Dirty
        End Get
        Set(value As Boolean)
            m_Dirty = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Dirty)))
        End Set
    End Property

    Private Sub Changed(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Dirty = True
    End Sub

    ''' <summary>
    ''' Called once the row is read: it counts as unchanged.
    ''' </summary>
    Public Sub Initialize()
        Dirty = False
    End Sub
End Class

''' <summary>
''' The worklist rows of one project; tells when any of them changes.
''' </summary>
Public Class TableRowViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property List As IEnumerable(Of TableRow)

    Public Sub New(List As IEnumerable(Of TableRow))
        Me.List = List
        For Each Row In List
            AddHandler Row.PropertyChanged, Sub(sender, e) RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Dirty)))
        Next
    End Sub

    Public ReadOnly Property Dirty As Boolean
        Get
            Return List.Any(Function(x) x.Dirty)
        End Get
    End Property
End Class
