' Dialog for editing a list of splits held in the window's "col" resource, which is filled from
' the database when the window loads. Each split row has Add and Remove buttons whose DataContext
' is the Split being edited. OK and Cancel only set DialogResult, so the caller reads Col
' afterwards.
Imports System.Windows
Imports System.Windows.Controls

Public Class frmSplit
    Public Col As SplitCollection

    Private Sub frmSplit_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Col = DirectCast(FindResource("col"), SplitCollection)

        Try
            SQL.DB.FillSplitList(Col)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub Add_Click(sender As Object, e As RoutedEventArgs)
        If (TypeOf (sender) Is Button) AndAlso (TypeOf (DirectCast(sender, Button).DataContext) Is Split) Then
            Dim sp As Split = DirectCast(DirectCast(sender, Button).DataContext, Split)
            ' The new split starts at the clicked split's old Lower, the clicked split moves up by
            ' one, and the new Lower is then reset to follow the preceding split. Example:
            ' previous Higher 4, clicked Lower 7 gives new Lower 5 and clicked Lower 8.
            Dim nsp As Split = New Split(Col, sp.Lower)
            Dim ndx As Integer = Col.IndexOf(sp)
            Col.Insert(ndx, nsp)
            sp.Lower += 1
            If ndx > 0 Then
                nsp.Lower = Col(ndx - 1).Higher + 1
            Else
                nsp.Lower = 1
            End If
        End If
    End Sub

    Private Sub Remove_Click(sender As Object, e As RoutedEventArgs)
        If (TypeOf (sender) Is Button) AndAlso (TypeOf (DirectCast(sender, Button).DataContext) Is Split) Then
            Dim sp As Split = DirectCast(DirectCast(sender, Button).DataContext, Split)
            ' Keeps at least one split in the list.
            If Col.Count > 1 Then
                Col.Remove(sp)
            End If
        End If
    End Sub

End Class
