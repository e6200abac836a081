Imports Teldatra.CadLib

Public Module WSSymbolIdTextExtension
    ''' <summary>
    ''' Builds IdData from the stored text alone, without the AOK ranges that FullId passes along.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Function SplitId(IdText As WSSymbolIdText) As IdData
        Return New IdData(IdText.Value)
    End Function

    <Runtime.CompilerServices.Extension>
    Function GetIntValue(IdText As WSSymbolIdText) As Integer
        ' Delegates to GetIntValue on the raw text rather than parsing it into IdData first.
        Return IdText.Value.GetIntValue
    End Function

    <Runtime.CompilerServices.Extension>
    Function FullId(IdText As WSSymbolIdText, AOKRanges As List(Of AOKRange)) As IdData
        Return New IdData(IdText, AOKRanges)
    End Function

    <Runtime.CompilerServices.Extension>
    Function FullId(IdText As WSSymbolIdText, Page As WSPage) As IdData
        ' Fetches the page's ranges, then builds the same IdData as the list overload.
        Dim AOKRanges As List(Of AOKRange) = Page.GetAOKRanges
        Return New IdData(IdText, AOKRanges)
    End Function

    <Runtime.CompilerServices.Extension>
    Sub SetIdByPosition(IdText As WSSymbolIdText, NewIdData As IdData, PositionIdData As IdData)
        ' Stores only the parts of NewIdData that differ from the position's area and location.
        ' The Id part is always written.
        IdText.Value = PositionIdData.RelativeToThis(NewIdData).ToString
    End Sub

    <Runtime.CompilerServices.Extension>
    Sub SetIdByPosition(IdText As WSSymbolIdText, NewId As String, Position As WSDataObject.WSPoint, AOKRanges As List(Of AOKRange))
        Dim NewIdData As New IdData(NewId)
        ' The point and ranges give the reference IdData; the other overload then writes NewId
        ' relative to it, so the same NewId can be stored as different text at different
        ' positions.
        Dim PositionIdData As New IdData(Position, AOKRanges)
        SetIdByPosition(IdText, NewIdData, PositionIdData)
    End Sub


End Module
