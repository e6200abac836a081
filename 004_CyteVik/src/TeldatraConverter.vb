Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

' The converters that Selectorbase.xaml declares from the namespaces Teldatra.Converter and
' Teldatra.WinUI.Converter (the xaml names no assembly, so they live in this one).

Namespace Global.Teldatra.Converter

    ''' <summary>
    ''' True gives Visible, anything else Collapsed; back, Visible gives True.
    ''' </summary>
    Public Class BoolToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
        End Function
    End Class

    ''' <summary>
    ''' The inverse: True gives Collapsed, anything else Visible.
    ''' </summary>
    Public Class InvBoolToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Collapsed, Visibility.Visible)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Not (TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible)
        End Function
    End Class

    ''' <summary>
    ''' True gives Visible, anything else Hidden, so the element keeps its place in the layout.
    ''' </summary>
    Public Class BoolVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Hidden)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
        End Function
    End Class

    ''' <summary>
    ''' Multi-binding converter: the first bound value that is set and not Nothing wins, in the
    ''' order of the bindings.
    ''' </summary>
    Public Class PriorityConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            For Each v In values
                If v IsNot Nothing AndAlso v IsNot DependencyProperty.UnsetValue Then Return v
            Next
            Return DependencyProperty.UnsetValue
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

End Namespace

Namespace Global.Teldatra.WinUI.Converter

    ''' <summary>
    ''' Any value as text; a ConverterParameter is used as the format, e.g. "{0:0.00}".
    ''' </summary>
    Public Class StringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then Return String.Empty
            If parameter IsNot Nothing Then Return String.Format(culture, CStr(parameter), value)
            Return System.Convert.ToString(value, culture)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return System.Convert.ChangeType(value, targetType, culture)
        End Function
    End Class

End Namespace
