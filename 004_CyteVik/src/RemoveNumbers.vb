' Scalar SQLite function of one argument that keeps only the ASCII letters of its text and drops
' digits, spaces, punctuation and every other character.
Imports CyteVik.MatDataTableAdapters
Imports System.Data.SQLite

<SQLiteFunction("RemoveNumbers", 1, FunctionType.Scalar)>
Public Class RemoveNumbers
    Inherits System.Data.SQLite.SQLiteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        ' SQLite hands a NULL over as DBNull, and a NULL gives NULL.
        Dim arg1 As String = If(IsDBNull(args(0)), Nothing, CStr(args(0)))
        If arg1 Is Nothing Then Return Nothing
        Dim output() As Char = arg1.Where(Function(x)
                                              Dim v As Integer = AscW(x)
                                              ' AndAlso binds tighter than OrElse, so this tests
                                              ' the ranges 65–90 (A–Z) and 97–122 (a–z); for
                                              ' example "ab12c" yields "abc".
                                              If v >= 65 AndAlso v <= 90 OrElse v >= 97 AndAlso v <= 122 Then Return True
                                              Return False
                                          End Function).ToArray
        ' Text with no letters, such as "123", returns NULL rather than an empty string.
        If output.Length = 0 Then Return Nothing
        Return New String(output)
    End Function

End Class
