' Extension methods that append text to a TextBox and do nothing when the box is Nothing.
Imports System.Windows.Controls
Public Module TextBoxExtension
    <Runtime.CompilerServices.Extension()>
    Public Sub Write(Box As TextBox, Text As String)
        If Box IsNot Nothing Then
            Box.Text += Text
        End If
    End Sub
    <Runtime.CompilerServices.Extension()>
    Public Sub WriteLine(Box As TextBox, Text As String)
        If Box IsNot Nothing Then
            ' The trailing vbCrLf makes the next Write or WriteLine start on a new line.
            Box.Text += Text + vbCrLf
        End If
    End Sub
End Module
