''' <summary>
''' One shortcut of FileViewModelList (Shortcuts.xml: Item ID, Name, Path). Ordered by ID, so a
''' SortedSet keeps the stored order.
''' </summary>
Public Class FileViewModel
    Implements IComparable(Of FileViewModel)

    Public Sub New(ID As Integer, Name As String, Path As String)
        Me.ID = ID
        Me.Name = Name
        Me.Path = Path
    End Sub

    Public Property ID As Integer
    Public Property Name As String
    Public Property Path As String

    Public Function CompareTo(other As FileViewModel) As Integer Implements IComparable(Of FileViewModel).CompareTo
        Return ID.CompareTo(other.ID)
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
