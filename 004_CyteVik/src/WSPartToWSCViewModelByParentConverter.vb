' Builds a viewer model for the whole page that contains a part, then narrows the view to that
' part and selects it. ShowInvisible is copied into each new model when Convert runs, so changing
' it later affects only later conversions.
Imports System.Globalization
Imports System.Windows.Data
Imports Teldatra.CadLib

''' <summary>
''' Convert WSPart to WSCViewModel
''' </summary>
Public Class WSPartToWSCViewModelByParentConverter
    Implements IValueConverter

    Public Property ShowInvisible As Boolean = False

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf value Is WSPart Then
            Dim obj = CType(value, WSPart)
            ' The part's Parent must be a WSPage, because CType throws for any other non-Nothing
            ' parent.
            Dim page = CType(obj.Parent, WSPage)
            Dim res = New WSCViewModel() With {.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background), .ShowInvisible = ShowInvisible}
            ' The page is loaded first, then the viewport is set to the part with the value 100
            ' and the part is selected. The model takes the page's name.
            res.Load(page)
            res.SetViewPort(obj, 100)
            res.SetSelection({obj})
            res.Name = page.Name
            Return res
        End If

        Return Nothing

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
