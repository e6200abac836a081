Imports System.Text.RegularExpressions
Imports Teldatra.CadLib

''' <summary>
''' Moves PLC data points: the byte number of a PLC pin is the first number of its name ("E12.3"
''' is byte 12, bit 3), and moving by an offset changes only that number.
''' </summary>
Public Class PLCDPMover

    ''' <summary>
    ''' The name with its first number moved by Offset; a name without a number, or one that
    ''' would fall below byte 0, is returned unchanged. "E12.3" moved by 2 gives "E14.3".
    ''' </summary>
    Public Shared Function MoveName(Name As String, Offset As Integer) As String
        If String.IsNullOrEmpty(Name) Then Return Name
        Dim Number As Match = Regex.Match(Name, "[0-9]+")
        If Not Number.Success Then Return Name
        Dim Value As Integer = Integer.Parse(Number.Value) + Offset
        If Value < 0 Then Return Name
        Return StringExtension.SetFirstNumericPart(Name, Value, Number.Length)
    End Function

    ''' <summary>
    ''' Moves the named pins of PLC main parts; returns how many pins were changed.
    ''' </summary>
    Public Shared Function Move(Pins As IEnumerable(Of WSPin), Offset As Integer) As Integer
        Dim Count As Integer = 0
        For Each Pin In Pins.Where(Function(x) TypeOf x.Parent Is WSPart AndAlso DirectCast(x.Parent, WSPart).IsPLCMainPart)
            Dim NewName As String = MoveName(Pin.Name, Offset)
            If NewName <> Pin.Name Then
                Pin.Name = NewName
                Count += 1
            End If
        Next
        Return Count
    End Function

End Class
