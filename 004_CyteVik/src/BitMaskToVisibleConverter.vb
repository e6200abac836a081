' Shows an element when a numeric value shares any set bit with the mask given as
' ConverterParameter, and hides it otherwise while keeping its layout space.
Imports System.Windows.Data

Public Class BitMaskToVisibleConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If IsNumeric(value) Then
            If TypeOf parameter Is Integer Or TypeOf parameter Is Long Then
                ' Either parameter form is parsed from its text. Value 6 with mask 4 gives 4, so
                ' Visible; with mask 1 it gives 0, so Hidden.
                Return If((CLng(value) And Int64.Parse(CStr(parameter))) <> 0, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            ElseIf TypeOf parameter Is String Then
                Return If((CLng(value) And Int64.Parse(CStr(parameter))) <> 0, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            End If
        End If
        ' Non-numeric values and any other parameter type, including none, land here.
        Return Windows.Visibility.Hidden
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
