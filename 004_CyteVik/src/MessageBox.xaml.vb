' Shows a modal WPF prompt whose buttons come from a flag set and returns the chosen answer as a
' MessageBoxResult. The ShowDialog overload sets the title, text, topmost state and buttons, then
' blocks. Each button handler stores its answer in m_Result and sets DialogResult before closing.
' Loaded and Activated share a one-shot flag that moves the mouse onto the Cancel button once the
' window is active.
Imports System.Windows

Partial Public Class MessageBox

#Region "MessageBoxOptions"
    ''' <summary>
    ''' Flags combine with Or, and each button bit equals the MessageBoxResult value that its button
    ''' returns.
    ''' </summary>
    Public Enum MessageBoxOptions
        ''' <summary>
        ''' Displays a Yes button
        ''' </summary>
        HasYes = 1
        ''' <summary>
        ''' Displays Yes To All button
        ''' </summary>
        HasYesToAll = 2
        ''' <summary>
        ''' Displays No button
        ''' </summary>
        HasNo = 4
        ''' <summary>
        ''' Displays No To All button
        ''' </summary>
        HasNoToAll = 8
        ''' <summary>
        ''' Displays Yes, Yes To All, No, No To All buttons
        ''' </summary>
        All = HasYes Or HasYesToAll Or HasNo Or HasNoToAll
        ''' <summary>
        ''' Equals 5: Yes and No are shown, while Yes To All and No To All are collapsed.
        ''' </summary>
        YesNo = HasYes Or HasNo
        ''' <summary>
        ''' Displays OK button
        ''' </summary>
        OKOnly = 16
        ''' <summary>
        ''' Makes this window Topmost
        ''' </summary>
        WindowTopMost = 256
    End Enum

    Public Enum MessageBoxResult
        Cancel = 0
        Yes = 1
        YesToAll = 2
        No = 4
        NoToAll = 8
    End Enum
#End Region

    Protected m_Result As MessageBoxResult
    Public Sub New()
        InitializeComponent()
        m_SetMouseCursor = True
    End Sub

    Public Sub New(ByVal MyOwner As System.Windows.Window)
        Me.New()
        Me.Owner = MyOwner
    End Sub

    Public Overloads Function ShowDialog(TitleText As String, PromptText As String, Options As MessageBoxOptions) As MessageBoxResult
        Topmost = ((Options And MessageBoxOptions.WindowTopMost) <> 0)
        lblText.Text = PromptText
        Title = TitleText
        ' Buttons are only collapsed here, never made visible.
        If (Options And MessageBoxOptions.HasYes) = 0 Then btnYes.Visibility = Visibility.Collapsed
        If (Options And MessageBoxOptions.HasYesToAll) = 0 Then btnYesToAll.Visibility = Visibility.Collapsed
        If (Options And MessageBoxOptions.HasNo) = 0 Then btnNo.Visibility = Visibility.Collapsed
        If (Options And MessageBoxOptions.HasNoToAll) = 0 Then btnNoToAll.Visibility = Visibility.Collapsed
        ' Cancel is never hidden; OKOnly only relabels it, and clicking it still yields Cancel.
        If (Options And MessageBoxOptions.OKOnly) = MessageBoxOptions.OKOnly Then btnCancel.Content = "OK"
        ' Only True, set by the four answer buttons, returns m_Result; False from Cancel, or
        ' Nothing from closing by the title bar, falls through to Cancel.
        If Me.ShowDialog Then
            Return m_Result
        End If
        Return MessageBoxResult.Cancel
    End Function

    Private Sub btnYes_Click(sender As Object, e As RoutedEventArgs) Handles btnYes.Click
        DialogResult = True
        m_Result = MessageBoxResult.Yes
        Me.Close()
    End Sub

    Private Sub btnYesToAll_Click(sender As Object, e As RoutedEventArgs) Handles btnYesToAll.Click
        DialogResult = True
        m_Result = MessageBoxResult.YesToAll
        Me.Close()
    End Sub

    Private Sub btnNo_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnNo.Click
        DialogResult = True
        m_Result = MessageBoxResult.No
        Me.Close()
    End Sub

    Private Sub btnNoToAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnNoToAll.Click
        DialogResult = True
        m_Result = MessageBoxResult.NoToAll
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
        m_Result = MessageBoxResult.Cancel
        Me.Close()
    End Sub

    Protected m_SetMouseCursor As Boolean = False
    Protected m_PendingCursor As Boolean = False
    Private Sub Me_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' The flag is cleared first so the cursor moves only on the first activation, not each
        ' time the window regains focus.
        If Me.m_PendingCursor Then
            Me.m_PendingCursor = False
            ' This is the centre of the Cancel button in screen coordinates, converted to whole
            ' pixels for SetCursorPos.
            Dim ctrlPoint As Point = Me.btnCancel.PointToScreen(New Point(Me.btnCancel.ActualWidth / 2, Me.btnCancel.ActualHeight / 2))
            Native.SetCursorPos(CInt(ctrlPoint.X), CInt(ctrlPoint.Y))
            If Me.btnYes.Visibility = Visibility.Visible Then Me.btnYes.Focus()
        End If
    End Sub

    Private Sub Me_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.m_PendingCursor = Me.m_SetMouseCursor
        ' If activation came before Loaded, the Activated handler found no pending flag, so it is
        ' run here by hand.
        If Me.IsActive Then Me_Activated(Me, System.EventArgs.Empty)
    End Sub
End Class
