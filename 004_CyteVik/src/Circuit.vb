' Holds one circuit row as five text columns plus a name, a macro, a page flag and a column
' selector, all written as XML attributes. The Data property reads whichever column DataSource
' picks. CompareTo sorts rows by Col1, then Col2, and so on up to Col5, stopping at the first
' column that differs.
Imports System.Xml.Serialization

Public Class Circuit
    Implements IComparable(Of Circuit)

    <XmlAttribute()> _
    Public Property Col1 As String
    <XmlAttribute()> _
    Public Property Col2 As String
    <XmlAttribute()> _
    Public Property Col3 As String
    <XmlAttribute()> _
    Public Property Col4 As String
    <XmlAttribute()> _
    Public Property Col5 As String
    <XmlAttribute()> _
    Public Property Name As String
    <XmlAttribute()> _
    Public Property Macro As String
    <XmlAttribute()> _
    Public Property IsPage As Boolean
    <XmlAttribute()> _
    Public Property DataSource As Integer
    ''' <summary>
    ''' Data is marked XmlIgnore because it is derived from DataSource and the columns, so
    ''' serializing it would only duplicate one of them.
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property Data As String
        Get
            Dim res As String
            Select Case DataSource
                Case 1 : res = Col1
                Case 2 : res = Col2
                Case 3 : res = Col3
                Case 4 : res = Col4
                Case 5 : res = Col5
                ' Any selector outside 1 to 5 falls back to Col3; for example, an unset DataSource
                ' of 0 yields Col3.
                Case Else : res = Col3
            End Select
            Return res
        End Get
    End Property

    Public Function CompareTo(other As Circuit) As Integer Implements IComparable(Of Circuit).CompareTo
        ' A non-null circuit sorts ahead of Nothing.
        If other Is Nothing Then
            Return -1
        End If

        Dim sRes As Integer = Compare(Col1, other.Col1)
        If sRes <> 0 Then
            Return sRes
        End If

        sRes = Compare(Col2, other.Col2)
        If sRes <> 0 Then
            Return sRes
        End If

        sRes = Compare(Col3, other.Col3)
        If sRes <> 0 Then
            Return sRes
        End If

        sRes = Compare(Col4, other.Col4)
        If sRes <> 0 Then
            Return sRes
        End If

        sRes = Compare(Col5, other.Col5)
        Return sRes

    End Function

    Private Function Compare(str1 As String, str2 As String) As Integer

        ' Nothing counts as equal to an empty string, so Nothing vs "" gives 0, while Nothing vs
        ' "x" gives -1 and "x" vs Nothing gives 1; two non-null strings use String.CompareTo.
        If str1 Is Nothing Then
            Return If(str2 Is Nothing OrElse str2 = "", 0, -1)
        ElseIf str2 Is Nothing Then
            Return If(str1 = "", 0, 1)
        End If
        Return str1.CompareTo(str2)
    End Function
End Class
