' Lets any thread append text to a WPF TextBox by queuing the change on the box's own dispatcher
' with BeginInvoke, so the caller returns without waiting; the queued workers append the text and
' scroll to the end.
Imports System.Windows.Controls

Public Module TextBoxExtension
    <System.Runtime.CompilerServices.Extension> _
    Public Sub Write(Box As TextBox, Text As String)
        If Box IsNot Nothing AndAlso Text IsNot Nothing Then Box.Dispatcher.BeginInvoke(New Action(Of TextBox, String)(AddressOf WriteAsync), Box, Text)
    End Sub

    <System.Runtime.CompilerServices.Extension> _
    Public Sub WriteLine(Box As TextBox, Text As String)
        ' Unlike Write, an empty string is ignored here; the overload without text adds a bare
        ' line break.
        If Box IsNot Nothing AndAlso Not String.IsNullOrEmpty(Text) Then Box.Dispatcher.BeginInvoke(New Action(Of TextBox, String)(AddressOf WriteLineAsync), Box, Text)
    End Sub

    <System.Runtime.CompilerServices.Extension> _
    Public Sub WriteLine(Box As TextBox)
        If Box IsNot Nothing Then Box.Dispatcher.BeginInvoke(New Action(Of TextBox)(AddressOf WriteLineAsync), Box)
    End Sub

    Public Sub WriteAsync(Box As TextBox, Text As String)
        Box.Text += Text
        Box.ScrollToEnd()
    End Sub

    Public Sub WriteLineAsync(Box As TextBox, Text As String)
        Box.Text += Text & vbCrLf
        Box.ScrollToEnd()
    End Sub

    Public Sub WriteLineAsync(Box As TextBox)
        Box.Text += vbCrLf
        Box.ScrollToEnd()
    End Sub


End Module
