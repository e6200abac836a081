' Collects project drawing pages into WPF fixed documents and prints them in monochrome. The two
' list-based Print overloads walk pages, from a file group's enumerator or from a given file list.
' They expand table, component-list and tag pages into generated list pages, stamp page number and
' last page on the others, and pass each page to AddPage. AddPage switches to the application
' dispatcher, paints the rendered page onto a canvas through a VisualBrush and appends it to the
' current FixedDocument; an orientation change prints the pending document and starts a new one.
' The single-page Print overload builds and prints one page directly through PrintHelper.
Imports Teldatra.CadLib
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Drawing.Printing
Imports System.Windows.Documents
Imports System.Printing

Public Class WSPrinter
    Inherits Teldatra.CadLib.WSDataObject

    ''' <summary>
    ''' Current file group, page id and last page number, set while walking pages and passed to the
    ''' list generators and page variables.
    ''' </summary>
    Private m_FileGroup As String
    Private m_Page As String
    Private m_PageCount As String

    Private m_PrintDialog As PrintDialog
    Private m_Capabilities As PrintCapabilities
    Private m_PageSize As Size
    Private m_VisibleSize As Size
    Private m_FixedDoc As FixedDocument
    ''' <summary>
    ''' Starts as Unknown so the first added page never matches and always triggers Initialize.
    ''' </summary>
    Private m_PageOrientation As System.Printing.PageOrientation = System.Printing.PageOrientation.Unknown
    Private m_JobName As String = "PrintJob"

    ''' <summary>
    ''' Set only by ChoosePrinter; later documents reuse this queue instead of the default one.
    ''' </summary>
    Private m_PrintQueue As PrintQueue

    ''' <summary>
    ''' Lets the user choose the printer, e.g. one that writes Pdf files; False when cancelled.
    ''' Without this the default printer is used.
    ''' </summary>
    Public Function ChoosePrinter() As Boolean
        Dim Dialog As New PrintDialog
        ' ShowDialog returns a nullable Boolean; GetValueOrDefault treats a missing result like a
        ' cancel.
        If Not Dialog.ShowDialog.GetValueOrDefault Then Return False
        m_PrintQueue = Dialog.PrintQueue
        Return True
    End Function

    ''' <summary>
    ''' Starts a new document with a fresh dialog whose ticket carries the given orientation. The
    ''' page size comes from the printable area, and the visible size comes from the imageable area
    ''' the queue reports for that ticket.
    ''' </summary>
    Private Sub Initialize(ByVal Orientation As System.Printing.PageOrientation)
        m_PrintDialog = New PrintDialog
        If m_PrintQueue IsNot Nothing Then m_PrintDialog.PrintQueue = m_PrintQueue
        m_PageOrientation = Orientation

        m_PrintDialog.PrintTicket.OutputQuality = OutputQuality.Normal
        m_PrintDialog.PrintTicket.PageOrientation = m_PageOrientation
        m_PrintDialog.PrintTicket.OutputColor = OutputColor.Monochrome
        m_Capabilities = m_PrintDialog.PrintQueue.GetPrintCapabilities(m_PrintDialog.PrintTicket)
        m_PageSize = New Size(m_PrintDialog.PrintableAreaWidth, m_PrintDialog.PrintableAreaHeight)
        m_VisibleSize = New Size(m_Capabilities.PageImageableArea.ExtentWidth, m_Capabilities.PageImageableArea.ExtentHeight)
        m_FixedDoc = New FixedDocument
    End Sub

    Private Sub Print()
        ' Dispatcher.Invoke runs the print synchronously on the application's UI thread, which
        ' owns the dialog and the page visuals.
        Application.Current.Dispatcher.Invoke(New Action(AddressOf STAPrint))
    End Sub

    Private Sub STAPrint()
        ' An empty or never-initialized document is skipped rather than sent as an empty job.
        If Not m_PrintDialog Is Nothing AndAlso Not m_FixedDoc Is Nothing AndAlso m_FixedDoc.Pages.Count > 0 Then
            m_PrintDialog.PrintDocument(m_FixedDoc.DocumentPaginator, m_JobName)
        End If
        ' Clearing the document and orientation forces the next added page to call Initialize and
        ' start a new document.
        m_FixedDoc = Nothing
        m_PageOrientation = System.Printing.PageOrientation.Unknown
    End Sub

    Public Function Print(ByVal Prj As Project, ByVal FileGroups() As String) As Integer
        Dim DrawingPath As String = Prj.DrawingPath
        m_JobName = Prj.Name
        ' Without a drawing path nothing is added or printed.
        If DrawingPath Is Nothing Then Exit Function
        PrinterResolution = 1.5

        For Each FileGroup As String In FileGroups
            ' Reset for each group, so a Table page becomes a cable list only after a PdfPage
            ' earlier in the same group; before that it prints as an ordinary page.
            Dim pAfterPdfPage As Boolean = False
            m_FileGroup = FileGroup
            Dim pEnum As Teldatra.CadLib.PageEnumerator = Prj.DrawingSource.GetPageEnumerator(m_FileGroup)
            m_PageCount = pEnum.GetLastNumber
            pEnum.MoveFirst()
            While Not pEnum.Current Is Nothing
                Try
                    Dim Page As WSPage = pEnum.GetCurrentPage
                    m_Page = Page.Id.GetPageId
                    If Page.Type = WSPage.PageType.PdfPage Then pAfterPdfPage = True
                    If pAfterPdfPage AndAlso Page.Type = WSPage.PageType.Table Then
                        ' Each generator returns a list of pages, and every one is added in order.
                        ListGenerator.CreateCableList(Prj, pEnum.Current, m_Page, m_PageCount).ForEach(Sub(x) AddPage(x))
                    ElseIf Page.Type = WSPage.PageType.ComponentList Then
                        ListGenerator.CreateIdList(Prj, pEnum.Current, m_Page, m_PageCount).ForEach(Sub(x) AddPage(x))
                    ElseIf Page.Type = WSPage.PageType.AssisTags Then
                        ListGenerator.CreateContentList(Prj, pEnum.Current, m_Page, m_PageCount).ForEach(Sub(x) AddPage(x))
                    Else
                        Page.SetNumberedVariable(Teldatra.CadLib.WSPage.TextParameters.PageId, m_Page)
                        Page.SetNumberedVariable(Teldatra.CadLib.WSPage.TextParameters.LastPage, m_PageCount)
                        AddPage(Page)
                    End If
                Catch ex As Exception
                    ' The message is shown on the UI thread; Exit While abandons only this group,
                    ' and the next group and the final print still run.
                    Application.Current.Dispatcher.Invoke(New Action(Sub() ErrorMsg.Show(ex, "Beim Drucken ist ein Fehler aufgetreten.")))
                    Exit While
                End Try
                ' The loop also stops when Current becomes Nothing, so either condition ends the
                ' group.
                If Not pEnum.MoveNext Then
                    Exit While
                End If
            End While
        Next
        ' Prints whatever is still pending after all groups; earlier documents may already have
        ' been printed on orientation changes.
        Print()
    End Function

    Public Function Print(ByVal Prj As Project, ByVal List As IEnumerable(Of PageFile)) As Integer
        If List Is Nothing OrElse List.Count = 0 Then Exit Function
        Dim DrawingPath As String = Prj.DrawingPath
        m_JobName = Prj.Name
        If DrawingPath Is Nothing Then Exit Function
        PrinterResolution = 1.5

        Dim pAfterPdfPage As Boolean = False
        ' The group and last page number come from the first file's lowercased name, so every
        ' listed file is numbered against that group's last page.
        m_FileGroup = IO.Path.GetFileNameWithoutExtension(List(0).Path).ToLower
        Dim pSource As Teldatra.CadLib.FileSystemSource(Of IPLCDatabase) = Prj.DrawingSource
        Dim pEnum As Teldatra.CadLib.PageEnumerator = pSource.GetPageEnumerator(m_FileGroup)
        m_PageCount = pEnum.GetLastNumber

        For Each File As PageFile In List
            Try
                ' Files that no longer exist are skipped without a message.
                If pSource.FileExists(File.Path) Then
                    Dim Page As WSPage = pSource.Load(File.Path, False)
                    m_Page = Page.Id.GetPageId
                    If Page.Type = WSPage.PageType.PdfPage Then pAfterPdfPage = True
                    If pAfterPdfPage AndAlso Page.Type = WSPage.PageType.Table Then
                        ListGenerator.CreateCableList(Prj, File.Path, m_Page, m_PageCount).ForEach(Sub(x) AddPage(x))
                    ElseIf Page.Type = WSPage.PageType.ComponentList Then
                        ListGenerator.CreateIdList(Prj, File.Path, m_Page, m_PageCount).ForEach(Sub(x) AddPage(x))
                    ElseIf Page.Type = WSPage.PageType.AssisTags Then
                        ListGenerator.CreateContentList(Prj, File.Path, m_Page, m_PageCount).ForEach(Sub(x) AddPage(x))
                    Else
                        Page.SetNumberedVariable(Teldatra.CadLib.WSPage.TextParameters.PageId, m_Page)
                        Page.SetNumberedVariable(Teldatra.CadLib.WSPage.TextParameters.LastPage, m_PageCount)
                        AddPage(Page)
                    End If
                End If
            Catch ex As Exception
                Application.Current.Dispatcher.Invoke(New Action(Sub() ErrorMsg.Show(ex, "Beim Drucken ist ein Fehler aufgetreten.")))
                ' An error stops the whole list, but pages added before it are still printed
                ' below.
                Exit For
            End Try
        Next
        Print()

    End Function

    ''' <summary>
    ''' Prints one page as its own job, on the calling thread. It does not use the shared document
    ''' or the chosen printer queue.
    ''' </summary>
    Public Sub Print(ByVal Page As WSPage, Optional ByVal ViewBox As Rect = Nothing)
        PrinterResolution = 1.5

        Dim pCanvas As New Canvas
        ' RenderBlack and cCoordFactor are shared settings; the Finally block restores them even
        ' if Render throws.
        RenderBlack = True
        Dim pFactor As Double = cCoordFactor
        cCoordFactor = 1.0
        Try
            For Each rItem As FrameworkElement In Page.Render
                pCanvas.Children.Add(rItem)
            Next
        Finally
            RenderBlack = False
            cCoordFactor = pFactor
        End Try

        ' A Rect passed as Nothing is all zeros, so the default prints the whole page. For
        ' example, a page of size 420 by 297 gives a view box of 0, 0, 420, 297.
        If ViewBox = Nothing Then ViewBox = New Rect(0.0, 0.0, Page.WSPageSize.X, Page.WSPageSize.Y)

        ' The brush scales the view box of the drawing uniformly into the outer canvas, anchored
        ' top left, with the view box in page coordinates.
        Dim brush As New VisualBrush()
        brush.Stretch = Stretch.Uniform
        brush.AlignmentX = AlignmentX.Left
        brush.AlignmentY = AlignmentY.Top
        brush.ViewboxUnits = BrushMappingMode.Absolute
        brush.TileMode = TileMode.None
        brush.Viewbox = ViewBox
        brush.Visual = pCanvas

        pCanvas = New Canvas() With {.Background = brush}

        Try
            Dim printDialog As New PrintDialog()
            Dim pMediaSize As PageMediaSize = printDialog.PrintTicket.PageMediaSize
            ' A page wider than tall is printed landscape; the media size is read as portrait, so
            ' width and height are swapped. For example, a media size of 800 by 1100 gives a
            ' canvas 1067 wide and 768 high.
            If Page.WSPageSize.X > Page.WSPageSize.Y Then
                printDialog.PrintTicket.PageOrientation = System.Printing.PageOrientation.Landscape
                pCanvas.Width = pMediaSize.Height * 0.97
                pCanvas.Margin = New System.Windows.Thickness(-5, 0, 0, 0)
                pCanvas.Height = pMediaSize.Width * 0.96
            Else
                printDialog.PrintTicket.PageOrientation = System.Printing.PageOrientation.Portrait
                pCanvas.Width = pMediaSize.Width * 0.97
                pCanvas.Margin = New System.Windows.Thickness(-5, 0, 0, 0)
                pCanvas.Height = pMediaSize.Height * 0.97
            End If
            printDialog.PrintTicket.OutputColor = OutputColor.Monochrome

            Dim pPanel As New StackPanel
            pPanel.Orientation = Orientation.Horizontal
            pPanel.Children.Add(pCanvas)

            ' Prints without showing a preview.
            PrintHelper.PrintNoPreview(printDialog, PrintHelper.GetFixedDocument(pPanel, printDialog))

        Catch ex As Exception
            ErrorMsg.Show(ex, "Beim Drucken ist ein Fehler aufgetreten.")
        End Try
    End Sub

    Private Sub AddPage(ByVal Page As WSPage)
        ' Page rendering and document building must run on the UI thread that owns the visuals.
        Application.Current.Dispatcher.Invoke(New Action(Of WSPage)(AddressOf STAAddPage), Page)
    End Sub

    Private Sub STAAddPage(ByVal Page As WSPage)
        Dim pCanvas As New Canvas
        RenderBlack = True
        Dim pFactor As Double = cCoordFactor
        cCoordFactor = 1.0
        Try
            For Each rItem As FrameworkElement In Page.Render
                pCanvas.Children.Add(rItem)
            Next
        Finally
            RenderBlack = False
            cCoordFactor = pFactor
        End Try

        Dim brush As New VisualBrush()
        brush.Stretch = Stretch.Uniform
        brush.AlignmentX = AlignmentX.Left
        brush.AlignmentY = AlignmentY.Top
        brush.ViewboxUnits = BrushMappingMode.Absolute
        brush.TileMode = TileMode.None
        ' Unlike the single-page overload, the view box is always the full page.
        brush.Viewbox = New Rect(0.0, 0.0, Page.WSPageSize.X, Page.WSPageSize.Y)
        brush.Visual = pCanvas
        pCanvas = New Canvas() With {.Background = brush}
        ' A change of orientation prints the document so far as its own job. For example,
        ' portrait, portrait, landscape gives one two-page portrait job, then a landscape document
        ' continues.
        If Page.WSPageSize.X > Page.WSPageSize.Y Then
            If Not m_PageOrientation = System.Printing.PageOrientation.Landscape Then
                STAPrint()
                Initialize(System.Printing.PageOrientation.Landscape)
            End If
            ' Read after any Initialize call so the size comes from the dialog of the current
            ' document.
            Dim pMediaSize As PageMediaSize = m_PrintDialog.PrintTicket.PageMediaSize
            pCanvas.Width = pMediaSize.Height * 0.97
            pCanvas.Margin = New System.Windows.Thickness(-5, 0, 0, 0)
            pCanvas.Height = pMediaSize.Width * 0.97
        Else
            If Not m_PageOrientation = System.Printing.PageOrientation.Portrait Then
                STAPrint()
                Initialize(System.Printing.PageOrientation.Portrait)
            End If
            Dim pMediaSize As PageMediaSize = m_PrintDialog.PrintTicket.PageMediaSize
            pCanvas.Width = pMediaSize.Width * 0.97
            pCanvas.Margin = New System.Windows.Thickness(-5, 0, 0, 0)
            pCanvas.Height = pMediaSize.Height * 0.97
        End If
        Dim pPanel As New StackPanel
        pPanel.Orientation = Orientation.Horizontal
        pPanel.Children.Add(pCanvas)

        AddDocumentPage(pPanel)
    End Sub

    Private Sub AddDocumentPage(ByVal toPrint As FrameworkElement)
        ' The height is fixed before layout so Measure sizes the element to the visible height
        ' less its top margin.
        toPrint.Height = m_VisibleSize.Height - toPrint.Margin.Top

        ' Measure and Arrange lay out the element now, because it is never shown on screen before
        ' printing.
        toPrint.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        toPrint.Arrange(New Rect(New Point(0, 0), toPrint.DesiredSize))

        Dim pageContent As New PageContent()
        Dim page As New FixedPage()

        ' A PageContent takes its FixedPage only through IAddChild.
        CType(pageContent, System.Windows.Markup.IAddChild).AddChild(page)
        m_FixedDoc.Pages.Add(pageContent)
        page.Width = m_PageSize.Width
        page.Height = m_PageSize.Height

        ' Placing the element at the imageable origin keeps it inside the region the printer can
        ' mark.
        FixedPage.SetLeft(toPrint, m_Capabilities.PageImageableArea.OriginWidth)
        FixedPage.SetTop(toPrint, m_Capabilities.PageImageableArea.OriginHeight)
        ' After layout, the element is stretched to the full visible area of the page.
        toPrint.Width = m_VisibleSize.Width
        toPrint.Height = m_VisibleSize.Height

        page.Children.Add(toPrint)
    End Sub

    Public Overrides ReadOnly Property Length As Integer
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Sub RenderTo(List As System.Collections.IList)
        Throw New System.NotImplementedException
    End Sub

    Public Overrides Sub Write(writer As System.IO.BinaryWriter)
        Throw New System.NotImplementedException
    End Sub

    Public Overrides Sub WriteSubPart(writer As System.IO.BinaryWriter)
        Throw New System.NotImplementedException
    End Sub

End Class
