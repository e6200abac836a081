Imports Teldatra.CadLib
Imports Teldatra.ImageLib
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Xaml

Public Module WSImageExtension
    Public Enum ImageType
        Web
        Gear
        Info
        Document
        QRCode
    End Enum

    ''' <summary>
    ''' Gibt ein Bild dessen enthaltenen Link zurück.
    ''' </summary>
    ''' <param name="Img">WSImage</param>
    ''' <param name="Application">Application-Name der ApplicationBlocks des Bildes</param>
    ''' <returns>Inhalt des ApplicationBlocks</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetText(Img As WSImage, Application As String) As String
        Dim gif As Gif = New Gif
        Dim block As IEnumerable(Of BlockBase)

        Try
            Img.Data.Seek(0, SeekOrigin.Begin)
            gif.Open(Img.Data)
        Catch ex As Exception
            Return Nothing
        End Try

        block = From x As BlockBase In gif.Blocks
                Where TypeOf x Is ApplicationBlock AndAlso DirectCast(x, ApplicationBlock).Application.StartsWith(Application)

        If block.Count > 0 Then
            Dim b() As Byte = DirectCast(DirectCast(block(0), ApplicationBlock).Stream, MemoryStream).ToArray()
            Return System.Text.UTF8Encoding.UTF8.GetString(b)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Öffnet eine URL des Bildes im Standard-Browser
    ''' </summary>
    ''' <param name="Img">WSImage</param>
    ''' <param name="Application">Application-Name der ApplicationBlocks des Bildes</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub FollowLink(Img As WSImage, Application As String)
        Dim u As Uri = TryCast(GetXamlObject(Img, Application), Uri)

        If u IsNot Nothing Then
            Try
                Dim p As New Process
                p.StartInfo.Verb = "open"
                p.StartInfo.FileName = u.AbsoluteUri
                p.Start()
            Catch ex As Exception
                ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Parsed den enthaltenen Xaml-String in ein Object. Nur ein Link (Uri) wird erzeugt, jeder
    ''' andere Inhalt gibt Nothing.
    ''' </summary>
    ''' <param name="Img">WSImage</param>
    ''' <param name="Application">Application-Name der ApplicationBlocks des Bildes</param>
    ''' <returns>Object</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetXamlObject(Img As WSImage, Application As String) As Object
        Dim str As String = GetText(Img, Application)

        Try
            If str IsNot Nothing Then
                ' Checked as the script resources are: other content throws and gives Nothing below.
                Using reader As New XamlXmlReader(New StringReader(str))
                    Return Compiler.LoadCheckedXaml(reader, GetType(Uri))
                End Using
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Erstellt ein neues Bild mit darin enthaltenen Xaml-String welches das aufgerufene Element im Browser öffnet
    ''' </summary>
    ''' <param name="Target">Uri-Ziel für den Link</param>
    ''' <param name="Position">Position des Bildes</param>
    ''' <param name="Application">Application-Name für den ApplicationBlock des Bildes</param>
    ''' <returns>WSImage</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function CreateImage(Target As Uri, ImageType As ImageType, Position As WSDataObject.WSPoint, Application As String) As WSImage
        Dim xamlSource As String = XamlServices.Save(Target)
        Dim byteSrc() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(xamlSource)

        Using s As MemoryStream = New IO.MemoryStream(byteSrc, True)
            If ImageType = ImageType.QRCode Then
                Dim bmpq As System.Drawing.Bitmap = QRExtension.CalculateQRCode(Target.ToString(), 100)
                Dim ia(10000) As Byte
                For x As Integer = 0 To 99
                    For y As Integer = 0 To 99
                        If bmpq.GetPixel(x, y).R = 0 Then
                            ia(x + y * 100) = 1
                        End If
                    Next
                Next

                Dim wb As WriteableBitmap = New WriteableBitmap(100, 100, 96, 96, System.Windows.Media.PixelFormats.Indexed8, New System.Windows.Media.Imaging.BitmapPalette(New Windows.Media.Color() {System.Windows.Media.Colors.White, System.Windows.Media.Colors.Blue}))
                wb.WritePixels(New Windows.Int32Rect(0, 0, 100, 100), ia, 100, 0)

                Dim encoder As GifBitmapEncoder = New GifBitmapEncoder
                encoder.Frames.Add(BitmapFrame.Create(wb))
                Dim s2 As MemoryStream = New MemoryStream
                encoder.Save(s2)
                s2.Seek(0, SeekOrigin.Begin)
                bmpq.Dispose()

                Return CreateImage(s, s2, Position, Application)
            Else
                Return CreateImage(s, ImageType, Position, Application)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Erstellt ein neues Bild mit darin enthaltenen Xaml-String welches das aufgerufene Element im Browser öffnet
    ''' </summary>
    ''' <param name="Data">Nicht Xaml-Formatierter String - wird als besserer Freitext gespeichert</param>
    ''' <param name="Position">Position des Bildes</param>
    ''' <param name="Application">Application-Name für den ApplicationBlock des Bildes</param>
    ''' <returns>WSImage</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function CreateImage(Data As String, ImageType As ImageType, Position As WSDataObject.WSPoint, Application As String) As WSImage
        Dim byteSrc() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(Data)
        Return CreateImage(New MemoryStream(byteSrc, True), ImageType, Position, Application)
    End Function

    ''' <summary>
    ''' Erstellt ein neues Bild mit darin enthaltenen Xaml-String welches das aufgerufene Element im Browser öffnet
    ''' </summary>
    ''' <param name="Data">Object - wird XAML-Codiert</param>
    ''' <param name="Position">Position des Bildes</param>
    ''' <param name="Application">Application-Name für den ApplicationBlock des Bildes</param>
    ''' <returns>WSImage</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function CreateImageFromXaml(Data As Object, ImageType As ImageType, Position As WSDataObject.WSPoint, Application As String) As WSImage
        Dim xamlSource As String = XamlServices.Save(Data)
        Dim byteSrc() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(xamlSource)

        Return CreateImage(New MemoryStream(byteSrc, True), ImageType, Position, Application)
    End Function


    ''' <summary>
    ''' Erstellt ein neues Bild mit darin enthaltenen Daten
    ''' </summary>
    ''' <param name="Stream">Stream mit enthaltenen Daten</param>
    ''' <param name="Position">Position des Bildes</param>
    ''' <param name="Application">Application-Name für den ApplicationBlock des Bildes</param>
    ''' <returns>WSImage</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function CreateImage(Stream As MemoryStream, ImageType As ImageType, Position As WSDataObject.WSPoint, Application As String) As WSImage
        Dim imgs As Stream

        Select Case ImageType
            Case ImageType.Web
                imgs = Windows.Application.GetResourceStream(New Uri("/Pictures/www.gif", UriKind.Relative)).Stream
            Case ImageType.Gear
                imgs = Windows.Application.GetResourceStream(New Uri("/Pictures/gear.gif", UriKind.Relative)).Stream
            Case ImageType.Info
                imgs = Windows.Application.GetResourceStream(New Uri("/Pictures/info.gif", UriKind.Relative)).Stream
            Case ImageType.Document
                imgs = Windows.Application.GetResourceStream(New Uri("/Pictures/doc.gif", UriKind.Relative)).Stream
            Case Else
                Return Nothing
        End Select

        Return CreateImage(Stream, imgs, Position, Application)
    End Function

    ''' <summary>
    ''' Erstellt ein neues Bild mit darin enthaltenen Daten
    ''' </summary>
    ''' <param name="Stream">Stream mit enthaltenen Daten</param>
    ''' <param name="ImageStream">Stream mit dem Bild</param>
    ''' <param name="Position">Position des Bildes</param>
    ''' <param name="Application">Application-Name für den ApplicationBlock des Bildes</param>
    ''' <returns>WSImage</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function CreateImage(Stream As MemoryStream, ImageStream As Stream, Position As WSDataObject.WSPoint, Application As String) As WSImage
        Dim gif As Gif = New Gif
        Try
            gif.Open(ImageStream)
        Catch ex As Exception
            ImageStream.Close()
            Return Nothing
        End Try
        ImageStream.Close()

        Dim wwwBlock As New ApplicationBlock(Application)
        wwwBlock.Stream = Stream
        gif.Blocks.Add(wwwBlock)

        Dim strm As MemoryStream = New MemoryStream
        gif.Write(strm)

        If strm.Length < 30000 Then
            strm.Seek(0, SeekOrigin.Begin)
            Return WSImage.CreateFromStream(strm, Position)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Entfernt alle passenden Application-Blöcke im Bild und fügt einen neuen hinzu.
    ''' Die WSImage-Instanz wird angepasst
    ''' </summary>
    ''' <param name="Img">WSImage</param>
    ''' <param name="Data">Object - wird XAML-Codiert. Sollte Serialisierbar sein.</param>
    ''' <param name="Application">Application-Name des ApplicationBlocks</param>
    ''' <returns>boolean</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function InsertBlock(Img As WSImage, Data As Object, Application As String) As Boolean
        Dim gif As Gif = New Gif
        Dim x As IEnumerable(Of BlockBase), y As List(Of BlockBase)

        Try
            Img.Data.Seek(0, SeekOrigin.Begin)
            gif.Open(Img.Data)
        Catch ex As Exception
            Return False
        End Try

        x = From p As BlockBase In gif.Blocks
            Where TypeOf p Is ApplicationBlock AndAlso
            DirectCast(p, ApplicationBlock).Application.StartsWith(Application) Select p

        y = x.ToList

        For Each obj As BlockBase In y
            gif.Blocks.Remove(obj)
        Next

        Dim xamlSource As String = XamlServices.Save(Data)
        Dim byteSrc() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(xamlSource)

        Dim wwwBlock As New ApplicationBlock(Application)
        wwwBlock.Stream = New MemoryStream(byteSrc, True)
        gif.Blocks.Add(wwwBlock)

        Dim strm As MemoryStream = New MemoryStream
        gif.Write(strm)

        If strm.Length < 30000 Then
            Img.Data = strm
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sucht im Bild nach allen passenden Application-Blöcken und entfernt diese.
    ''' Die WSImage-Instanz wird angepasst
    ''' </summary>
    ''' <param name="Img">WSImage</param>
    ''' <param name="Application">Application-Name des ApplicationBlocks</param>
    ''' <returns>boolean</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveBlock(Img As WSImage, Application As String) As Boolean
        Dim gif As Gif = New Gif
        Dim x As IEnumerable(Of BlockBase), y As List(Of BlockBase)

        Try
            Img.Data.Seek(0, SeekOrigin.Begin)
            gif.Open(Img.Data)
        Catch ex As Exception
            Return False
        End Try

        x = From p As BlockBase In gif.Blocks
            Where TypeOf p Is ApplicationBlock AndAlso
            DirectCast(p, ApplicationBlock).Application.StartsWith(Application) Select p

        y = x.ToList

        For Each obj As BlockBase In y
            gif.Blocks.Remove(obj)
        Next

        Dim strm As MemoryStream = New MemoryStream
        gif.Write(strm)

        If strm.Length < 30000 Then
            Img.Data = strm
        Else
            Return False
        End If

        Return True
    End Function

    Public Function ResizeImage(image As System.Drawing.Image, width As Integer, height As Integer) As System.Drawing.Bitmap
        Dim destRect = New System.Drawing.Rectangle(0, 0, width, height)
        Dim destImage = New System.Drawing.Bitmap(width, height)
        destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution)
        Dim graphics = System.Drawing.Graphics.FromImage(destImage)
        graphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
        graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
        graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality

        Dim wrapMode As System.Drawing.Imaging.ImageAttributes = New System.Drawing.Imaging.ImageAttributes
        wrapMode.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY)
        graphics.DrawImage(image, destRect, 0, 0, image.Width, image.Height, System.Drawing.GraphicsUnit.Pixel, wrapMode)
        wrapMode.Dispose()
        graphics.Dispose()
        Return destImage
    End Function


End Module
