' Holds one source and target pair for XML serialization, written as attributes of the element
' rather than child elements, with no checks on either value.
Imports System.Xml.Serialization

<Serializable> _
Public Class UpdateItem

    Private _Source As String
    <XmlAttribute> _
    Public Property Source As String
        Get
            Return _Source
        End Get
        Set(value As String)
            _Source = value
        End Set
    End Property

    Private _Target As String
    <XmlAttribute> _
    Public Property Target As String
        Get
            Return _Target
        End Get
        Set(value As String)
            _Target = value
        End Set
    End Property

End Class
