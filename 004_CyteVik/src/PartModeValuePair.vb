' Keeps one shared list that pairs eight PartMode values with German display labels. The shared
' constructor builds the list once, before the class is first used. Modes hands out that same list
' to every caller.
Imports Teldatra.CadLib
Public Class PartModeValuePair
    Public Property Key As WSDataObject.PartMode
    Public Property Value As String

    ''' <summary>
    ''' Items stay in the order they are added below, so anything that enumerates Modes sees the
    ''' modes in that order.
    ''' </summary>
    Private Shared m_Modes As New List(Of PartModeValuePair)
    Shared Sub New()
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Standard, .Value = "Standard"})
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Coil, .Value = "Spule"})
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Contact, .Value = "Kontakt"})
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Master, .Value = "Hauptelement"})
        ' The brackets are required because Sub is a reserved keyword in Visual Basic.
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.[Sub], .Value = "Nebenelement"})
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Terminal, .Value = "Klemme"})
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Wire, .Value = "Kabelader"})
        m_Modes.Add(New PartModeValuePair With {.Key = WSDataObject.PartMode.Shield, .Value = "Schirm"})
    End Sub


    ''' <summary>
    ''' Returns the shared list itself rather than a copy, so any change a caller makes to it is
    ''' seen by all other callers.
    ''' </summary>
    Public Shared ReadOnly Property Modes As List(Of PartModeValuePair)
        Get
            Return m_Modes
        End Get
    End Property
End Class
