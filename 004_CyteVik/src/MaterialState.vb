''' <summary>
''' Bits of Components.State, the kind of a material row. A row passes a filter when its State is
''' nonzero and has no bit outside the filter.
''' </summary>
Public Class MaterialState
    ''' <summary>Terminals of a terminal strip.</summary>
    Public Const Filter_Terminal As Integer = 4
    ''' <summary>Wire ends at a terminal; their Name holds the wire size, e.g. "2,5mm".</summary>
    Public Const Filter_Pin As Integer = 8
End Class
