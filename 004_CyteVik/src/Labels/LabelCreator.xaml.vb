' Code-behind for a WPF window that builds DXF labels through a LabelViewModel, which serves as
' the DataContext. The preview regenerates on a preview click, a tree source update, a tree
' selection change, or an outside Update call. OK saves to the view model's output path and opens
' it only for a positive result. Any exception shows an error and leaves the window open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Labels
	''' <summary>
	''' Interaction logic for LabelCreator.xaml
	''' </summary>
	Public Class LabelCreator
		Private m_VM As LabelViewModel

		''' <summary>
		''' Used alone, this leaves m_VM as Nothing, so every handler that calls it would throw.
		''' </summary>
		Public Sub New()
			InitializeComponent()
		End Sub

		Public Sub New(editor As CadEditor)
			Me.New()

			m_VM = New LabelViewModel(editor)
			DataContext = m_VM

			If editor IsNot Nothing AndAlso editor.CurrentProject IsNot Nothing Then Title = "DXF Label Creator - " & editor.CurrentProject.Name
		End Sub

		Private Sub Preview_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Preview.MouseLeftButtonDown
			m_VM.GeneratePreview()
		End Sub

		Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
			Try
				Dim OutputPath = m_VM.GetOutputPath()
				If m_VM.SaveToDxf(OutputPath) > 0 Then MPResources.OpenPath(OutputPath)
				Close()
			Catch ex As Exception
				ErrorMsg.Show(ex, "DXF-Etiketten konnten nicht erstellt werden")
			End Try
		End Sub

		Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
			Close()
		End Sub


		Private Sub ConfigTree_SourceUpdated(sender As Object, e As System.Windows.Data.DataTransferEventArgs)
			m_VM.GeneratePreview()
		End Sub

		Public Sub Update()
			m_VM.GeneratePreview()
		End Sub

		Private Sub ConfigTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
			' When the selected tree item is not a LabelConfig, TryCast sets the current
			' configuration to Nothing.
			m_VM.CurrentConfiguration = TryCast(e.NewValue, LabelConfig)
			m_VM.GeneratePreview()
		End Sub

		Private Sub TextBlock_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
			If e.ClickCount = 2 Then
				Clipboard.SetText("Install https://templates.example/CyteVik/Labels.zip")
			End If
		End Sub
	End Class
End Namespace
