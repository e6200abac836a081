' Lets a Boolean target stand for one enum member named in ConverterParameter. Convert reports
' whether the bound value's text equals the parameter ignoring case, and ConvertBack maps True to
' that member.
Imports System.Windows.Data
Imports System

Public Class EnumMatchToBooleanConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing Then
            Return False
        End If
        Dim checkValue As String = value.ToString()
        Dim targetValue As String = parameter.ToString()
        Return checkValue.Equals(targetValue, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing OrElse parameter Is Nothing Then
            Return False
        End If
        Dim useValue As Boolean = CBool(value)
        Dim targetValue As String = parameter.ToString()
        If useValue Then
                ' Parsing is case-sensitive here, unlike the comparison in Convert; False yields
                ' Nothing rather than a member.
                Return [Enum].Parse(targetType, targetValue)
            Else
                Return Nothing
            End If
    End Function
End Class
