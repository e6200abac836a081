' Turns a page stored as a byte array into a list for binding. The bytes are wrapped in a memory
' stream, opened as a WSPage, and the page's WSPart children are copied into a new list.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data
Imports Teldatra.CadLib

''' <summary>
''' Convert the byte array into list of WSParts
''' </summary>
Public Class ByteArrayToWSPartListConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Only a Byte() value is handled, since TypeName compares the runtime type name as a
        ' string. Any other value, including Nothing, skips to the final Return Nothing.
        If (TypeName(value) = "Byte()") Then

            Dim buff = CType(value, Byte())

            Dim ms = New MemoryStream(buff)
            Dim page = WSPage.Open(ms)
            ms.Close()

            Dim parts = page.Children.OfType(Of WSPart)

            If (parts.Any) Then
                Dim lst = New List(Of WSPart)
                For Each part In parts
                    lst.Add(part)
                Next
                Return lst
            Else
                ' When the page has no WSPart children, a one-item list holding the page itself is
                ' returned, so the item type of the result depends on the page content.
                Return New List(Of WSPage) From {page}
            End If

        End If

        Return Nothing

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
