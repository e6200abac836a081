''' <summary>
''' Pairs a byte font size with its display text, and keeps one shared list of seven sizes from 3 to
''' 21 in steps of 3, which the shared constructor builds before first use.
''' </summary>
Public Class FontSizeValuePair
    Public Property Key As Byte
    Public Property Value As String

    Private Shared m_FontSizes As List(Of FontSizeValuePair)

    ''' <summary>
    ''' Shows the key's digits, so Key 12 gives "12", the same as Value for each preset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Key.ToString()
    End Function

    ''' <summary>
    ''' Hands out the single shared list, so any change a caller makes is seen everywhere.
    ''' </summary>
    Public Shared ReadOnly Property FontSizes As List(Of FontSizeValuePair)
        Get
            Return m_FontSizes
        End Get
    End Property

    Shared Sub New()
        m_FontSizes = New List(Of FontSizeValuePair)
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 3, .Value = "3"})
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 6, .Value = "6"})
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 9, .Value = "9"})
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 12, .Value = "12"})
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 15, .Value = "15"})
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 18, .Value = "18"})
        m_FontSizes.Add(New FontSizeValuePair() With {.Key = 21, .Value = "21"})
    End Sub
End Class
