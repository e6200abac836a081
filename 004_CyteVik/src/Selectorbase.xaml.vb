' Base dialog window in which Cancel sets DialogResult to False and closes, while OK only marks
' the click handled, leaving acceptance to an override such as the one in Selector.
Imports System.Windows
Public Class SelectorBase
    Inherits WindowBase

    Public Enum UserInputOptions
        None = 0
        ''' <summary>
        ''' Bit flag that Selector tests with And, so it can be combined with other values.
        ''' </summary>
        WindowTopMost = 128
    End Enum

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(MyOwner As Window)
        Me.New()
        Owner = MyOwner
    End Sub

    Protected Overridable Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        e.Handled = True
    End Sub

    Protected Overridable Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        e.Handled = True
        DialogResult = False
        Close()
    End Sub

    Private Sub SelectorBase_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    End Sub

End Class
