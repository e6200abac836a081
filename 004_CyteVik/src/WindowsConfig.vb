' Persists each window class's size, position and state in the user settings and restores them on
' the next construction. WindowBase applies a stored entry in its constructor through
' WindowConfigList.SetWindow and writes the current geometry back through SaveWindow when the
' window closes. Entries are matched by the full type name, so all instances of one window class
' share a single entry.
Imports System.Windows

Public Class WindowBase
    Inherits System.Windows.Window

    ''' <summary>
    ''' True when SetWindow found a stored entry for this window type; while it is True, the
    ''' DefaultHeight and DefaultWidth setters do nothing.
    ''' </summary>
    Protected m_HasWindowConfig As Boolean

    Public Property DefaultHeight As Double
        Get
            Return Me.Height
        End Get
        Set(value As Double)
            ' Values assigned after the base constructor has run, such as in markup loaded by a
            ' derived class, are ignored once geometry has been restored.
            If Not m_HasWindowConfig Then Me.Height = value
        End Set
    End Property

    Public Property DefaultWidth As Double
        Get
            Return Me.Width
        End Get
        Set(value As Double)
            If Not m_HasWindowConfig Then Me.Width = value
        End Set
    End Property

    Public Sub New()
        ' A missing list is created and saved first, so SetWindow always has a list to search.
        Dim WindowConfigs As WindowConfigList = My.MySettings.Default.WindowConfig
        If WindowConfigs Is Nothing Then
            WindowConfigs = New WindowConfigList
            My.MySettings.Default.WindowConfig = WindowConfigs
            My.MySettings.Default.Save()
        End If
        m_HasWindowConfig = WindowConfigs.SetWindow(Me)
    End Sub

    Private Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim WindowConfigs As WindowConfigList = My.MySettings.Default.WindowConfig
        If WindowConfigs Is Nothing Then
            WindowConfigs = New WindowConfigList
            My.MySettings.Default.WindowConfig = WindowConfigs
            My.MySettings.Default.Save()
        End If
        ' Creates the entry on the first close if it is absent, then saves all settings.
        WindowConfigs.SaveWindow(Me)
    End Sub

    ''' <summary>
    ''' Removes the minimize and maximize buttons from the title bar. Wired in XAML to
    ''' SourceInitialized, the first moment the window has a handle.
    ''' </summary>
    Protected Sub HideButtons(sender As Object, e As EventArgs)
        Const WS_MAXIMIZEBOX As Integer = &H10000
        Const WS_MINIMIZEBOX As Integer = &H20000
        Dim hWnd As IntPtr = New Interop.WindowInteropHelper(Me).Handle
        ' Clearing only these two style bits keeps every other style the window already has.
        Native.SetWindowLong(hWnd, Native.WindowLongFlags.GWL_STYLE, Native.GetWindowLong(hWnd, Native.WindowLongFlags.GWL_STYLE) And Not (WS_MAXIMIZEBOX Or WS_MINIMIZEBOX))
    End Sub
End Class

Public Class WindowConfig

    ''' <summary>
    ''' Serialized as an attribute by XmlSerializer, this holds the window's full type name.
    ''' </summary>
    <Xml.Serialization.XmlAttribute()> Public Property Key As String
    Public Property Width As Double = 800
    Public Property Height As Double = 800
    Public Property Left As Double = 0
    Public Property Top As Double = 0
    Public Property WindowState As WindowState = WindowState.Normal

End Class

Public Class WindowConfigList
    Inherits System.Collections.Generic.List(Of WindowConfig)

    Public Function SetWindow(Window As WindowBase) As Boolean
        Dim Key As String = Window.GetType.ToString
        If Not Me.ContainsKey(Key) Then Return False

        Dim WindowConfig As WindowConfig = Me.Item(Key)
        With Window
            .Height = WindowConfig.Height
            .Width = WindowConfig.Width
            .Left = WindowConfig.Left
            .Top = WindowConfig.Top
            ' A window saved while minimized reopens in the normal state.
            If WindowConfig.WindowState = Windows.WindowState.Minimized Then
                .WindowState = Windows.WindowState.Normal
            Else
                .WindowState = WindowConfig.WindowState
            End If
        End With
        Return True
    End Function

    Public Sub SaveWindow(Window As WindowBase)
        Dim Key As String = Window.GetType.ToString
        ' Item appends a new entry when the key is missing, so the first save for a type creates
        ' its entry.
        Dim WindowConfig As WindowConfig = Me.Item(Key)
        With Window
            WindowConfig.Height = .Height
            WindowConfig.Width = .Width
            WindowConfig.Left = .Left
            WindowConfig.Top = .Top
            WindowConfig.WindowState = .WindowState
        End With
        My.MySettings.Default.Save()
    End Sub

    ''' <summary>
    ''' Scans the list in order by Key; with duplicate keys, only the first entry is ever used, both
    ''' here and in Item.
    ''' </summary>
    Public Overloads Function ContainsKey(Key As String) As Boolean
        For Each Item As WindowConfig In Me
            If Item.Key = Key Then Return True
        Next
        Return False
    End Function

    Public Overloads Function Item(Key As String) As WindowConfig
        For Each Entry As WindowConfig In Me
            If Entry.Key = Key Then Return Entry
        Next
        Dim WindowConfig As New WindowConfig With {.Key = Key}
        Me.Add(WindowConfig)
        Return WindowConfig
    End Function

End Class
