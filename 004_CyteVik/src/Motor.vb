' Describes a motor by name, voltage, power and current, each kept as text and written as an XML
' attribute.
Imports System.Xml.Serialization
Public Class Motor


    <XmlAttribute()> _
        Public Property Name As String

    <XmlAttribute()> _
            Public Property Voltage As String
    <XmlAttribute()> _
        Public Property Power As String
    <XmlAttribute()> _
        Public Property Current As String


End Class
