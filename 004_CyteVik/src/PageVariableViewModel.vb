' Wraps a WSPage so its page id and ten list-variable texts can be read as plain string
' properties. Each VariableN getter looks up the page's texts for the matching LIST_VARn parameter
' every time it is read. Nothing is cached, so every read reflects the page's current texts. The
' wrapped page is the only state the class holds.
Imports Teldatra.CadLib
Imports System.Linq
Public Class PageVariableViewModel
    ''' <summary>
    ''' Set once by the constructor and never checked or reassigned. Every property reads through
    ''' it, so a Nothing page fails only when a property is first accessed.
    ''' </summary>
    Private m_Page As WSPage
    Public Sub New(Page As WSPage)
        m_Page = Page
    End Sub

    Public ReadOnly Property Id As String
        Get
            ' The id string comes from the page's Id object rather than from the page itself.
            Return m_Page.Id.GetPageId
        End Get
    End Property
    Public ReadOnly Property Variable1 As String
        Get
            ' Only the first text carrying LIST_VAR1 is used, and any later texts with the same
            ' parameter are ignored. FirstOrDefault gives Nothing when the page has no such text.
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR1).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            ' A missing variable therefore reads as Nothing, not as an empty string, so callers
            ' must handle Nothing.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable2 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR2).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable3 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR3).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable4 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR4).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable5 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR5).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable6 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR6).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable7 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR7).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable8 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR8).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable9 As String
        Get
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR9).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Variable10 As String
        Get
            ' LIST_VAR10 uses the same first-match lookup, as do variables 2 to 9, each with its
            ' own parameter.
            Dim text = m_Page.GetWSTexts(WSDataObject.TextParameters.LIST_VAR10).FirstOrDefault
            If text IsNot Nothing Then Return text.Value
            Return Nothing
        End Get
    End Property
End Class
