' Test window that fills an items control with the pages of a project on load and prints that
' control on a mouse click.
Imports System.Windows
Imports System.Windows.Controls

Public Class frmTest

    Private Sub frmTest_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Me.icObj.ItemsSource = New colWorkPage(New Project(53676))

    End Sub

    Private Sub frmTest_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown

        Dim Printer As New PrintDialog

        ' ShowDialog returns a nullable Boolean, and only True prints.
        If Printer.ShowDialog Then

            Printer.PrintVisual(Me.icObj, "Test")
        End If

    End Sub
End Class
