' Turns an enum member's name or number text into a value of the binding's target enum type, and
' passes values back unchanged.
Imports System.Windows.Data

Public Class EnumConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Nothing or empty text yields the Integer 0 rather than a member of targetType; unknown
        ' names make Enum.Parse throw.
        If value Is Nothing Then Return 0

        Dim Str As String = value.ToString

        If Str.Length = 0 Then Return 0

        Return [Enum].Parse(targetType, Str)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then Return Nothing
        Return value
    End Function

End Class
