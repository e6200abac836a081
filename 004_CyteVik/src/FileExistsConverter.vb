Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' Convert a boolean value to a Check or Uncheck image.
''' </summary>
''' <remarks>Boolean to Checked or Unchecked image converter. </remarks>
Public Class FileExistsConverter
    Implements IValueConverter

	''' <summary>
	''' Convert a boolean value to a check/uncheck image.
	''' </summary>
	''' <param name="value">A boolean value</param>
	''' <param name="targetType">The image of the check or empty file</param>
	''' <param name="parameter">N/A</param>
	''' <param name="culture">N/A</param>
	''' <returns>The image to show</returns>
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert

        ' A value that is Nothing or not a Boolean falls through to the unchecked image, so an
        ' unset or mistyped binding shows unchecked instead of failing.
        If value IsNot Nothing AndAlso TypeOf value Is Boolean Then
            If CBool(value) Then
				' Every call builds a new BitmapImage from the relative path; no image is cached
				' or shared between calls.
				Return New BitmapImage(New Uri("../Pictures/checked.png", UriKind.Relative))
			Else
				Return New BitmapImage(New Uri("../Pictures/unchecked.png", UriKind.Relative))
			End If
        End If

		Return New BitmapImage(New Uri("../Pictures/unchecked.png", UriKind.Relative))
	End Function

	''' <summary>
	''' N/A
	''' </summary>
	''' <param name="value">N/A</param>
	''' <param name="targetType">N/A</param>
	''' <param name="parameter">N/A</param>
	''' <param name="culture">N/A</param>
	''' <returns>N/A</returns>
	''' <exception cref="NotImplementedException">N/A</exception>
	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

        ' The converter is one-way only: a TwoWay binding that pushes a value back throws here.
        Throw New NotImplementedException()
    End Function
End Class
