' Combines the two values of a multi-binding, a part and its project, into a SiblingsCreator. It
' is built only when both values have the expected types and the part's Id text is not empty;
' otherwise the target receives Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports Teldatra.CadLib

''' <summary>
''' Convert WSParts siblings
''' </summary>
Public Class WSPartToSiblingsConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' The values array needs at least two entries: index 0 is the part and index 1 is the
        ' project. With fewer entries, indexing throws instead of returning Nothing.
        If Not (TypeOf values(0) Is WSPart) Then Return Nothing
        If Not (TypeOf values(1) Is Project) Then Return Nothing

        Dim part = CType(values(0), WSPart)
        Dim prj = CType(values(1), Project)
        Dim IdValue = part.Id.Value

        ' A part with an empty Id gets no siblings object.
        If (IdValue <> String.Empty) Then
            Return New SiblingsCreator(prj, part)
        Else
            Return Nothing
        End If

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function


End Class
