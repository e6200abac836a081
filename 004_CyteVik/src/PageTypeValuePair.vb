''' <summary>
''' Keeps one shared list that pairs each listed page type value with a text label. The shared
''' constructor runs once, before the type is first used, and adds sixteen entries in a fixed order.
''' PageTypes then returns that same list instance to every caller, so callers read the entries in
''' insertion order and see each other's changes to the list.
''' </summary>
Public Class PageTypeValuePair

    Public Property Key As Teldatra.CadLib.WSDataObject.PageType
    Public Property Value As String

    ''' <summary>
    ''' The field initializer creates the list before the shared constructor body adds to it.
    ''' </summary>
    Private Shared m_PageTypes As New List(Of PageTypeValuePair)
    Public Shared ReadOnly Property PageTypes As List(Of PageTypeValuePair)
        Get
            Return m_PageTypes
        End Get
    End Property


    Shared Sub New()
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Schaltplan, .Value = "Schaltplan"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Klemmenplan, .Value = "Klemmenplan"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Materialliste, .Value = "Materialliste"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Kabelliste, .Value = "Kabelliste"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Kabelplan, .Value = "Kabelplan"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Inhaltsangabe, .Value = "Inhaltsangabe"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Verbindungsliste, .Value = "Verbindungsliste"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Änderungsliste, .Value = "Änderungsliste"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Deckblatt, .Value = "Deckblatt"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Steckerplan, .Value = "Steckerplan"})
        ' This is the only label that differs from its enum member name: a comma and a space split
        ' the two words.
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.BezugsStromkreisliste, .Value = "Bezugs, Stromkreisliste"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Schaltschrankaufbau, .Value = "Schaltschrankaufbau"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Zeichnungsrahmen, .Value = "Zeichnungsrahmen"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Tablettvorlage, .Value = "Tablettvorlage"})
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Grafik, .Value = "Grafik"})
        ' A search over this list by Key finds nothing for any page type value that is not added
        ' here.
        m_PageTypes.Add(New PageTypeValuePair With {.Key = Teldatra.CadLib.WSDataObject.PageType.Zeichnungsmakro, .Value = "Zeichnungsmakro"})
    End Sub

End Class
