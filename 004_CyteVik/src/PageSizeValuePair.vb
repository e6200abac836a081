' Holds a fixed, shared list of eight page-size entries, each pairing a WSPoint key with a display
' label. The shared constructor fills the list once, before the type is first used, and PageSizes
' hands out that same list.
Imports Teldatra.CadLib.WSDataObject

Public Class PageSizeValuePair
    Public Property Key As WSPoint
    Public Property Value As String

    Private Shared m_PageSizes As New List(Of PageSizeValuePair)
    ''' <summary>
    ''' Returns the stored list itself, so an entry added or removed by any caller is seen by every
    ''' other caller.
    ''' </summary>
    Public Shared ReadOnly Property PageSizes As List(Of PageSizeValuePair)
        Get
            Return m_PageSizes
        End Get
    End Property

    Shared Sub New()
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(1190, 830), .Value = "A4 Querformat"})
        ' Each portrait entry repeats its landscape entry's two numbers in swapped order.
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(830, 1190), .Value = "A4 Hochformat"})
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(1680, 1190), .Value = "A3 Querformat"})
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(1190, 1680), .Value = "A3 Hochformat"})
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(2380, 1680), .Value = "A2 Querformat"})
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(1680, 2380), .Value = "A2 Hochformat"})
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(3360, 2380), .Value = "A1 Querformat"})
        m_PageSizes.Add(New PageSizeValuePair With {.Key = New WSPoint(2380, 3360), .Value = "A1 Hochformat"})
    End Sub

End Class
