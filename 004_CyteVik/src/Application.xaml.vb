Imports System.Windows

''' <summary>
''' The editor's start. Startup does the work no other part does, then StartupUri opens the
''' MainWindow.
''' </summary>
Class Application

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Reads lic.zip beside the program into Config.LicenseLevel, and refreshes it from the
        ' licence server in the background. Config.Licensed follows that level; without a valid
        ' lic.zip the program runs unlicensed.
        Licensing.StartRequest()

        ' Device pixels per WPF unit, for placing the embedded viewer window in pixels.
        Using Screen As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            AppControl.DPI = Screen.DpiX / 96.0
        End Using

        ' Compiles the scripts in <program>\Scripting once for the whole program.
        modDebug.m_Compiler = New Compiler
    End Sub

    ''' <summary>
    ''' Program version, licence level and this machine's licence key, which the licence is issued
    ''' for.
    ''' </summary>
    Public Shared Sub ShowInfoWindow()
        Dim Asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim Info As New Text.StringBuilder
        Info.AppendLine(Asm.GetName.Name & " " & Asm.GetName.Version.ToString)
        Info.AppendLine("Versionscode: " & GetVersionCodeFromHeader(Asm).ToString)
        Info.AppendLine()
        Info.AppendLine("Lizenz: " & Config.LicenseLevel.ToString)
        Try
            Info.AppendLine("Rechnerschlüssel: " & Licensing.GetHexLicense)
        Catch ex As Exception
        End Try
        MsgBox(Info.ToString, MsgBoxStyle.Information, "Informationen")
    End Sub

End Class
