Imports System.ComponentModel
Imports Teldatra.CadLib

''' <summary>
''' A part drawing of the Drawings table as the ArticleEditor shows it: the part's name and its
''' article number (the part's Article text), with the part itself as the stored drawing. Name
''' and article are the key under which the board finds the drawing again (GetDrawings).
''' </summary>
Public Class ArticleViewModel
    Private m_OriginalName As String
    Private m_OriginalArticle As String

    Public Sub New(Part As WSPart)
        Bauteilname = Part.Name.Value
        Dim Text As WSText = Part.GetTextParameter(WSDataObject.TextParameters.Article)
        Artikel = If(Text Is Nothing, String.Empty, Text.Value)
        m_OriginalName = Bauteilname
        m_OriginalArticle = Artikel
        Drawing = WSPage.CreateNew().ToArray({Part})
    End Sub

    <Category("Artikel"), DisplayName("Bauteilname")>
    Public Property Bauteilname As String

    <Category("Artikel"), DisplayName("Artikelnummer")>
    Public Property Artikel As String

    ''' <summary>
    ''' The page with the part, as the Drawings table stores it.
    ''' </summary>
    <Browsable(False)>
    Public Property Drawing As Byte()

    ''' <summary>
    ''' True when the table already holds a drawing under this name and article.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ExistsArticle As Boolean
        Get
            Return FindRow(Bauteilname, Artikel) IsNot Nothing
        End Get
    End Property

    Public Function Insert() As Boolean
        Return New MatDataTableAdapters.DrawingsTableAdapter().Insert(Bauteilname, Artikel, Drawing) > 0
    End Function

    ''' <summary>
    ''' Writes name, article and drawing over the row the part was read under; False when there is
    ''' no such row.
    ''' </summary>
    Public Function Update() As Boolean
        Dim Row = FindRow(m_OriginalName, m_OriginalArticle)
        If Row Is Nothing Then Return False
        If New MatDataTableAdapters.DrawingsTableAdapter().Update(Bauteilname, Artikel, Drawing, Row.Id, Row.Name, Row.Article) = 0 Then Return False
        m_OriginalName = Bauteilname
        m_OriginalArticle = Artikel
        Return True
    End Function

    Private Shared Function FindRow(Name As String, Article As String) As MatData.DrawingsRow
        Return New MatDataTableAdapters.DrawingsTableAdapter().GetDataBy(Name).FirstOrDefault(Function(x) x.Article = Article)
    End Function
End Class
