Imports System.Runtime.InteropServices

''' <summary>
''' Win32 calls shared by the windows: cursor position, window messages and window styles.
''' </summary>
Public Class Native

    ''' <summary>
    ''' Screen position in device pixels, laid out as the Win32 POINT that GetCursorPos fills.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure WINPOINT
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Indexes for GetWindowLong and SetWindowLong.
    ''' </summary>
    Public Enum WindowLongFlags As Integer
        GWL_EXSTYLE = -20
        GWL_STYLE = -16
    End Enum

    <DllImport("user32.dll")>
    Public Shared Function SetCursorPos(ByVal X As Integer, ByVal Y As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetCursorPos(ByRef lpPoint As WINPOINT) As Boolean
    End Function

    ''' <summary>
    ''' Queues the message and returns at once, without waiting for the window to handle it.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As WindowLongFlags) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As WindowLongFlags, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

End Class
