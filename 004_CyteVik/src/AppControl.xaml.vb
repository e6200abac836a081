' Embeds another program's main window inside this WPF control. When the control loads, or a
' different project is assigned, OnVisibleChanged starts a process, either from ExeName or through
' WSCViewer.StartCadViewer for the current project. It then waits until the process is idle,
' reparents its main window into the hosting WPF window, and places it over the control's area
' scaled by DPI. OnResize keeps that placement in step with size changes. Close kills the process
' and clears the state, so the next load or project change starts a fresh one.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

''' <summary>
''' Interaction logic for AppControl.xaml
''' </summary>
Public Class AppControl
    Implements IDisposable

    Private Declare Unicode Function GetWindowThreadProcessId Lib "user32.dll" (hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Unicode Function FindWindow Lib "user32.dll" (lpClassName As String, lpWindowName As String) As IntPtr

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As Long : End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowLongA", SetLastError:=True)>
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Long : End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowLongA(<[In]()> ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer : End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function MoveWindow(ByVal hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal repaint As Boolean) As Boolean : End Function
    Private Declare Sub keybd_event Lib "user32.dll" (bVk As Byte, bScan As Byte, dwFlags As Integer, dwExtraInfo As IntPtr)
    ''' <summary>
    ''' Win32 flag and index values for window positioning, window styles and keybd_event; kbdUp
    ''' marks a key release and kbdDown, being 0, a press.
    ''' </summary>
    Private Const SWP_NOOWNERZORDER As Integer = &H200
    Private Const SWP_NOREDRAW As Integer = &H8
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const SWP_SHOWWINDOW As Integer = &H40
    Private Const WS_EX_MDICHILD As Integer = &H40
    Private Const SWP_FRAMECHANGED As Integer = &H20
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_ASYNCWINDOWPOS As Integer = &H4000
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CHILD As Integer = &H40000000
    Private Const kbdDown As Integer = 0
    Private Const kbdUp As Integer = &H2

    ''' <summary>
    ''' Keeps OnVisibleChanged from starting a second process when Loaded fires again; only Close
    ''' sets it back to False.
    ''' </summary>
    Private m_iscreated As Boolean = False
    Private m_isdisposed As Boolean = False

    ''' <summary>
    ''' Converts WPF units to the pixels MoveWindow takes; it is not assigned in this class, and
    ''' while it stays 0 every position and size passed becomes 0.
    ''' </summary>
    Public Shared DPI As Double

    Private m_appWin As IntPtr
    Private m_childp As Process
    Private m_exeName As String = ""
    Private m_Project As Project

    ''' <summary>
    ''' Sends a press followed by a release; keybd_event delivers both to whichever window has
    ''' keyboard focus.
    ''' </summary>
    Private Sub SendKey(Key As Byte)
        keybd_event(Key, 0, kbdDown, IntPtr.Zero)
        keybd_event(Key, 0, kbdUp, IntPtr.Zero)
    End Sub
    Public Sub New()
        InitializeComponent()
        ' Loaded triggers the launch; the two SizeChanged handlers repaint the control and move
        ' the embedded window.
        AddHandler SizeChanged, AddressOf OnSizeChanged
        AddHandler Loaded, AddressOf OnVisibleChanged
        AddHandler SizeChanged, AddressOf OnResize
    End Sub

    Public Property ExeName As String
        Get
            Return m_exeName
        End Get
        Set(value As String)
            m_exeName = value
        End Set
    End Property

    Public Property CurrentProject As Project
        Get
            Return m_Project
        End Get
        Set(value As Project)
            ' Same ID keeps the running process: going from project 5 to 5 does nothing, 5 to 7
            ' closes and relaunches, and Nothing closes and collapses the control.
            If value Is Nothing OrElse m_Project Is Nothing OrElse m_Project.ID <> value.ID Then
                Close()
                m_Project = value
                If m_Project Is Nothing Then
                    visibility = Visibility.Collapsed
                Else
                    OnVisibleChanged(Me, Nothing)
                End If
            End If
        End Set
    End Property

    Protected Sub OnSizeChanged(s As Object, e As SizeChangedEventArgs)
        InvalidateVisual()
    End Sub
    Protected Sub OnVisibleChanged(s As Object, e As RoutedEventArgs)
        If Not m_iscreated Then
            m_appWin = IntPtr.Zero
            Try
                ' An empty ExeName means the project viewer is started, and with no project
                ' nothing starts and m_iscreated stays False.
                If m_exeName.Length = 0 Then
                    If Not m_Project Is Nothing Then
                        m_childp = WSCViewer.StartCadViewer(m_Project)
                    Else
                        Return
                    End If

                Else
                    Dim sinfo As ProcessStartInfo = New ProcessStartInfo(m_exeName)
                    sinfo.WorkingDirectory = System.IO.Path.GetDirectoryName(m_exeName)
                    m_childp = Process.Start(sinfo)
                End If
                m_iscreated = True
                If Not m_childp Is Nothing Then
                    Visibility = Windows.Visibility.Visible
                    ' Blocks the UI thread until the child is idle; if it has no main window the
                    ' handle is zero and embedding is skipped.
                    m_childp.WaitForInputIdle()
                    m_appWin = m_childp.MainWindowHandle
                End If
            Catch ex As Exception
                ErrorMsg.Show(ex, "Das Programm konnte nicht gestartet werden.")
            End Try
            ' Runs even after a failed start, because a zero m_appWin already skips the
            ' reparenting.
            Dim win As Window = Window.GetWindow(AppContainer)
            If Not win Is Nothing AndAlso m_appWin <> IntPtr.Zero Then
                Dim wpfWindowHandle As System.Windows.Interop.WindowInteropHelper = New WindowInteropHelper(win)
                SetParent(m_appWin, wpfWindowHandle.Handle)

                ' Replaces the whole style with WS_VISIBLE alone, clearing the caption, border and
                ' other style bits of the child window.
                SetWindowLongA(m_appWin, GWL_STYLE, WS_VISIBLE)
                If ActualWidth > 0 Then
                    ' The control's top-left corner in window coordinates; with DPI 1.5 a 100 by
                    ' 200 control becomes a 150 by 300 pixel window.
                    Dim lupperleft As Point = TransformToAncestor(win).Transform(New Point(0, 0))
                    MoveWindow(m_appWin, lupperleft.X * DPI, lupperleft.Y * DPI, ActualWidth * DPI, ActualHeight * DPI, True)
                    System.Threading.Thread.Sleep(20)
                    SendKey(&H73)
                End If
                ' Gives activation back to the hosting WPF window after the key is sent.
                win.Activate()
            End If
        End If
    End Sub

    Public Sub Close()
        If Not m_childp Is Nothing Then
            ' The process is killed while it is still running, and the reference is released in
            ' every case.
            If Not m_childp.HasExited Then
                m_childp.Kill()
                m_appWin = IntPtr.Zero
            End If
            m_childp.Dispose()
            m_childp = Nothing
        End If
        m_iscreated = False
        m_appWin = IntPtr.Zero
    End Sub


    Public Sub OnResize(s As Object, e As SizeChangedEventArgs)
        ' Does nothing until a window has been embedded, because SizeChanged can fire before the
        ' launch.
        If m_appWin <> IntPtr.Zero Then
            Dim win As Window = Window.GetWindow(AppContainer)
            If Not win Is Nothing Then
                Dim lupperleft As Point = TransformToAncestor(win).Transform(New Point(0, 0))
                MoveWindow(m_appWin, lupperleft.X * DPI, lupperleft.Y * DPI, ActualWidth * DPI, ActualHeight * DPI, True)
            End If
        End If
    End Sub

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not m_isdisposed Then
            ' Kills the child only when it was started and is still running; unlike Close, this
            ' does not dispose the Process object or reset m_iscreated.
            If disposing AndAlso m_iscreated And Not m_childp Is Nothing AndAlso Not m_childp.HasExited Then
                m_childp.Kill()
                m_appWin = IntPtr.Zero
            End If
            m_isdisposed = True
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
