' Hands control to an external updater program and ends the running application. StartUpdate and
' StartOnlineUpdate first promote a downloaded NewUpdater.exe over CyteVikUpdater.exe and then
' launch the updater; the online path adds a /URL= argument. GetPreviousVersion launches the
' updater with a rollback URL. Each of the three records LastUpdate in the user settings and saves
' it before the launch. GetStickDrive separately finds a removable drive carrying
' Binaries\lic.xml.
Imports System.IO, System.Windows

Public Class Updater

    ''' <summary>
    ''' Returns the root name of the first ready removable drive whose Binaries\lic.xml is exactly
    ''' 44 bytes long, or Nothing when no drive matches.
    ''' </summary>
    Public Shared Function GetStickDrive() As String
        Dim DriveList As DriveInfo() = DriveInfo.GetDrives()
        For Each DriveInf As DriveInfo In From x In DriveList Where x.DriveType = DriveType.Removable AndAlso x.IsReady
            Dim Infos As New FileInfo(DriveInf.Name & "Binaries\lic.xml")
            If Infos.Exists AndAlso Infos.Length = 44 Then
                Return DriveInf.Name
            End If
        Next
        Return Nothing
    End Function

    Public Shared Sub StartUpdate()
        ' The settings are saved before the process starts, because the End statement below
        ' terminates the application at once.
        My.MySettings.Default.LastUpdate = Date.Now
        My.MySettings.Default.Save()
        Dim ApplicationPath = Config.ApplicationPath
        Try
            Dim NewUpdaterPath As String = Path.Combine(ApplicationPath, "NewUpdater.exe")
            Dim UpdaterPath As String = Path.Combine(ApplicationPath, "CyteVikUpdater.exe")
            ' The new updater is copied over the old one, so the old one stays if the copy fails.
            ' Any failure is swallowed, and the existing updater is started instead.
            If File.Exists(NewUpdaterPath) Then
                File.Copy(NewUpdaterPath, UpdaterPath, True)
                File.Delete(NewUpdaterPath)
            End If
        Catch ex As Exception
        End Try
        Dim UpdatePath As String = Path.Combine(Config.ApplicationPath, "CyteVikUpdater.exe")
        Dim UpdateProcess As New Process() With {.StartInfo = New ProcessStartInfo With {.FileName = UpdatePath, .Verb = "open"}}
        ' End stops the application right after the updater starts; a failed Start throws before
        ' End is reached.
        UpdateProcess.Start()
        End
    End Sub

    Public Shared Sub StartOnlineUpdate()
        My.MySettings.Default.LastUpdate = Date.Now
        My.MySettings.Default.Save()
        ' Unlike StartUpdate, the folder here comes from the executing assembly's location rather
        ' than Config.ApplicationPath.
        Dim ApplicationPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Try
            Dim NewUpdaterPath As String = Path.Combine(ApplicationPath, "NewUpdater.exe")
            Dim UpdaterPath As String = Path.Combine(ApplicationPath, "CyteVikUpdater.exe")
            If File.Exists(NewUpdaterPath) Then
                File.Copy(NewUpdaterPath, UpdaterPath, True)
                File.Delete(NewUpdaterPath)
            End If
        Catch ex As Exception
        End Try
        Dim UpdatePath As String = Path.Combine(ApplicationPath, "CyteVikUpdater.exe")
        Dim UpdateProcess As New Process() With {.StartInfo = New ProcessStartInfo With {.FileName = UpdatePath, .Arguments = "/URL=" & SQL.Provider.GetUpdatePath(), .Verb = "open"}}
        UpdateProcess.Start()
        End
    End Sub

    Public Shared Sub GetPreviousVersion()
        ' Stores a time seven days ahead of now rather than the current time.
        My.MySettings.Default.LastUpdate = Date.Now.AddDays(7)
        My.MySettings.Default.Save()
        Dim UpdatePath As String = Path.Combine(Config.ApplicationPath, "CyteVikUpdater.exe")
        Dim UpdateProcess As New Process() With {.StartInfo = New ProcessStartInfo With {.FileName = UpdatePath, .Arguments = "/URL=" & SQL.Provider.GetRollbackPath(), .Verb = "open"}}
        UpdateProcess.Start()
        End
    End Sub

End Class
