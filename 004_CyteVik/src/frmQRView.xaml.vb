' Window showing a QR code for a fixed default value or for a caller-supplied string, closed by
' its quit button.
Imports System.Windows

Public Class frmQRView

    Public Sub New()
        InitializeComponent()

        Me.imgQR.Source = QRExtension.GetQRImage("cad://company.example/?Id=35005")
    End Sub

    Public Sub New(Value As String)
        InitializeComponent()

        Me.imgQR.Source = QRExtension.GetQRImage(Value)
    End Sub

    Private Sub btnQuit_Click(sender As Object, e As RoutedEventArgs) Handles btnQuit.Click
        Me.Close()
    End Sub
End Class
