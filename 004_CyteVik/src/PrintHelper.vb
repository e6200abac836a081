Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

''' <summary>
''' Prints a visual as a one-page fixed document on the printer chosen in a PrintDialog.
''' </summary>
Public Class PrintHelper

    ''' <summary>
    ''' One page of the printer's printable size holding Content.
    ''' </summary>
    Public Shared Function GetFixedDocument(Content As FrameworkElement, Dialog As PrintDialog) As FixedDocument
        Dim Size As New Size(Dialog.PrintableAreaWidth, Dialog.PrintableAreaHeight)
        Dim Page As New FixedPage With {.Width = Size.Width, .Height = Size.Height}
        Page.Children.Add(Content)
        Page.Measure(Size)
        Page.Arrange(New Rect(Size))
        Page.UpdateLayout()
        Dim PageContent As New PageContent
        CType(PageContent, Markup.IAddChild).AddChild(Page)
        Dim Document As New FixedDocument
        Document.DocumentPaginator.PageSize = Size
        Document.Pages.Add(PageContent)
        Return Document
    End Function

    ''' <summary>
    ''' Prints at once, without a preview.
    ''' </summary>
    Public Shared Sub PrintNoPreview(Dialog As PrintDialog, Document As FixedDocument)
        Dialog.PrintDocument(Document.DocumentPaginator, "Etiketten")
    End Sub

End Class
