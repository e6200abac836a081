' Builds a settings window over the registry key named by Config.RegKey and lets the user view and
' edit it. On load it tries to open that key for writing and disables OK if it can't. Then Load
' fills the path fields and the two grids. OK calls Save, which writes each path as a string
' value. It then rebuilds the Users and Workers subtrees from the in-memory lists through
' SetRegistryKey and DeleteRegistryKey. Both helpers accept only HKEY_LOCAL_MACHINE or
' HKEY_CURRENT_USER paths.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows
Imports Microsoft.Win32

Class frmConfig
    ''' <summary>
    ''' Appending "\" and then collapsing "\\" gives exactly one trailing separator, so
    ''' "HKEY_CURRENT_USER\Software\X" and "HKEY_CURRENT_USER\Software\X\" both become
    ''' "HKEY_CURRENT_USER\Software\X\". Callers then append "Users" or "Workers" straight onto it.
    ''' </summary>
    Private Shared RegRoot = (Config.RegKey & "\").Replace("\\", "\")

    Private Users As List(Of Employee)
    Private Workers As List(Of Worker)

    Private Sub frmConfig_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Substring(19) drops the 19-character prefix "HKEY_LOCAL_MACHINE\", and Substring(18)
            ' below drops the 18-character "HKEY_CURRENT_USER\", leaving the path relative to the
            ' hive.
            If RegRoot.IndexOf("HKEY_LOCAL_MACHINE\") = 0 Then
                'Test if the current user has the priviledges to change the values in HKEY_LOCAL_MACHINE
                Dim mKey = Registry.LocalMachine.OpenSubKey(RegRoot.Substring(19), True)
                ' A denied write open throws, and so does Close on the Nothing returned for a
                ' missing key; both cases land in the handler.
                mKey.Close()
            ElseIf RegRoot.IndexOf("HKEY_CURRENT_USER\") = 0 Then
                'Test if the current user has the priviledges to change the values in HKEY_CURRENT_USER
                Dim mKey = Registry.CurrentUser.OpenSubKey(RegRoot.Substring(18), True)
                mKey.Close()
            Else
                ' Roots in any other hive are not handled by this window.
                Close()
            End If
        Catch ex As Exception
            ' Disabling OK leaves the window read-only while still showing the stored values.
            btnOk.IsEnabled = False
        End Try

        ' Runs whether or not the write test passed.
        Load()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' On a failed write, Save shows the error and closes the window itself.
        Save()
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Reads the stored values again, dropping unsaved edits.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnRefresh.Click
        Load()
    End Sub

    ''' <summary>
    ''' Every missing path value reads as an empty string. Any exception reports the error and
    ''' closes the window.
    ''' </summary>
    Private Sub Load()
        Try
            txtdestNewLK.Path = Config.GetRegistryKey(RegRoot, "destNewLK", "")
            txtdestNewPB.Path = Config.GetRegistryKey(RegRoot, "destNewPB", "")
            txtdestNewWSC.Path = Config.GetRegistryKey(RegRoot, "destNewWSC", "")

            txtdirAngebot.Path = Config.GetRegistryKey(RegRoot, "dirAngebot", "")
            txtdirMatList.Path = Config.GetRegistryKey(RegRoot, "dirMatList", "")
            txtdirPB.Path = Config.GetRegistryKey(RegRoot, "dirPB", "")

            txtsrcDBWorkers.Path = Config.GetRegistryKey(RegRoot, "srcDBWorkers", "")
            txtsrcTAExcelSheet.Path = Config.GetRegistryKey(RegRoot, "srcTAExcelSheet", "")
            txtsrcTermin.Path = Config.GetRegistryKey(RegRoot, "srcTermin", "")
            txtsrcWorkDB.Path = Config.GetRegistryKey(RegRoot, "srcWorkDB", "")

            txtsrcWSCAD.Path = Config.GetRegistryKey(RegRoot, "srcWSCAD", "")
            txtsrcWSCDB.Path = Config.GetRegistryKey(RegRoot, "srcWSCDB", "")
            txtsrcWSCVorl.Path = Config.GetRegistryKey(RegRoot, "srcWSCVorl", "")

            txtProjectDB.Path = Config.GetRegistryKey(RegRoot, "ProjectDB", "")

            Users = Config.GetUserObjects
            Workers = Config.GetWorkerObjects

            ' The grids edit these same list objects in place, and SetUserObjects and
            ' SetWorkerObjects write those objects back.
            GridUsers.ItemsSource = Users
            GridWorkers.ItemsSource = Workers

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Zugriffsfehler")
            Close()
        End Try
    End Sub

    Private Sub Save()
        Try
            ' All paths are stored as REG_SZ values, in the same names that Load reads.
            SetRegistryKey(RegRoot, "destNewLK", txtdestNewLK.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "destNewPB", txtdestNewPB.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "destNewWSC", txtdestNewWSC.Path, RegistryValueKind.String)

            SetRegistryKey(RegRoot, "dirAngebot", txtdirAngebot.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "dirMatList", txtdirMatList.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "dirPB", txtdirPB.Path, RegistryValueKind.String)

            SetRegistryKey(RegRoot, "srcDBWorkers", txtsrcDBWorkers.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "srcTAExcelSheet", txtsrcTAExcelSheet.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "srcTermin", txtsrcTermin.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "srcWorkDB", txtsrcWorkDB.Path, RegistryValueKind.String)

            SetRegistryKey(RegRoot, "srcWSCAD", txtsrcWSCAD.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "srcWSCDB", txtsrcWSCDB.Path, RegistryValueKind.String)
            SetRegistryKey(RegRoot, "srcWSCVorl", txtsrcWSCVorl.Path, RegistryValueKind.String)

            SetRegistryKey(RegRoot, "ProjectDB", txtProjectDB.Path, RegistryValueKind.String)

            ' DeleteRegistryKey swallows its own exceptions. A failed write in SetRegistryKey
            ' reaches this handler.
            SetUserObjects()
            SetWorkerObjects()

            ' Rebinding to the lists shows the data in the state that was just written.
            GridUsers.ItemsSource = Users
            GridWorkers.ItemsSource = Workers

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Zugriffsfehler")
            Close()
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the Users subtree from scratch, so entries removed or reordered in the grid leave
    ''' no stale numbered keys behind.
    ''' </summary>
    Private Sub SetUserObjects()
        For Each name As String In Config.EnumRegistryKeys(RegRoot & "Users")
            DeleteRegistryKey(RegRoot & "Users", name)
        Next

        ' Removing Users itself also clears any values stored directly on it before the list is
        ' rewritten.
        DeleteRegistryKey(RegRoot, "Users")

        ' c starts at 0, so three users are written to Users\1, Users\2 and Users\3. The keys are
        ' numbered by list position, not by any field of the user.
        Dim c As Integer
        For Each User As Employee In Users
            c += 1
            ' The empty value name writes the key's default value, which holds the user's name.
            SetRegistryKey(RegRoot & "Users\" & CStr(c), "", User.Name, RegistryValueKind.String)
            SetRegistryKey(RegRoot & "Users\" & CStr(c), "Initials", User.Initials, RegistryValueKind.String)
            SetRegistryKey(RegRoot & "Users\" & CStr(c), "Login", User.Login, RegistryValueKind.String)
            SetRegistryKey(RegRoot & "Users\" & CStr(c), "EMail", User.EMail, RegistryValueKind.String)
            SetRegistryKey(RegRoot & "Users\" & CStr(c), "Rights", User.Rights, RegistryValueKind.DWord)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same delete-then-renumber scheme as SetUserObjects, applied to the Workers subtree.
    ''' </summary>
    Private Sub SetWorkerObjects()
        For Each name As String In Config.EnumRegistryKeys(RegRoot & "Workers")
            DeleteRegistryKey(RegRoot & "Workers", name)
        Next

        DeleteRegistryKey(RegRoot, "Workers")

        Dim c As Integer
        For Each Worker As Worker In Workers
            c += 1
            SetRegistryKey(RegRoot & "Workers\" & CStr(c), "", Worker.Name, RegistryValueKind.String)
            SetRegistryKey(RegRoot & "Workers\" & CStr(c), "ID", Worker.ID, RegistryValueKind.DWord)
            SetRegistryKey(RegRoot & "Workers\" & CStr(c), "Cost", Worker.Cost, RegistryValueKind.DWord)
            ' Abteilung is stored under the value name "Type".
            SetRegistryKey(RegRoot & "Workers\" & CStr(c), "Type", Worker.Abteilung, RegistryValueKind.DWord)
        Next
    End Sub

    ''' <summary>
    ''' CreateSubKey also creates missing parent keys. A path outside the two hives is ignored, and
    ''' errors reach the caller.
    ''' </summary>
    Private Shared Sub SetRegistryKey(strKey As String, strValue As String, NewValue As Object, Kind As RegistryValueKind)
        Dim RegKey As RegistryKey

        If strKey.IndexOf("HKEY_LOCAL_MACHINE\") = 0 Then
            'Open the key in Local Maschine. It will be automatically created if this key does not exist
            RegKey = Registry.LocalMachine.CreateSubKey(strKey.Substring(19))
        ElseIf strKey.IndexOf("HKEY_CURRENT_USER\") = 0 Then
            'Open the key in in Current user. It will be automatically created if this key does not exist
            RegKey = Registry.CurrentUser.CreateSubKey(strKey.Substring(18))
        Else
            ' The value is silently not written here.
            Return
        End If

        Try
            RegKey.SetValue(strValue, NewValue, Kind)     'Sets the Value.
        Finally
            ' The key handle is closed even when SetValue throws, and the exception still reaches
            ' the caller.
            RegKey.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes strSubKey and everything beneath it. Any failure is swallowed, including a missing
    ''' parent key (OpenSubKey returns Nothing) or a missing subkey, so the rebuild carries on.
    ''' </summary>
    Private Shared Sub DeleteRegistryKey(strKey As String, strSubKey As String)
        Try
            Dim RegKey As RegistryKey

            If strKey.IndexOf("HKEY_LOCAL_MACHINE\") = 0 Then
                'Open the key in Local Maschine.
                RegKey = Registry.LocalMachine.OpenSubKey(strKey.Substring(19), True)
            ElseIf strKey.IndexOf("HKEY_CURRENT_USER\") = 0 Then
                'Open the key in in Current user.
                RegKey = Registry.CurrentUser.OpenSubKey(strKey.Substring(18), True)
            Else
                Return
            End If

            Try
                RegKey.DeleteSubKeyTree(strSubKey)
            Finally
                ' The Nothing check covers a parent key that could not be opened.
                If RegKey IsNot Nothing Then RegKey.Close()
            End Try

        Catch ex As Exception
        End Try
    End Sub
End Class
