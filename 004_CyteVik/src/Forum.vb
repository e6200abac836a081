' Opens the forum start page or a keyword search, both through one private launcher that parses
' the address and starts a process with the "open" verb on it.
Imports System.Windows

Public Class Forum
    Const Domain As String = "http://www.teldatra.example/forum"
    Const SearchUri As String = "http://www.teldatra.example/forum/search.php?keywords="


    Public Shared Sub ShowForum()
        StartUri(Domain)
    End Sub

    Public Shared Sub Search(ByVal Text As String)
        ' The text is URL-encoded so spaces and symbols stay inside the keywords value.
        StartUri(SearchUri & Net.WebUtility.UrlEncode(Text))
    End Sub

    Private Shared Sub StartUri(ByVal Uri As String)
        Dim uriToLaunch As New System.Uri(Uri)
        If uriToLaunch IsNot Nothing Then
            Dim p As New System.Diagnostics.Process()
            p.StartInfo.Verb = "open"
            p.StartInfo.FileName = uriToLaunch.AbsoluteUri
            p.Start()

        End If
    End Sub

End Class
