Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop

''' <summary>
''' A system-wide hot key that a script's HotkeyFunctions.RegisterHotKeys adds to the list that
''' Compiler.StartUp hands it. Register binds it to a window through HotKeyWinApi; WM_HOTKEY with
''' its id then runs Action.
''' </summary>
Public Class HotKey

    ''' <summary>
    ''' Windows virtual-key codes.
    ''' </summary>
    Public Enum Keys
        Back = &H8
        Tab = &H9
        [Return] = &HD
        Escape = &H1B
        Space = &H20
        Insert = &H2D
        Delete = &H2E
        D0 = &H30 : D1 : D2 : D3 : D4 : D5 : D6 : D7 : D8 : D9
        A = &H41 : B : C : D : E : F : G : H : I : J : K : L : M : N : O : P : Q : R : S : T : U : V : W : X : Y : Z
        NumPad0 = &H60 : NumPad1 : NumPad2 : NumPad3 : NumPad4 : NumPad5 : NumPad6 : NumPad7 : NumPad8 : NumPad9
        F1 = &H70 : F2 : F3 : F4 : F5 : F6 : F7 : F8 : F9 : F10 : F11 : F12
    End Enum

    Private Shared m_NextId As Integer = 1
    Private m_Id As Integer
    Private m_Source As HwndSource

    Public Sub New(Key As Keys, Modifiers As ModifierKeys, Action As Action)
        Me.Key = Key
        Me.Modifiers = Modifiers
        Me.Action = Action
    End Sub

    Public Property Key As Keys
    Public Property Modifiers As ModifierKeys
    Public Property Action As Action

    ''' <summary>
    ''' Lets the compiled scripts add their hot keys and registers them for Window. False when the
    ''' scripts did not compile (or there are none) or added no key.
    ''' </summary>
    Public Shared Function StartUp(Window As Window) As Boolean
        Dim KeyList As New List(Of HotKey)
        If m_Compiler Is Nothing OrElse m_Compiler.Result Is Nothing Then Return False
        m_Compiler.StartUp(KeyList, Window)
        For Each k In KeyList
            k.Register(Window)
        Next
        Return KeyList.Any
    End Function

    ''' <summary>
    ''' False when Windows refuses the key, e.g. because another program holds it.
    ''' </summary>
    Public Function Register(Window As Window) As Boolean
        Dim Handle = New WindowInteropHelper(Window).EnsureHandle
        m_Source = HwndSource.FromHwnd(Handle)
        m_Id = m_NextId
        m_NextId += 1
        If Not HotKeyWinApi.RegisterHotKey(Handle, m_Id, Modifiers, Key) Then Return False
        m_Source.AddHook(AddressOf WndProc)
        AddHandler Window.Closed, Sub() Unregister()
        Return True
    End Function

    Public Sub Unregister()
        If m_Source Is Nothing Then Return
        m_Source.RemoveHook(AddressOf WndProc)
        HotKeyWinApi.UnregisterHotKey(m_Source.Handle, m_Id)
        m_Source = Nothing
    End Sub

    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg = HotKeyWinApi.WmHotKey AndAlso wParam.ToInt32 = m_Id Then
            Action?.Invoke()
            handled = True
        End If
        Return IntPtr.Zero
    End Function

End Class
