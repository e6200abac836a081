' Renders a string as a QR code with ZXing at error-correction level Q, then converts the GDI+
' bitmap into a WPF BitmapSource. GetQRImage calls CalculateQRCode and then LoadBitmap. The
' intermediate bitmap is disposed once the WPF copy has been built.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports ZXing.QrCode.Internal

Public Class QRExtension

    <Runtime.InteropServices.DllImport("gdi32")> _
    Private Shared Function DeleteObject(ByVal o As IntPtr) As Integer
    End Function

    Public Shared Function GetQRImage(Value As String) As BitmapSource
        Using bmp As System.Drawing.Bitmap = CalculateQRCode(Value)
            Return LoadBitmap(bmp)
        End Using
    End Function

    Public Shared Function GetQRImage(Value As String, PixelSize As Integer) As BitmapSource
        Using bmp As System.Drawing.Bitmap = CalculateQRCode(Value, PixelSize)
            Return LoadBitmap(bmp)
        End Using
    End Function

    Public Shared Function CalculateQRCode(Value As String) As System.Drawing.Bitmap
        ' Uses a default size of 1000 pixels, which keeps the writer's default margin.
        Return CalculateQRCode(Value, 1000)
    End Function

    Public Shared Function CalculateQRCode(Value As String, PixelSize As Integer) As System.Drawing.Bitmap
        Dim qrCodeWriter = New ZXing.BarcodeWriter()
        ' Below 1000 pixels the quiet-zone margin is dropped so the modules fill the small image.
        If PixelSize < 1000 Then qrCodeWriter.Options.Margin = 0
        qrCodeWriter.Options.Height = PixelSize
        qrCodeWriter.Options.Width = PixelSize
        qrCodeWriter.Format = ZXing.BarcodeFormat.QR_CODE
        qrCodeWriter.Options.Hints.Add(ZXing.EncodeHintType.ERROR_CORRECTION, ErrorCorrectionLevel.Q)
        Return qrCodeWriter.Write(Value)
    End Function

    Private Shared Function LoadBitmap(source As System.Drawing.Bitmap) As BitmapSource
        ' GetHbitmap creates a GDI handle that garbage collection never frees, so the Finally
        ' releases it with DeleteObject even if the conversion throws.
        Dim ip As IntPtr = source.GetHbitmap()
        Dim bs As BitmapSource
        Try
            ' The BitmapSource is built from the handle before the handle is deleted.
            bs = Interop.Imaging.CreateBitmapSourceFromHBitmap(ip, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        Finally
            DeleteObject(ip)
        End Try

        Return bs
    End Function

End Class
