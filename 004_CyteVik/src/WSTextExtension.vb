' Extension helpers that read a WSText's Value string and report its length, whether it begins
' with "|", and whether its first "m" sits at position 1.
Imports Teldatra.CadLib

Public Module WSTextExtension
    <Runtime.CompilerServices.Extension>
    Public Function TextLength(WSObj As WSText) As Integer
        Return WSObj.Value.Length
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function MultiLine(WSObj As WSText) As Boolean
        ' IndexOf returns 0 only when the very first character is "|".
        Return WSObj.Value.IndexOf("|"c) = 0
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function AlignCenter(WSObj As WSText) As Boolean
        ' Only the first "m" counts: "|m" gives True, but "mm" gives False because its first "m"
        ' is at index 0.
        Return WSObj.Value.IndexOf("m"c) = 1
    End Function

End Module
