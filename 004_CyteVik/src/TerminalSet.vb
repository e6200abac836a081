Partial Public Class TerminalViewModel

    ''' <summary>
    ''' Widths in mm of one terminal type: one entry per wire size ("2,5"), "" for any other size
    ''' and "Block" for an end block of a strip.
    ''' </summary>
    Public Class TerminalSet
        Inherits Dictionary(Of String, Double)
    End Class

End Class
