' A modal WPF prompt asks for one string, integer or double, and enables OK only while the entry
' suits the option flags. Each ShowDialog overload stores the options and the default in shared
' fields, then shows the window. It copies the parsed result into the ByRef argument only when the
' dialog returns True. The runtime type of the default drives the integer check while typing and
' how SetReturn parses the text. UserInputEx adds caret placement, multi-line entry and submission
' by Tab.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input



Public Class UserInput
	''' <summary>
	''' Bit flags, combined by callers and tested with And. The Integer and Double overloads always
	''' add NumericOnly.
	''' </summary>
	Enum UserInputOptions
		[Default] = 0
		EmptyValid = 1
		NumericOnly = 2
		WindowTopMost = &H80
		''' <summary>
		''' Plain text, the same as [Default]: not NumericOnly.
		''' </summary>
		TextInput = [Default]
		''' <summary>
		''' Asked for by PLCConnector; this dialog shows no on-screen keyboard, so it changes nothing.
		''' </summary>
		Show_VK_KEY = 4
	End Enum
	Protected m_Options As UserInputOptions
	''' <summary>
	''' Holds the default at first and the parsed answer after closing. Its runtime type (String,
	''' Integer or Double) never changes and steers SetReturn.
	''' </summary>
	Protected m_ReturnText As Object 'double, int and string
	Protected m_SetMouseCursor As Boolean = False
	''' <summary>
	''' Copied from m_SetMouseCursor on Loaded and cleared by the first Activated, so the pointer
	''' moves once per showing.
	''' </summary>
	Protected m_PendingCursor As Boolean = False

	Sub New()

		' This call is required by the designer.
		InitializeComponent()
		m_SetMouseCursor = True

		' Add any initialization after the InitializeComponent() call.

	End Sub
	Sub New(ByVal MyOwner As Window)
		MyClass.New
		Me.Owner = MyOwner
	End Sub

	Public Property HistoryId As String
		Get
			Return txtText.HistoryID
		End Get
		Set(ByVal value As String)
			txtText.HistoryID = value
		End Set
	End Property

	Public ReadOnly Property LastText As String
		Get
			Return txtText.LastText
		End Get
	End Property

	Overloads Function ShowDialog(ByVal TitleText As String, ByVal PromptText As String, ByVal DefaultValue As String, Byref Value As String, ByVal Options As UserInputOptions) As Nullable(Of Boolean)

		m_Options = Options
		m_ReturnText = DefaultValue
		If String.IsNullOrEmpty(DefaultValue) Then
			btnOK.IsEnabled = (m_Options And UserInputOptions.EmptyValid) <> 0
		End If
		Me.Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0

		lblText.Text = PromptText
		Title = TitleText

		txtText.Text = m_ReturnText
		If Not (txtText.Text Is Nothing) Then txtText.SelectAll()

		' Value is left untouched unless the dialog closes with True, so a cancelled prompt keeps
		' the caller's variable.
		If ShowDialog().GetValueOrDefault() Then
			Value = m_ReturnText
		End If

		Return DialogResult
	End Function

	Overloads Function ShowDialog(ByVal TitleText As String, ByVal PromptText As String, ByVal DefaultValue As Integer, Byref Value As Integer, ByVal Options As UserInputOptions) As Nullable(Of Boolean)
		m_Options = Options
		m_Options = m_Options Or UserInputOptions.NumericOnly
		m_ReturnText = DefaultValue
		Me.Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0

		lblText.Text = PromptText
		Title = TitleText

		txtText.Text = m_ReturnText
		If Not (txtText.Text Is Nothing) Then txtText.SelectAll()

		If ShowDialog().GetValueOrDefault() Then
			Value = CInt(m_ReturnText)
		End If

		Return DialogResult
	End Function

	Overloads Function ShowDialog(ByVal TitleText As String, ByVal PromptText As String, ByVal DefaultValue As Double, Byref Value As Double, ByVal Options As UserInputOptions) As Nullable(Of Boolean)
		m_Options = Options
		m_Options = m_Options Or UserInputOptions.NumericOnly
		m_ReturnText = DefaultValue
		Me.Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0

		lblText.Text = PromptText
		Title = TitleText

		txtText.Text = m_ReturnText
		If Not (txtText.Text Is Nothing) Then txtText.SelectAll()

		If ShowDialog().GetValueOrDefault() Then
			Value = CDbl(m_ReturnText)
		End If

		Return DialogResult
	End Function

	Private Sub txtText_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtText.TextChanged
		If String.IsNullOrEmpty(txtText.Text) Then
			btnOK.IsEnabled = ((m_Options And UserInputOptions.EmptyValid) <> 0)
		ElseIf (m_Options And UserInputOptions.NumericOnly) <> 0 Then
			Dim IntTemp As Integer
			' For an Integer default the text must also parse as Integer. For example, "1.5"
			' passes IsNumeric but fails Integer.TryParse, so OK stays disabled, whereas a Double
			' default accepts it.
			btnOK.IsEnabled = IsNumeric(txtText.Text) AndAlso (Not TypeOf m_ReturnText Is Integer OrElse Integer.TryParse(txtText.Text, IntTemp))
		Else
			btnOK.IsEnabled = True
		End If
	End Sub

	Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
		DialogResult = True
		' The submitted text is parsed into m_ReturnText before the window closes, so the calling
		' overload reads the converted value.
		SetReturn(txtText.Submit())
		Close()
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
		DialogResult = False
		SetReturn("")
		Close()
	End Sub

	Protected Sub SetReturn(ByVal Value As String)
		' A failed TryParse leaves 0. Cancel passes an empty string, giving 0 or "", but that
		' value is never copied to the caller.
		If TypeOf (m_ReturnText) Is String Then
			m_ReturnText = Value
		ElseIf TypeOf (m_ReturnText) Is Integer Then
			Dim Temp As Integer
			Integer.TryParse(Value, Temp)
			m_ReturnText = Temp
		ElseIf TypeOf (m_ReturnText) Is Double Then
			Dim Temp As Double
			Double.TryParse(Value, Temp)
			m_ReturnText = Temp
		End If
	End Sub

	Private Sub UserInput_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
		txtText.Focus()
		If Not m_PendingCursor Then Return
		m_PendingCursor = False
		' The centre of the OK button is converted to screen coordinates and rounded to whole
		' pixels for the pointer move.
		Dim pt As System.Windows.Point = btnOK.PointToScreen(New System.Windows.Point(btnOK.ActualWidth / 2, btnOK.ActualHeight / 2))
		Native.SetCursorPos(CInt(pt.X), CInt(pt.Y))
	End Sub

	Private Sub UserInput_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		m_PendingCursor = m_SetMouseCursor
		' If the window is already active when it loads, Activated may not fire again, so the
		' handler is called directly to apply the pending move.
		If IsActive Then UserInput_Activated(Me, System.EventArgs.Empty)
	End Sub

End Class

Public Class UserInputEx
	Inherits UserInput
	''' <summary>
	''' The empty body still runs the base parameterless constructor, which loads the XAML and arms
	''' the pointer move.
	''' </summary>
	Public Sub New()

	End Sub
	Public Sub New(ByVal MyOwner As Window)
		MyBase.New(MyOwner)
	End Sub

	''' <summary>
	''' True when the last submission came from Tab. Return clears it, and OK and Cancel leave it
	''' unchanged.
	''' </summary>
	Protected m_SubmittedByTab As Boolean

	Public ReadOnly Property SubmittedByTab As Boolean
		Get
			Return m_SubmittedByTab
		End Get
	End Property

	Overloads Function ShowDialog(ByVal TitleText As String, ByVal PromptText As String, ByVal DefaultValue As String, Byref Value As String, Optional ByVal Options As UserInputOptions = UserInputOptions.Default) As Nullable(Of Boolean)

		m_Options = Options
		m_ReturnText = DefaultValue
		If String.IsNullOrEmpty(DefaultValue) Then
			btnOK.IsEnabled = (m_Options And UserInputOptions.EmptyValid) <> 0
		End If
		Me.Topmost = (m_Options And UserInputOptions.WindowTopMost) <> 0

		lblText.Text = PromptText
		Title = TitleText

		txtText.Text = m_ReturnText
		' With AutoSelect off, the caret goes after the last character instead of selecting the
		' whole default.
		If Not (txtText.Text Is Nothing) Then
			If AutoSelect Then
				txtText.SelectAll()
			Else
				txtText.Select(txtText.Text.Length, 0)
			End If
		End If


		If ShowDialog().GetValueOrDefault() Then
			Value = m_ReturnText
		End If


		Return DialogResult
	End Function

	Public Property MultiLine As Boolean
		Get
			Return txtText.AcceptsReturn
		End Get
		Set(value As Boolean)
			txtText.AcceptsReturn = value
		End Set
	End Property
	Public Property AutoSelect As Boolean

	Private Sub txtText_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtText.KeyDown
		Select Case e.Key
			' Tab submits the same way as OK, and marking the key handled keeps focus from moving
			' to the next control.
			Case Key.Tab
				m_SubmittedByTab = True
				DialogResult = True
				SetReturn(txtText.Submit())
				Close()
				e.Handled = True
			Case Key.Return
				m_SubmittedByTab = False
		End Select
	End Sub

End Class
