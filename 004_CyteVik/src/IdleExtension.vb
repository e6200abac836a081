''' <summary>
''' Raises Elapsed once the user has been idle longer than a timeout, using the Win32
''' GetLastInputInfo tick. IdleTime and Reset work on shared fields, so every instance sees one idle
''' clock. IdleTime restarts that clock whenever the tick differs from the stored one, so idleness
''' counts from when a change was noticed, not from the input itself. Setting Enabled has no effect
''' unless the timeout is at least 60 seconds. A 60-second timer then polls IdleTime, and on the
''' first tick past the timeout it disables itself and raises Elapsed. With a 5-minute timeout,
''' Elapsed may therefore come several minutes after the last input.
''' </summary>
Public Class IdleExtension

    Private m_Timeout As TimeSpan
    Private WithEvents m_Timer As Timers.Timer
    Private m_Enabled As Boolean
    Private Shared m_LastValue As UInteger = GetLastInput()
    Private Shared m_LastTime As Date = Date.Now

    Sub New(ByVal Timeout As TimeSpan)
        m_Timeout = Timeout
    End Sub

    Property Enabled As Boolean
        Get
            Enabled = m_Enabled
        End Get
        Set(value As Boolean)
            If m_Timeout >= TimeSpan.FromSeconds(60) Then
                If Not m_Enabled And value Then
                    m_Timer = New Timers.Timer(60000)
                    m_LastValue = GetLastInput()
                    m_LastTime = Date.Now
                    m_Timer.Enabled = True
                ElseIf m_Enabled And Not value Then
                    m_Timer.Enabled = False
                End If
                m_Enabled = value
            End If
        End Set
    End Property

    Private Shared Function GetLastInput() As UInteger
        Dim i As New LASTINPUTINFO
        i.cbSize = CUInt(Runtime.InteropServices.Marshal.SizeOf(i))
        GetLastInputInfo(i)
        Return i.dwTime
    End Function

    Public Shared Function IdleTime() As TimeSpan
        Dim lastValue As UInteger
        lastValue = GetLastInput()
        If lastValue <> m_LastValue Then
            m_LastTime = Date.Now
            m_LastValue = lastValue
        End If
        Return Date.Now - m_LastTime
    End Function

    Public Shared Sub Reset()
        m_LastTime = Date.Now
    End Sub

    Private Sub m_Timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
        If IdleTime() > m_Timeout Then
            Enabled = False
            RaiseEvent Elapsed(Me, New EventArgs)
        End If
    End Sub

    Public Event Elapsed(sender As Object, e As EventArgs)
    Private Structure LASTINPUTINFO
        Public cbSize As UInteger
        Public dwTime As UInteger
    End Structure
    <Runtime.InteropServices.DllImport("User32.dll")>
    Private Shared Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Boolean
    End Function
End Class
