' Passes a Double font size through unchanged and substitutes 0.1 for anything else, including
' Nothing, so the target still gets a positive size. ConvertBack throws, so bindings must be
' one-way.
Imports System.Windows.Data

Public Class FontSizeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Double Then
            Return value
        Else
            Return 0.1
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
