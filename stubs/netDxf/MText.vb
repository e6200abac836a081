' Stand-in for the multi-line text entity of the netDxf library, which no package registry serves.
' Only the members that 004_CyteVik calls; written as a DXF MTEXT entity.
Imports netDxf.Tables

Namespace netDxf.Entities

    ''' <summary>
    ''' Where the text's insertion point lies on its box (the DXF group 71 values).
    ''' </summary>
    Public Enum MTextAttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    ''' <summary>
    ''' A text placed at Position, Height high, turned by Rotation degrees.
    ''' </summary>
    Public Class MText
        Public Property Value As String = String.Empty
        Public Property Position As Vector3
        Public Property Height As Double = 1.0
        Public Property Rotation As Double
        Public Property Style As TextStyle = TextStyle.Default
        Public Property AttachmentPoint As MTextAttachmentPoint = MTextAttachmentPoint.TopLeft

        Friend Sub Write(writer As DxfWriter)
            writer.Pair(0, "MTEXT")
            writer.Pair(5, writer.NextHandle)
            writer.Pair(100, "AcDbEntity")
            writer.Pair(8, "0")
            writer.Pair(100, "AcDbMText")
            writer.Pair(10, Position.X)
            writer.Pair(20, Position.Y)
            writer.Pair(30, Position.Z)
            writer.Pair(40, Height)
            writer.Pair(41, 0.0)
            writer.Pair(71, CInt(AttachmentPoint))
            writer.Pair(72, 1)
            ' The text goes in pieces of at most 250 characters: code 3 for all but the last, code 1
            ' for the last.
            Dim pieces = SplitText(Encode(Value))
            For i = 0 To pieces.Count - 2
                writer.Pair(3, pieces(i))
            Next
            writer.Pair(1, pieces.Last)
            writer.Pair(7, Style.Name)
            ' The rotation is given as the direction of the text's x axis.
            Dim angle = Rotation * Math.PI / 180
            writer.Pair(11, Math.Cos(angle))
            writer.Pair(21, Math.Sin(angle))
            writer.Pair(31, 0.0)
        End Sub

        ''' <summary>
        ''' The text in MTEXT form, one code per character: \\, \{, \} for the format characters, \P
        ''' for a line break and \U+XXXX for a control character or one beyond the file's code page.
        ''' </summary>
        Private Shared Function Encode(text As String) As List(Of String)
            Dim codes As New List(Of String)
            Dim lines = If(text, String.Empty).Replace(ControlChars.CrLf, ControlChars.Lf).Split(ControlChars.Lf)
            For i = 0 To lines.Length - 1
                If i > 0 Then codes.Add("\P")
                For Each c In lines(i)
                    Select Case c
                        Case "\"c, "{"c, "}"c
                            codes.Add("\" & c)
                        Case Else
                            If AscW(c) < 32 OrElse Not DxfWriter.CanWrite(c) Then
                                codes.Add("\U+" & AscW(c).ToString("X4"))
                            Else
                                codes.Add(c)
                            End If
                    End Select
                Next
            Next
            Return codes
        End Function

        Private Shared Function SplitText(codes As List(Of String)) As List(Of String)
            Dim pieces As New List(Of String)
            Dim piece As New Text.StringBuilder
            For Each code In codes
                If piece.Length + code.Length > 250 Then
                    pieces.Add(piece.ToString)
                    piece.Clear()
                End If
                piece.Append(code)
            Next
            pieces.Add(piece.ToString)
            Return pieces
        End Function
    End Class

End Namespace
