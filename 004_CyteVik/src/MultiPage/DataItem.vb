Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace MultiPage
    ''' <summary>
    ''' One named value of a multi-page definition. As a resource it adds Key = Value; as a binding
    ''' Key names the resource, Value the property or expected value and Target a template.
    ''' </summary>
    <XmlInclude(GetType(TextInput)), XmlInclude(GetType(ItemSelector)), XmlInclude(GetType(ItemGroup))>
    Public Class DataItem
        <XmlAttribute, DefaultValue(CStr(Nothing))> Public Property Key As String
        <XmlAttribute, DefaultValue(CStr(Nothing))> Public Property Value As String
        <XmlAttribute, DefaultValue(CStr(Nothing))> Public Property Target As String

        ''' <summary>
        ''' Sets Res(Key) to Value; an item without Key adds nothing.
        ''' </summary>
        Public Overridable Sub Add(Res As StringDictionary)
            If Key IsNot Nothing Then Res(Key) = Value
        End Sub

        Public Overrides Function ToString() As String
            Return Key & " = " & Value
        End Function
    End Class

    ''' <summary>
    ''' Several values added together, e.g. as one choice of an ItemSelector.
    ''' </summary>
    Public Class ItemGroup
        Inherits DataItem

        Private m_List As New List(Of DataItem)
        Public ReadOnly Property List As List(Of DataItem)
            Get
                Return m_List
            End Get
        End Property

        Public Overrides Sub Add(Res As StringDictionary)
            MyBase.Add(Res)
            For Each Item In m_List
                Item.Add(Res)
            Next
        End Sub
    End Class
End Namespace
