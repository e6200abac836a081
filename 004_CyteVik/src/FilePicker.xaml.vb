' Provides a WPF picker control for one file or folder path, exposed through the Path, Header,
' IsDirectory and Exists dependency properties. Exists is recomputed whenever Path changes, either
' through the Path setter or after the bound text box pushes its value to the source. The select
' button opens a folder browser or a file dialog depending on IsDirectory and writes the chosen
' path back through Path.
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports Microsoft.Win32

Public Class FilePicker

	Public Shared ReadOnly PathProperty As DependencyProperty = _
		DependencyProperty.Register("Path", GetType(String), GetType(FilePicker))

	Public Shared ReadOnly HeaderProperty As DependencyProperty = _
		DependencyProperty.Register("Header", GetType(String), GetType(FilePicker))

    Public Shared ReadOnly IsDirectoryProperty As DependencyProperty = _
        DependencyProperty.Register("IsDirectory", GetType(Boolean), GetType(FilePicker))

    Public Shared ReadOnly ExistsProperty As DependencyProperty = _
        DependencyProperty.Register("Exists", GetType(Boolean), GetType(FilePicker))

    Public Sub New()
        InitializeComponent()
    End Sub

	Public Property Path As String
		Get
			Return CType(Me.GetValue(PathProperty), String)
		End Get
		Set(value As String)
			Me.SetValue(PathProperty, value)
            ' IsDirectory decides which existence check runs, so it must be set before Path;
            ' otherwise a folder path is checked with File.Exists and reports False.
            If IsDirectory Then
                Exists = Directory.Exists(value)
            Else
                Exists = File.Exists(value)
            End If
        End Set
	End Property

	Public Property Header As String
		Get
			Return CType(Me.GetValue(HeaderProperty), String)
		End Get
		Set(value As String)
			Me.SetValue(HeaderProperty, value)
		End Set
	End Property

    Public Property IsDirectory As Boolean
        Get
            Return CType(Me.GetValue(IsDirectoryProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsDirectoryProperty, value)
        End Set
    End Property

    Public Property Exists As Boolean
        Get
            Return CType(Me.GetValue(ExistsProperty), Boolean)
        End Get
        Private Set(value As Boolean)
            Me.SetValue(ExistsProperty, value)
        End Set
    End Property

    Private Sub btnSelect_Click(sender As Object, e As Windows.RoutedEventArgs) _
        Handles btnSelect.Click

        If IsDirectory Then
            Dim dlg = New Forms.FolderBrowserDialog()
            dlg.SelectedPath = Path
            Dim result = dlg.ShowDialog()
            If result = Forms.DialogResult.OK Then
                Path = dlg.SelectedPath
            End If
        Else
            Dim _dlg = New OpenFileDialog
            ' The file dialog is preset only when the current path names an existing file, split
            ' into its folder and file name; if that split throws, the whole path goes into
            ' FileName instead.
            If IO.File.Exists(Path) Then
                Try
                    _dlg.InitialDirectory = System.IO.Path.GetDirectoryName(Path)
                    _dlg.FileName = System.IO.Path.GetFileName(Path)
                Catch ex As Exception
                    _dlg.FileName = Path
                End Try
            End If
            ' ShowDialog returns a nullable Boolean, so comparing with True treats both Cancel and
            ' Nothing as no selection.
            If _dlg.ShowDialog = True Then
                Path = _dlg.FileName
            End If
        End If
    End Sub

    Private Sub TextBox_SourceUpdated(ByVal sender As Object, _
       ByVal e As DataTransferEventArgs)

        ' Bindings write PathProperty directly and skip the Path setter, so Exists is recomputed
        ' here after text box input updates the source.
        If IsDirectory Then
            Exists = Directory.Exists(Path)
        Else
            Exists = File.Exists(Path)
        End If
    End Sub
End Class
