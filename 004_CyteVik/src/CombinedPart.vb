Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject


''' <summary>
''' Holds a main part with its sub-parts, full identifier, prefix and a stripped form of the
''' identifier; the constructor leaves SubParts empty and IsPLC false.
''' </summary>
Public Class CombinedPart
    Public MainPart As WSPart
    Public SubParts As New List(Of WSPart)
    Public Id As IdData
    ''' <summary>
    ''' Empty when FullId.Id holds nothing but stripped characters.
    ''' </summary>
    Public IdChars As String
    Public IdPrefix As String
    Public IsPLC As Boolean = False
    Public PLCGuid As String

    Public Sub New(Part As WSPart, FullId As IdData, Prefix As String)
        ' Removes dots, hyphens, digits and lowercase letters, so "-12B3.a" gives "B".
        IdChars = Text.RegularExpressions.Regex.Replace(FullId.Id, "[\.\-\da-z]", "")
        Id = FullId
        MainPart = Part
        IdPrefix = Prefix
    End Sub

End Class
