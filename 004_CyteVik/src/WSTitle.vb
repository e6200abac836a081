' Reads the main window title of the CAD process and parses a project id, current file, file group
' and page URI out of it, and can post WM_CLOSE to a process's main window. Every member is shared
' and keeps no state, and each process lookup uses only the first process returned for the name.
' The FromActiveWindow methods try the active CadEditor first, then parse the window title, then
' try the last active CadEditor.
Imports Teldatra.CadLib.WSDataObject

Public Class WSTitle

    Private Const WM_CLOSE As UInteger = &H10UI

    Public Shared Sub Close(ByVal strProcess As String)
        Try
            Dim oProcess() As Process = Process.GetProcessesByName(strProcess)
            If oProcess.Count > 0 Then
                ' PostMessage queues the close request and returns without waiting; when no
                ' process matches nothing is sent, and any exception is swallowed.
                Native.PostMessage(oProcess(0).MainWindowHandle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)

            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Function GetTitle() As String
        Return GetProcessTitle(Config.CadProcessName)
    End Function

    Public Shared Function GetProcessTitle(strProcess As String) As String
        Try
            Dim oProcess() As Process = Process.GetProcessesByName(strProcess)
            If oProcess.Count > 0 Then
                ' The title is returned only when bit &H20000000 of the window style is clear;
                ' otherwise, when no process matches, or on any exception, the result is Nothing.
                If (Native.GetWindowLong(oProcess(0).MainWindowHandle, Native.WindowLongFlags.GWL_STYLE) And &H20000000) = 0 Then
                    Return oProcess(0).MainWindowTitle
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    Public Shared Function GetProjectId(strTitle As String) As String

        If strTitle IsNot Nothing Then
            Dim KeyStart As Integer
            ' The scan starts at index 9, so digits in the first nine characters are ignored, and
            ' KeyStart = 0 can safely mean "not found". A digit run that reaches the end of the
            ' title is never returned, so the result is empty. Example: "CAD Proj 4711 [x" returns
            ' "4711". Titles of ten characters or fewer give an empty string.
            For i As Integer = 9 To strTitle.Length - 1
                If KeyStart = 0 AndAlso strTitle.Substring(i, 1).IsNumber Then KeyStart = i
                If KeyStart > 0 AndAlso Not strTitle.Substring(i, 1).IsNumber Then
                    Return strTitle.Substring(KeyStart, i - KeyStart)
                End If
            Next
        End If

        Return String.Empty
    End Function

    Public Shared Function GetProject() As Project
        Dim strTitle As String = WSTitle.GetTitle
        If strTitle IsNot Nothing Then
            Return GetProject(strTitle)
        End If
        Return Nothing
    End Function

    Public Shared Function GetProjectFromActiveWindow() As Project

        Dim ce As CadEditor = CadEditor.GetActiveWindow

        If ce IsNot Nothing Then
            Return ce.CurrentProject
        Else
            Dim strTitle As String = WSTitle.GetTitle
            If strTitle IsNot Nothing Then
                ' Once a title exists, its parse result is returned even if it is Nothing, so the
                ' last active window is not tried.
                Return GetProject(strTitle)
            End If

            ce = CadEditor.GetLastActiveWindow

            If ce IsNot Nothing Then
                Return ce.CurrentProject
            Else

                Return Nothing
            End If
        End If

    End Function

    Public Shared Function GetProject(strTitle As String) As Project
        strTitle = GetProjectId(strTitle)
        ' IsNumeric rejects the empty string returned when no id was found.
        If IsNumeric(strTitle) Then
            Return New Project(Integer.Parse(strTitle))
        End If

        Return Nothing
    End Function

    Public Shared Function GetCurrentFile(strTitle As String) As String
        If strTitle IsNot Nothing Then
            Dim KeyStart As Integer = strTitle.IndexOf("[")
            If KeyStart > 0 Then
                ' Skips the "[" and the character after it. A "[" at index 0 is treated as absent.
                ' Example: "X [ Plan   Bl.3]" leaves "Plan   Bl.3]", so the method returns
                ' "Plan.3".
                strTitle = strTitle.Substring(KeyStart + 2)
                KeyStart = strTitle.IndexOf("]"c)
                If KeyStart > 0 Then
                    Return strTitle.Substring(0, KeyStart).Replace("   Bl.", ".")
                End If
            End If
        End If

        Return String.Empty
    End Function

    Public Shared Function GetCurrentFileFromActiveWindow() As String
        Dim ce As CadEditor = CadEditor.GetActiveWindow
        ' An active editor without a page returns Nothing without trying the title or the last
        ' active window.
        If ce IsNot Nothing Then
            If ce.Page IsNot Nothing Then
                Return ce.Page.Name
            End If

        Else
            Dim strTitle As String = GetCurrentFile(GetTitle())
            If Not String.IsNullOrEmpty(strTitle) Then
                Return strTitle
            End If

            ce = CadEditor.GetLastActiveWindow

            If ce IsNot Nothing Then
                If ce.Page IsNot Nothing Then
                    Return ce.Page.Name
                End If

            End If
        End If
        Return Nothing
    End Function

    Public Shared Function GetFileGroup(ByVal strTitle As String) As String
        If strTitle IsNot Nothing Then
            Dim i As Integer = strTitle.IndexOf("[")
            If i > 0 Then
                strTitle = strTitle.Substring(i + 2)
                ' Uses the last "." after the bracket. With "Plan   Bl.3]" the text before it is
                ' "Plan   Bl", and the method returns "Plan".
                i = strTitle.LastIndexOf("."c)
                If i > 0 Then
                    Return strTitle.Substring(0, i).Replace("   Bl", "")
                End If
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns complete PageUri from Title of CAd Page, else Page Uri is invalid with empty String
    ''' </summary> 
    Public Shared Function GetPageUri(strTitle As String) As PageUri
        If strTitle IsNot Nothing Then
            Dim i As Integer = strTitle.LastIndexOf("."c)
            If i > 0 Then
                ' The piece keeps the dot. From "...Bl.3]" the URI text is ".3". A dot at index 0
                ' or a missing "]" after it yields an empty, invalid URI.
                strTitle = strTitle.Substring(i)
                i = strTitle.IndexOf("]"c)
                If i > 0 Then
                    Return New PageUri(strTitle.Substring(0, i))
                End If
            End If
        End If
        Return New PageUri(String.Empty)
    End Function

    ''' <summary>
    ''' Returns complete PageUri of CAD-Page in Active window or from the window title as Backup
    ''' Else Returns invalid Uri.
    ''' </summary>
    Public Shared Function GetPageUriFromActiveWindow() As PageUri

        Dim ce As CadEditor = CadEditor.GetActiveWindow()

        ' As with the file lookup, an active editor without a page returns an invalid URI rather
        ' than falling back.
        If ce IsNot Nothing Then
            If ce.Page IsNot Nothing Then
                Return ce.Page.Id
            End If
        Else
            Dim pageUri As PageUri = GetPageUri(GetTitle)
            If Not pageUri.IsInvalid Then
                Return pageUri
            End If

            ce = CadEditor.GetLastActiveWindow
            If ce IsNot Nothing Then
                If ce.Page IsNot Nothing Then
                    Return ce.Page.Id
                End If
            End If
        End If

        Return New PageUri(String.Empty)
    End Function

End Class
