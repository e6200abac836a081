' Dialog that builds a project folder name from a number, project name and optional description,
' then creates that folder under the Drawings directory. ShowDialog seeds the number, each edit
' rebuilds the name, and OK creates the folder and first drawing, returning success as the dialog
' result.
Option Explicit On
Imports Teldatra.CadLib.WSPage

Public Class ProjectCreator

    Private m_RootDir As New IO.DirectoryInfo(Config.ApplicationPath & "\..\Drawings")

    Shadows Function ShowDialog(ProjectId As Integer) As Boolean
        txtNumber.Text = ProjectId.ToString
        txtNumber.Focus()
        txtNumber.CaretIndex = txtNumber.Text.Length
        Return MyBase.ShowDialog
    End Function

    Private Sub txtNumber_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNumber.TextChanged, txtProject.TextChanged, txtDescription.TextChanged
        If IsNumeric(txtNumber.Text) AndAlso (Not String.IsNullOrEmpty(txtProject.Text)) Then
            If (String.IsNullOrEmpty(txtDescription.Text)) Then
                txtResult.Text = txtNumber.Text & " - " & FileIO.CleanFileName(txtProject.Text)
            Else
                txtResult.Text = txtNumber.Text & " - " & FileIO.CleanFileName(txtProject.Text) & " - " & FileIO.CleanFileName(txtDescription.Text)
            End If
            ' OK stays disabled if the Drawings root is missing or this folder already exists.
            btnOK.IsEnabled = m_RootDir.Exists AndAlso Not IO.Directory.Exists(IO.Path.Combine(m_RootDir.FullName, txtResult.Text))
        Else
            txtResult.Text = ""
            btnOK.IsEnabled = False
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Not String.IsNullOrEmpty(txtResult.Text) Then
            DialogResult = CreateProject(IO.Path.Combine(m_RootDir.FullName, txtResult.Text))
            Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Function CreateProject(DestPath As String) As Boolean
        Try
            IO.Directory.CreateDirectory(DestPath)
            ' Takes the default file name up to its first dot and adds ".0001", so "Template.dwg"
            ' gives "Template.0001".
            CreateNew.Save(IO.Path.Combine(DestPath, Config.CadDefaultFile.Split("."c).First & ".0001"))
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class
