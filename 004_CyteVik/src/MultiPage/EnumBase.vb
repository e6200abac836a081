' Pages are built for every item of m_Enumerator, and the resources are stacked in three layers.
' First GlobalRes is copied and this macro's Resources are added to the copy. Then each item gets
' its own copy of that, with its bindings added. Each template's AddPages appends to one shared
' list and moves CurrentPage on by reference. Only after all items have run are those pages
' renamed, if Rename is set, and added to CreatedPages.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Teldatra.CadLib

Namespace MultiPage
    ''' <summary>
    ''' Builds the template pages once for every item of an enumeration. Each binding copies the
    ''' item's property named Value into the resource Key before the templates run.
    ''' </summary>
    Public MustInherit Class EnumBase
        Inherits MacroBase

        Protected m_Bindings As New List(Of DataItem)
        Protected m_Template As New List(Of MacroBase)
        Protected m_Enumerator As IEnumerator

        Public ReadOnly Property Bindings As List(Of DataItem)
            Get
                Return m_Bindings
            End Get
        End Property

        Public ReadOnly Property Templates As List(Of MacroBase)
            Get
                Return m_Template
            End Get
        End Property

        ''' <summary>
        ''' Renames the ids of the pages built, so each item's parts get ids of their own.
        ''' </summary>
        <XmlAttribute, DefaultValue(True)> Public Property Rename As Boolean = True

        Public Overrides Function AddPages(CreatedPages As List(Of WSPage), ByRef CurrentPage As WSDataObject.PageUri, GlobalRes As StringDictionary) As Integer
            Dim Count As Integer = 0
            ' Without an enumerator nothing is built and CreatedPages stays unchanged.
            If m_Enumerator Is Nothing Then Return 0
            Dim LocalRes As New StringDictionary
            For Each k As String In GlobalRes.Keys
                LocalRes(k) = GlobalRes(k)
            Next
            For Each d In Resources
                d.Add(LocalRes)
            Next
            Dim allResult As New List(Of WSPage)
            While m_Enumerator.MoveNext
                Dim Item = m_Enumerator.Current
                If Item Is Nothing Then Continue While
                ' A new copy for each item, so one item's bound values never carry over to the
                ' next item.
                Dim ItemRes As New StringDictionary
                For Each k As String In LocalRes.Keys
                    ItemRes(k) = LocalRes(k)
                Next
                For Each b In m_Bindings
                    ' The property is looked up by name on the item's runtime type. A missing or
                    ' indexed property leaves Key as the layers below set it. Example: binding Key
                    ' "Motor", Value "Name" on an item whose Name is "M1" sets ItemRes("Motor") =
                    ' "M1".
                    Dim p = Item.GetType.GetProperty(b.Value)
                    If p IsNot Nothing AndAlso p.GetIndexParameters.Length = 0 Then
                        ItemRes(b.Key) = CStr(p.GetValue(Item))
                    End If
                Next
                For Each t In m_Template
                    ' Count adds up what the templates report. CurrentPage is passed by reference,
                    ' so each template's page is numbered after the one before, across all items.
                    Count += t.AddPages(allResult, CurrentPage, ItemRes)
                Next
            End While
            If allResult.Any Then
                ' Renaming runs once over every item's pages together, before they join
                ' CreatedPages, so pages already in CreatedPages are not renamed.
                If Rename Then AdapterBase.RenameIDs(allResult, False)
                CreatedPages.AddRange(allResult)
            End If
            Return Count
        End Function

        Public Overrides Function CreateMacro() As WSMacro
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
