Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Markup extension of Selectorbase.xaml. With a number it gives that number, but never more than
''' the primary work area's height allows, e.g. {local:ScreenFitValue 300} is 300 on any screen
''' taller than 300. With ItemValue it gives the resource of that key, found like a StaticResource.
''' </summary>
<MarkupExtensionReturnType(GetType(Object))>
Public Class ScreenFitValue
    Inherits MarkupExtension

    Public Sub New()
    End Sub

    Public Sub New(Value As Double)
        Me.Value = Value
    End Sub

    <ConstructorArgument("Value")> Public Property Value As Double

    ''' <summary>
    ''' Resource key; when set, Value is not used.
    ''' </summary>
    Public Property ItemValue As Object

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        If ItemValue IsNot Nothing Then Return New StaticResourceExtension(ItemValue).ProvideValue(serviceProvider)
        Return Math.Min(Value, SystemParameters.WorkArea.Height)
    End Function

End Class
