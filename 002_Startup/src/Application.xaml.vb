' Launches one of two editor executables or a database driver installer, then ends without opening
' a window of its own. The Startup handler builds paths beside this assembly. Two registry probes
' then decide the branch: one checks for an ACE OLE DB provider whose CLSID resolves, the other
' for any provider name at all. DoStart runs the chosen path.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports Microsoft.Win32

Class Application
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim executionPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim exeName As String
        Dim driverName As String
        ' The process bitness picks the matching files; for example, IntPtr.Size 8 selects
        ' CyteVik.exe and the X64 installer.
        If Is32Bit() Then
            exeName = Path.Combine(executionPath, "Binaries\CyteVikX86.exe")
            driverName = Path.Combine(executionPath, "Installers\AccessDatabaseEngine.exe")
        Else
            exeName = Path.Combine(executionPath, "Binaries\CyteVik.exe")
            driverName = Path.Combine(executionPath, "Installers\AccessDatabaseEngine_X64.exe")
        End If
        Try
            If TestOLEDB() Then
                DoStart(exeName)
            ElseIf TestAnyOLEDB() Then
                If Is32Bit() Then
                    exeName = Path.Combine(executionPath, "Binaries\CyteVik.exe")
                Else
                    exeName = Path.Combine(executionPath, "Binaries\CyteVikX86.exe")
                End If
                DoStart(exeName)
            Else
                Dim msg = "Die Ado Datenbanktreiber sind nicht installiert." & vbCrLf &
                          "Der Editor funktioniert ohne diese Komponenten nur eingeschränkt." & vbCrLf &
                          "Soll die Installation gestartet werden?"
                Dim r = MsgBox(msg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Installation erforderlich")
                ' Yes starts only the installer, and No starts the editor anyway.
                If r = MsgBoxResult.Yes Then
                    DoStart(driverName)
                Else
                    DoStart(exeName)
                End If
            End If
        Catch ex As Exception
            ' Failures from the probes or from Process.Start land here, and the End after the Try
            ' stops the launcher in every case.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Der Editor konnte nicht gestartet werden.")
        End Try
        End
    End Sub

    Private Sub DoStart(target As String)
        ' The working directory is set to the target's own folder, so relative paths used by the
        ' started program resolve there.
        Dim proc As New Process() With {.StartInfo = New ProcessStartInfo() With {.FileName = target, .WorkingDirectory = Path.GetDirectoryName(target)}}
        proc.Start()
    End Sub

    Private Function Is32Bit() As Boolean
        Return IntPtr.Size = 4
    End Function

    ''' <summary>
    ''' Only the first matching ProgID that has a CLSID subkey decides the result: True if its
    ''' default value names an existing CLSID key.
    ''' </summary>
    Private Function TestOLEDB() As Boolean
        Using cr = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")
            If cr IsNot Nothing Then
                For Each subName In cr.GetSubKeyNames()
                    If subName.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Using sk = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\" + subName + "\CLSID")
                            If sk IsNot Nothing Then
                                Using clsid = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & sk.GetValue(vbNullString))
                                    Return clsid IsNot Nothing
                                End Using
                            End If
                        End Using
                    End If
                Next
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' This is a looser check that looks only for the ACE ProgID prefix.
    ''' </summary>
    Private Function TestAnyOLEDB() As Boolean
        Using cr = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")
            If cr IsNot Nothing Then
                For Each subName In cr.GetSubKeyNames()
                    If subName.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Return True
                    End If
                Next
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Each access builds a new AssemblyInfo for the executing assembly.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
