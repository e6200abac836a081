' Gives the article text of a bound part for display. Any value that is not a WSPart, or a part
' whose article parameter is not a WSText, converts to Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports Teldatra.CadLib

''' <summary>
''' Convert WSPart to Part.Article
''' </summary>
Public Class WSPartToArticleConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf value Is WSPart Then
            Dim t = CType(value, WSPart).GetTextParameter(WSText.TextParameters.ART)
            ' The TypeOf test also rules out Nothing, so Value is read only from an actual WSText.
            If TypeOf t Is WSText Then
                Return t.Value
            End If
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Only one-way conversion is supported, so a binding that writes back raises
    ''' NotImplementedException.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
