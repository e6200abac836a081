Imports Teldatra.CadLib

''' <summary>
''' A cable part of a drawing with the parts its wires lead to, in order from source to target.
''' </summary>
Public Class CableData
    Public Property Id As String
    Public Property Name As String
    Public Property Article As String
    Public Property Count As Integer
    Public Property Inlet As String
    Public Property Part As WSPart

    Private m_ConnectedParts As New List(Of ConnectedPart)

    Public Sub New(Part As WSPart, ConnectedParts As IEnumerable(Of ConnectedPart))
        Me.Part = Part
        m_ConnectedParts.AddRange(ConnectedParts)
    End Sub

    Public Function GetConnectedParts() As List(Of ConnectedPart)
        Return m_ConnectedParts
    End Function

    ''' <summary>
    ''' A part reached by the cable, with its Id and the pins the cable's wires end on.
    ''' </summary>
    Public Class ConnectedPart
        Public Property Id As String
        Public Property Part As WSPart
        Public Property Pins As New List(Of WSPin)
    End Class
End Class
