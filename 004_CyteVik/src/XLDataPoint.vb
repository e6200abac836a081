''' <summary>
''' Holds a data point's name, symbol and text. When it is built with an adapter, reading Text first
''' applies the adapter's replacement list to the stored text. Then, for each start-text entry whose
''' trigger occurs, it removes that trigger and puts the entry's text in front. The stored value
''' itself never changes, and without an adapter it is returned as stored.
''' </summary>
Public Class XLDataPoint
    Public Property [DataPoint] As String
    Public Property Symbol As String

    Private m_Adapter As BaseAdapter

    Public Property Text As String
        Get
            If m_Adapter IsNot Nothing Then
                Return ProcessText(m_Text)
            Else
                Return m_Text
            End If
        End Get
        Set(strValue As String)
            m_Text = strValue
        End Set
    End Property
    Private m_Text As String

    Public Sub New(adapter As BaseAdapter)
        m_Adapter = adapter
    End Sub

    Private Function ProcessText(strText As String) As String

        ' doing replacement
        For Each rt As ReplaceText In m_Adapter.ReplaceTextList
            strText = strText.Replace(rt.Trigger, rt.Text)

        Next

        ' check start with condition
        For Each rt As ReplaceText In m_Adapter.StartTextList
            If strText.Contains(rt.Trigger) Then
                strText = rt.Text & strText.Replace(rt.Trigger, "")
            End If
        Next

        Return strText

    End Function

End Class
