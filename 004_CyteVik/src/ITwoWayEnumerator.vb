''' <summary>
''' An enumerator that can also step back, and replace the item it stands on.
''' </summary>
Public Interface ITwoWayEnumerator(Of T)
    Inherits IEnumerator(Of T)

    ''' <summary>
    ''' Steps back one item. False when already on the first item or before it; the position
    ''' then stays where it is.
    ''' </summary>
    Function MovePrevious() As Boolean

    ''' <summary>
    ''' Puts Item in place of Current, so that stepping back and forth again finds Item.
    ''' </summary>
    Sub ReplaceCurrent(Item As T)
End Interface

''' <summary>
''' Keeps every item it has read from the wrapped enumerator, so it can step back over them.
''' </summary>
Public Class TwoWayEnumerator(Of T)
    Implements ITwoWayEnumerator(Of T)

    Private m_Enumerator As IEnumerator(Of T)
    Private m_Buffer As New List(Of T)
    Private m_Index As Integer = -1

    Public Sub New(Enumerator As IEnumerator(Of T))
        m_Enumerator = Enumerator
    End Sub

    ''' <summary>
    ''' The default of T before the first item. A failed MoveNext at the end stays on the last
    ''' item, so a caller that runs an enumerator to its end stands on its last item.
    ''' </summary>
    Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
        Get
            If m_Index < 0 Then Return Nothing
            Return m_Buffer(m_Index)
        End Get
    End Property

    Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        If m_Index < m_Buffer.Count - 1 Then
            m_Index += 1
            Return True
        End If
        If m_Enumerator.MoveNext() Then
            m_Buffer.Add(m_Enumerator.Current)
            m_Index += 1
            Return True
        End If
        Return False
    End Function

    Public Function MovePrevious() As Boolean Implements ITwoWayEnumerator(Of T).MovePrevious
        If m_Index <= 0 Then Return False
        m_Index -= 1
        Return True
    End Function

    Public Sub ReplaceCurrent(Item As T) Implements ITwoWayEnumerator(Of T).ReplaceCurrent
        If m_Index < 0 Then Throw New InvalidOperationException("Der Enumerator steht auf keinem Element.")
        m_Buffer(m_Index) = Item
    End Sub

    Public Sub Reset() Implements IEnumerator.Reset
        m_Index = -1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Enumerator.Dispose()
    End Sub
End Class
