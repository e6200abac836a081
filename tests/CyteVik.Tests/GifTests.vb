' Tests of the Gif class from Teldatra.ImageLib: an opened image writes its bytes back unchanged,
' and an ApplicationBlock added to Blocks comes through a write and a fresh Open with its data
' whole.
Imports System.IO
Imports Teldatra.ImageLib
Imports Xunit

' The GIF blocks behind the link images (WSImageExtension): data kept in an application block.
Public Class GifTests
    Private Shared ReadOnly OnePixel As Byte() = {&H47, &H49, &H46, &H38, &H39, &H61, 1, 0, 1, 0, &H80, 0, 0, &HFF, &HFF, &HFF, 0, 0, 0,
                                                  &H2C, 0, 0, 0, 0, 1, 0, 1, 0, 0, 2, 2, &H44, 1, 0, &H3B}

    <Fact>
    Public Sub AnApplicationBlockIsWrittenAndReadBackBesideTheImage()
        Dim Image As New Gif
        Image.Open(New MemoryStream(OnePixel))
        Dim Unchanged As New MemoryStream
        Image.Write(Unchanged)
        Assert.Equal(OnePixel, Unchanged.ToArray)

        ' 300 bytes is more than the 255 a GIF data sub-block can hold, so the data must span
        ' several sub-blocks and be joined again on reading.
        Dim Data = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray
        Image.Blocks.Add(New ApplicationBlock("WWWLINK1.00") With {.Stream = New MemoryStream(Data)})
        Dim Written As New MemoryStream
        Image.Write(Written)

        Dim Again As New Gif
        Written.Seek(0, SeekOrigin.Begin)
        Again.Open(Written)
        Dim Block = Again.Blocks.OfType(Of ApplicationBlock).Single(Function(b) b.Application.StartsWith("WWWLINK"))
        Assert.Equal(Data, DirectCast(Block.Stream, MemoryStream).ToArray)
        ' Two blocks in all, so the write doubles nothing.
        Assert.Equal(2, Again.Blocks.Count)
    End Sub

    <Fact>
    Public Sub OtherFilesAreRefused()
        ' 21 zero bytes lack the GIF signature, so Open throws InvalidDataException.
        Assert.Throws(Of InvalidDataException)(Sub() Call New Gif().Open(New MemoryStream(New Byte(20) {})))
    End Sub
End Class
