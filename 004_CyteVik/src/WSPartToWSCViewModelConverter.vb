' Builds a viewer model that holds only the bound part. The model uses the system background
' colour and the converter's ShowInvisible setting; any non-part value gives Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports Teldatra.CadLib

''' <summary>
''' Convert WSPart to WSCViewModel
''' </summary>
Public Class WSPartToWSCViewModelConverter
    Implements IValueConverter

    Public Property ShowInvisible As Boolean = False

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf value Is WSPart Then
            Dim res = New WSCViewModel() With {.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background), .ShowInvisible = ShowInvisible}
            ' Unlike the by-parent converter, this loads the part itself and sets no viewport,
            ' selection or name.
            res.Load(CType(value, WSPart))
            Return res
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Only one-way conversion is supported, so ConvertBack always throws NotImplementedException.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
