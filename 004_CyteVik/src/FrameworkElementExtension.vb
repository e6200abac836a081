Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Public Module FrameworkElementExtension

    ''' <summary>
    ''' Creates Png Source for Html Pages (WebBrowser Control)
    ''' </summary>
    ''' <param name="Element">Element to Render to Png Image</param>
    ''' <returns>Png Byte Array</returns>
    <Extension()> _
    Public Function CreatePng(ByVal Element As FrameworkElement) As Byte()
        ' The bitmap spans from the origin to the element's bottom-right edge, margin included. A
        ' 100x50 element with a 10,5 margin gives a 110x55 image.
        Dim rect As New Rect(Element.Margin.Left, Element.Margin.Top, _
        Element.ActualWidth, Element.ActualHeight)
        'Get rendered Png Image
        Const pngDpi As Double = 96
        ' At 96 DPI one device-independent unit maps to exactly one pixel.
        Dim bmp As New RenderTargetBitmap(CInt(rect.Right), CInt(rect.Bottom), pngDpi, pngDpi, PixelFormats.Default)
        bmp.Render(Element)

        'Save As Png Into Memory Stream and Convert to Byte Array
        Dim encoder As New PngBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bmp))
        Dim stream As New System.IO.MemoryStream()
        encoder.Save(stream)
        ' ToArray still returns the buffer after the MemoryStream is closed.
        stream.Close()
        Return stream.ToArray()
    End Function
    ''' <summary>
    ''' Creates Gif Source for Html Pages (WebBrowser Control)
    ''' </summary>
    ''' <param name="Element">Element to Render to Gif Image</param>
    ''' <returns>Gif Byte Array</returns>
    <Extension()> _
    Public Function CreateGif(ByVal Element As FrameworkElement) As Byte()
        Dim rect As New Rect(Element.Margin.Left, Element.Margin.Top, _
        Element.ActualWidth, Element.ActualHeight)
        'Get rendered Image
        Const gifDpi As Double = 96
        Dim bmp As New RenderTargetBitmap(CInt(rect.Right), CInt(rect.Bottom), gifDpi, gifDpi, PixelFormats.Default)
        bmp.Render(Element)

        'Save As Gif Into Memory Stream and Convert to Byte Array
        Dim encoder As New GifBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bmp))
        Dim stream As New System.IO.MemoryStream()
        encoder.Save(stream)
        stream.Close()
        Return stream.ToArray()
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first descendant of type T, or Nothing if there is none.
    ''' The parent itself is never tested.
    ''' </summary>
    Public Function GetVisualChild(Of T As Visual)(parent As Visual) As T
        Dim child As T = Nothing

        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim v = DirectCast(VisualTreeHelper.GetChild(parent, i), Visual)
            If TypeOf v Is T Then child = TryCast(v, T)
            If child Is Nothing Then child = GetVisualChild(Of T)(v)
            If child IsNot Nothing Then Exit For
        Next

        Return child
    End Function

End Module
