''' <summary>
''' Shows an exception to the user: its message, and the message of the exception that caused it.
''' </summary>
Public Class ErrorMsg

    Public Shared Sub Show(ex As Exception, Title As String)
        Dim Text As String = ex.Message
        If ex.InnerException IsNot Nothing Then Text &= vbCrLf & vbCrLf & ex.InnerException.Message
        MsgBox(Text, MsgBoxStyle.Critical, Title)
    End Sub

End Class
