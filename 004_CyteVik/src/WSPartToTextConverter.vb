' Reads any named text parameter of a bound part, taking the parameter name from the binding's
' ConverterParameter string. A value that is not a part, or a name that cannot be parsed, gives
' Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports Teldatra.CadLib

''' <summary>
''' Convert wspart to wstext
''' </summary>
Public Class WSPartToTextConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim p As WSDataObject.TextParameters
        ' The string must parse as a WSDataObject.TextParameters member name or number. This
        ' TryParse overload is case-sensitive, so a name in the wrong case fails and Nothing is
        ' returned.
        If TypeOf value Is WSPart AndAlso
            TypeOf parameter Is String AndAlso
            [Enum].TryParse(parameter, p) Then

            Dim t = CType(value, WSPart).GetTextParameter(p)
            ' A missing or non-WSText parameter also yields Nothing.
            If TypeOf t Is WSText Then
                Return t.Value
            End If
        End If

        Return Nothing

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
