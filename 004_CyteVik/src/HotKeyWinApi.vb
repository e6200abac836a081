''' <summary>
''' Declares the user32 functions that register and release a system-wide hot key for a window, and
''' the WM_HOTKEY message value (&amp;H312) a window procedure matches to detect presses.
''' </summary>
Class HotKeyWinApi
    Public Const WmHotKey As Integer = &H312

    Public Declare Function RegisterHotKey Lib "user32.dll" (
                ByVal hWnd As IntPtr,
                ByVal id As Integer,
                ByVal fsModifiers As System.Windows.Input.ModifierKeys,
                ByVal vk As HotKey.Keys) As Boolean

    Public Declare Function UnregisterHotKey Lib "user32.dll" (
                                    ByVal hWnd As IntPtr,
                                    ByVal id As Integer) As Boolean

End Class
