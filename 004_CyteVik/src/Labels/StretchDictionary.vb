' Turns a space-separated configuration string into a collection of divisor and value pairs, and
' returns the value of the largest divisor that evenly divides a given width.
Imports System.Collections.ObjectModel

Namespace Labels
''' <summary>
''' Kapselt alle Divisoren und Breiten zur effizienteren Informationsbereitstellung
''' </summary>
''' <remarks></remarks>
Public Class StretchDictionary
	Inherits ObservableCollection(Of StretchItem)


    Public Shared Function Create(configString As String) As StretchDictionary
        Dim dic As New StretchDictionary

        ' An entry is either "value" or "divisor#value"; entries with more than one '#' are
        ' skipped. Unparseable or zero numbers become 1. For example, "2#0.5 1.2" yields the items
        ' (2, 0.5) and (1, 1.2).
        For Each xitem In configString.Split(" "c)
            Dim parts = xitem.Split("#"c)

            Select Case parts.Count
                Case 1
                    Dim value As Double
                    Double.TryParse(parts(0), value)
                    If value = 0 Then value = 1
                    ' A lone value gets divisor 1, which matches every width.
                    dic.Add(New StretchItem(1, value))
                Case 2

                    Dim divisor As Integer
                    Integer.TryParse(parts(0), divisor)
                    If divisor = 0 Then divisor = 1
                    Dim value As Double
                    Double.TryParse(parts(1), value)
                    If value = 0 Then value = 1
                    dic.Add(New StretchItem(divisor, value))
            End Select

        Next

        Return dic
    End Function

    ''' <summary>
    ''' The private constructor forces instances to be built through Create.
    ''' </summary>
    Private Sub New()

    End Sub

	''' <summary>
	''' Items are checked in descending divisor order. With items (2, 0.5) and (1, 1.2), width 6
	''' gives 0.5 and width 5 gives 1.2. If no divisor matches, the result is 1.0; among equal
	''' divisors, the first one added wins.
	''' </summary>
	Public Function Value(width As Integer) As Double
		For Each item As StretchItem In Me.OrderBy(Function(x) -x.Divisor)
            If width Mod item.Divisor = 0 Then
                Return item.Value
            End If
        Next

        Return 1.0
	End Function

End Class
End Namespace
