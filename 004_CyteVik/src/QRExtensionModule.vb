' Extension method that turns a string into a QR-code BitmapImage. The string is wrapped in Link,
' its Value is encoded with ZXing's default options, and the bitmap is round-tripped through an
' in-memory PNG.
Imports System.Windows.Media.Imaging
Imports System.Reflection
Imports System.Windows.Media
Imports System.Windows

Public Module QRExtension
    ''' <summary>
    ''' Liefert ein BitmapImage das als QR-Code den übergebenen Link enthält
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetQRImage(ByVal Value As String) As BitmapImage
        Dim qrCodeWriter As New ZXing.BarcodeWriter()
        qrCodeWriter.Format = ZXing.BarcodeFormat.QR_CODE

        Dim result = qrCodeWriter.Write(New Link(Value).Value)

        Dim barcodeBitmap = New System.Drawing.Bitmap(result)
        Using memory = New IO.MemoryStream()
            barcodeBitmap.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
            memory.Position = 0

            Dim bitmapImage = New BitmapImage()
            bitmapImage.BeginInit()
            bitmapImage.StreamSource = memory
            ' OnLoad reads the whole stream during EndInit, so the image stays usable after the
            ' Using disposes the stream.
            bitmapImage.CacheOption = BitmapCacheOption.OnLoad
            bitmapImage.EndInit()

            Return bitmapImage
        End Using
    End Function
End Module
