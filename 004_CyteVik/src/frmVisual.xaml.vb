' Window that draws a visual from a name-to-value dictionary and a data reader at construction and
' prints it on request.
Imports System.Windows

Public Class frmVisual
    Public Sub New(Col As Dictionary(Of String, Double), RS As IDataReader)
        InitializeComponent()
        DrawVisual.Generate(Col, RS)
    End Sub

    Private Sub frmVisual_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        DrawVisual.Print()
    End Sub
End Class
