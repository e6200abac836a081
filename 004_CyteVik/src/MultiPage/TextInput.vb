' Two resource items that ask the user for a value and, when the user confirms, store it through
' DataItem.Add into the shared resource dictionary. If the user cancels, the dictionary is left
' unchanged. TextInput asks for free text. ItemSelector lets the user pick either a string from a
' list loaded from Source or one of its own child items, whose Add then runs in turn.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace MultiPage
    Public Class TextInput
        Inherits DataItem
        <DefaultValue(CStr(Nothing))> <XmlAttribute> Property Title As String
        <DefaultValue(CStr(Nothing))> <XmlAttribute> Property Text As String
        <DefaultValue(False)> <XmlAttribute> Property MultiLine As Boolean
        <DefaultValue(CStr(Nothing))> <XmlAttribute("Default")> Property DefaultText As String


        ''' <summary>
        ''' An XML serializer calls this constructor first, so these texts stay in place whenever
        ''' the matching attributes are missing.
        ''' </summary>
        Public Sub New()
            Me.DefaultText = "UWP "
            Me.Title = "Seitenauswahl"
            Me.Text = "Bitte Text eingeben"
        End Sub

        Public Overrides Sub Add(Res As Specialized.StringDictionary)
            Dim Itm As New UserInputEx
            Dim ValueStr As String = ""
            Itm.MultiLine = Me.MultiLine
            If Itm.ShowDialog(Title, Text, Me.DefaultText, ValueStr) Then
                Me.Value = ValueStr
                MyBase.Add(Res)
            End If
        End Sub
    End Class

    Public Class ItemSelector
        Inherits DataItem
        Private m_List As New List(Of DataItem)
        <DefaultValue(CStr(Nothing))> <XmlAttribute> Property Title As String = "Ressourcenwahl"
        <DefaultValue(CStr(Nothing))> <XmlAttribute> Property Source As String

        ReadOnly Property List As List(Of DataItem)
            Get
                Return m_List
            End Get
        End Property

        Public Overrides Sub Add(Res As Specialized.StringDictionary)
            ' Source takes priority, so when it is set the child items in List are ignored.
            If Source IsNot Nothing Then
                Dim Itm As New Selector(Of String)
                Dim List As List(Of String) = DataLoader.Load(Of List(Of String))(Source)
                Dim ValueStr As String = ""
                If Itm.ShowDialog(Title, List, ValueStr) Then
                    Me.Value = ValueStr
                    MyBase.Add(Res)
                End If
            Else
                Dim Itm As New Selector(Of DataItem)
                Dim SelectedItem As DataItem = Nothing
                If Itm.ShowDialog(Title, m_List, SelectedItem, "Value") Then
                    ' The chosen child's own Add runs, so a TextInput child asks again before
                    ' anything is stored.
                    SelectedItem.Add(Res)
                End If
            End If
        End Sub
    End Class

End Namespace
