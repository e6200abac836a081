' Renders a string as an EAN-13 barcode and hands it to WPF as a BitmapSource. ZXing's
' BarcodeWriter draws a 200×100 GDI+ Bitmap, which is converted through a GDI HBITMAP handle. The
' Using block disposes the intermediate Bitmap after conversion.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop
Imports System.Drawing
Imports ZXing
Public Class EANExtension
    <DllImport("gdi32")> _
    Private Shared Function DeleteObject(ByVal o As IntPtr) As Integer
    End Function

    Public Shared Function GetEANImage(ByVal Value As String) As BitmapSource
        Using bmp As Bitmap = CalculateEANCode(Value)
            Return LoadBitmap(bmp)
        End Using
    End Function

    Private Shared Function CalculateEANCode(ByVal Value As String) As Bitmap

        Dim writer = New BarcodeWriter
        writer.Options.Height = 100
        writer.Options.Width = 200
        writer.Format = BarcodeFormat.EAN_13
        Return writer.Write(Value)

    End Function

    Private Shared Function LoadBitmap(source As Bitmap) As BitmapSource
        Dim ip As IntPtr = source.GetHbitmap()
        Dim bs As BitmapSource
        Try
            bs = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(ip, IntPtr.Zero, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        Finally
            ' GetHbitmap allocates a GDI handle that the garbage collector does not free;
            ' releasing it in Finally also covers a failed conversion.
            DeleteObject(ip)
        End Try
        Return bs
    End Function
End Class
