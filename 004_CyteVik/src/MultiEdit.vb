' Carries an edit made in one text box over to every other visible page text that contains the
' same selected substring. The constructor records the selection, collects the matching texts,
' selects them in the view model and saves their original values. The TextChanged handler then
' rebuilds each value from that saved original, so repeated keystrokes never stack up, and it
' redraws the highlights. Close ends the session by detaching the handler and, when not
' submitting, restoring the originals.
Imports System.Windows.Controls
Imports Teldatra.CadLib
Public Class MultiEdit
	Private m_Box As TextBox
	Private m_VM As WSCViewModel
	Private m_TextList As Dictionary(Of WSText, String)
	Private m_ReplaceString As String
	Private m_SelectionStart As Integer
	
	Public Sub New(ByVal VM As WSCViewModel, ByVal Box As TextBox)
		m_VM = VM
		m_Box = Box
		' These values are read once, so moving the selection later does not change what is being
		' replaced.
		m_ReplaceString = m_Box.SelectedText
		m_SelectionStart = m_Box.SelectionStart
		m_TextList = New Dictionary(Of WSText, String)
		' ToArray runs the iterator a single time, before the handler is attached, so the set of
		' affected texts stays fixed for the whole session.
		Dim TL() As WSText = GetTextElements().ToArray
		m_VM.SetSelection(TL)
		For Each t As WSText In TL
			' Dictionary.Add throws on a duplicate key, so each WSText must be yielded only once.
			m_TextList.Add(t, t.Value)
		Next
		AddHandler m_Box.TextChanged, AddressOf TextBox_TextChanged
	End Sub
	Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
		For Each Pair As KeyValuePair(Of WSText, String) In m_TextList
			' The replacement is the text from the selection start up to the caret. For example,
			' with "AB" selected at index 3, typing "XY" puts the caret at 5, and "AB" becomes
			' "XY" in each original value. With the caret before the selection start the replacement
			' is empty.
			Pair.Key.Value = Pair.Value.Replace(m_ReplaceString, Mid(m_Box.Text, m_SelectionStart + 1, Math.Max(0, m_Box.CaretIndex - m_SelectionStart)))
		Next
		m_VM.RedrawHighlights
	End Sub
	Public Sub Close(ByVal Submit As Boolean)
		RemoveHandler m_Box.TextChanged, AddressOf TextBox_TextChanged
		If Not Submit AndAlso Not m_TextList Is Nothing Then
			For Each Pair As KeyValuePair(Of WSText, String) In m_TextList
				' Putting back the saved values undoes every keystroke at once, because the
				' handler never changed the saved values themselves.
				Pair.Key.Value = Pair.Value
			Next
			m_VM.RedrawHighlights
		End If
		' Once these are cleared the instance holds no session state, so another edit needs a new
		' MultiEdit.
		m_TextList = Nothing
		m_ReplaceString = Nothing
		m_VM = Nothing
		m_Box = Nothing
	End Sub
	
	''' <summary>
	''' Scans top-level texts first, then each part's Id, its Name and its child texts. The text
	''' held in m_Box.Tag is skipped because the box itself edits it.
	''' </summary>
	Private Iterator Function GetTextElements() As IEnumerable(Of WSText)
		For Each WT As WSText In m_VM.Page.Children.Where(Function(x) TypeOf (x) Is WSText).Select(Function(x) CType(x, WSText))
			If WT.Visible AndAlso WT.Value.Contains(m_ReplaceString) AndAlso Not WT Is m_Box.Tag Then
				Yield WT
			End If
		Next
		For Each Part As WSPart In m_VM.Page.Children.Where(Function(x) TypeOf (x) Is WSPart).Select(Function(x) CType(x, WSPart))
			If Part.Id.Visible AndAlso Part.Id.Value.Contains(m_ReplaceString) AndAlso Not Part.Id Is m_Box.Tag Then
				Yield Part.Id
			End If
			If Part.Name.Visible AndAlso Part.Name.Value.Contains(m_ReplaceString) AndAlso Not Part.Name Is m_Box.Tag Then
				Yield Part.Name
			End If
			For Each WT As WSText In Part.Children.Where(Function(x) TypeOf (x) Is WSText).Select(Function(x) CType(x, WSText))
				If WT.Visible AndAlso WT.Value.Contains(m_ReplaceString) AndAlso Not WT Is m_Box.Tag Then
					Yield WT
				End If
			Next
		Next
	End Function
End Class
