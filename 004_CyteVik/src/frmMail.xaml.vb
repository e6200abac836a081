Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MsgReader

Public Class frmMail
    Inherits WindowBase

    ''' <summary>
    ''' Project whose messages fill the tree; when it is Nothing, Fill returns at once and the
    ''' window stays empty.
    ''' </summary>
    Private m_Project As Project
    ''' <summary>
    ''' Paths of the files written to the temp folder for preview or opening, deleted in
    ''' frmMail_Closed. The same path can be added more than once, since each selection adds it
    ''' again.
    ''' </summary>
    Private tempFiles As Generic.List(Of String)

    ''' <summary>
    ''' Tree layout. The filter radio buttons carry these values in their Tag, and Fill receives
    ''' them.
    ''' </summary>
    Enum SortMode
        Normal
        Day
        Sender
    End Enum

    Sub New(project As Project)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        tempFiles = New Generic.List(Of String)
        m_Project = project
        ' The default Title stays unless a project with a name is given.
        If m_Project IsNot Nothing AndAlso m_Project.Name IsNot Nothing Then Title = m_Project.Name
        ' The window opens with the flat, date-ordered list.
        Fill(frmMail.SortMode.Normal)
    End Sub

    ''' <summary>
    ''' Header for the flat layout: the sender in bold, then the long date and the subject, each
    ''' indented by 5. An empty display name falls back to the e-mail address.
    ''' </summary>
    Private Function GenerateHeader(Obj As MsgReader.Outlook.Storage.Message) As Object
        Dim Result As New StackPanel()
        Result.Children.Add(New TextBlock() With {.Text = IIf(Obj.Sender.DisplayName = "", Obj.Sender.Email, Obj.Sender.DisplayName),
                                                  .Margin = New Thickness(0, 5, 0, 0), .FontWeight = FontWeights.Bold})
        Result.Children.Add(New TextBlock() With {.Text = Obj.SentOn.Value.LocalDateTime.ToLongDateString(),
                                             .Margin = New Thickness(5, 0, 0, 0)})
        Result.Children.Add(New TextBlock() With {.Text = Obj.Subject,
                                                  .Margin = New Thickness(5, 0, 0, 0)})

        Return Result
    End Function

    ''' <summary>
    ''' Used under sender groups, so the sender line is dropped and the date takes the bold top
    ''' line.
    ''' </summary>
    Private Function GenerateHeaderPerson(Obj As MsgReader.Outlook.Storage.Message) As Object
        Dim Result As New StackPanel()
        Result.Children.Add(New TextBlock() With {.Text = Obj.SentOn.Value.LocalDateTime.ToLongDateString(),
                                             .Margin = New Thickness(0, 5, 0, 0), .FontWeight = FontWeights.Bold})
        Result.Children.Add(New TextBlock() With {.Text = Obj.Subject,
                                                  .Margin = New Thickness(5, 0, 0, 0)})

        Return Result
    End Function

    ''' <summary>
    ''' Used under day groups, so the date line is dropped and only sender and subject remain.
    ''' </summary>
    Private Function GenerateHeaderDay(Obj As MsgReader.Outlook.Storage.Message) As Object
        Dim Result As New StackPanel()
        Result.Children.Add(New TextBlock() With {.Text = IIf(Obj.Sender.DisplayName = "", Obj.Sender.Email, Obj.Sender.DisplayName),
                                                  .Margin = New Thickness(0, 5, 0, 0), .FontWeight = FontWeights.Bold})
        Result.Children.Add(New TextBlock() With {.Text = Obj.Subject,
                                             .Margin = New Thickness(5, 0, 0, 0)})

        Return Result
    End Function

    ''' <summary>
    ''' Rebuilds the tree in the chosen layout. The message list is loaded on a worker thread
    ''' through Task.Run, and the tree is touched only after the Await, back on the UI thread. Each
    ''' message node keeps its Message in Tag and gets one child per attachment that keeps its
    ''' Attachment in Tag. The selection and context-menu handlers depend on these Tag types. Group
    ''' nodes get no Tag.
    ''' </summary>
    Private Async Sub Fill(Mode As SortMode)
        If m_Project Is Nothing Then Exit Sub
        Try
            ' Busy cursor while loading; the Finally resets it even when loading or building
            ' throws.
            Mouse.OverrideCursor = Cursors.AppStarting
            Tree.DisposeAndClear()
            Dim list As Generic.List(Of MsgReader.Outlook.Storage.Message) = Await Task.Run(Function() m_Project.GetMsgList())
            Select Case Mode
                Case SortMode.Normal
                    ' Ascending by SentOn, so the oldest message is at the top.
                    For Each msg As MsgReader.Outlook.Storage.Message In list.OrderBy(Function(k) k.SentOn)
                        Dim msgItm As New TreeViewItem()
                        msgItm.Header = GenerateHeader(msg)
                        msgItm.Tag = msg
                        For Each att As MsgReader.Outlook.Storage.Attachment In msg.Attachments
                            Dim attItm As New TreeViewItem()
                            attItm.Header = att.FileName
                            attItm.Tag = att
                            msgItm.Items.Add(attItm)
                        Next
                        Tree.Items.Add(msgItm)
                    Next
                Case SortMode.Day
                    ' Sorting before grouping keeps each day's messages in time order, because
                    ' GroupBy keeps source order. The key is the short date of local time, so
                    ' mails at 09:00 and 17:30 on the same local day share one group. grp.First
                    ' supplies the long-date header.
                    For Each grp In list.OrderBy(Function(k) k.SentOn).GroupBy(Function(l) l.SentOn.Value.LocalDateTime.ToShortDateString())
                        Dim grpItm As New TreeViewItem()
                        grpItm.Header = New TextBlock() With {.Text = grp.First.SentOn.Value.LocalDateTime.ToLongDateString(), .FontWeight = FontWeights.Bold}
                        For Each msg As MsgReader.Outlook.Storage.Message In grp
                            Dim msgItm As New TreeViewItem()
                            msgItm.Header = GenerateHeaderDay(msg)
                            msgItm.Tag = msg
                            For Each att As MsgReader.Outlook.Storage.Attachment In msg.Attachments
                                Dim attItm As New TreeViewItem()
                                attItm.Header = att.FileName
                                attItm.Tag = att
                                msgItm.Items.Add(attItm)
                            Next
                            grpItm.Items.Add(msgItm)
                        Next
                        Tree.Items.Add(grpItm)
                    Next
                Case SortMode.Sender
                    ' Same key rule as the headers: display name, else e-mail address. One sender
                    ' seen once with and once without a display name therefore forms two groups.
                    ' Groups appear in the order of each sender's earliest message.
                    For Each grp In list.OrderBy(Function(k) k.SentOn).GroupBy(Function(l) If(l.Sender.DisplayName = "", l.Sender.Email, l.Sender.DisplayName))
                        Dim grpItm As New TreeViewItem()
                        grpItm.Header = New TextBlock() With {.Text = grp.Key, .FontWeight = FontWeights.Bold}
                        For Each msg As MsgReader.Outlook.Storage.Message In grp
                            Dim msgItm As New TreeViewItem()
                            msgItm.Header = GenerateHeaderPerson(msg)
                            msgItm.Tag = msg
                            For Each att As MsgReader.Outlook.Storage.Attachment In msg.Attachments
                                Dim attItm As New TreeViewItem()
                                attItm.Header = att.FileName
                                attItm.Tag = att
                                msgItm.Items.Add(attItm)
                            Next
                            grpItm.Items.Add(msgItm)
                        Next
                        Tree.Items.Add(grpItm)
                    Next
            End Select
        Catch ex As Exception
            ' A failure reports the error and leaves whatever part of the tree was already added.
            ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Shows the selected node in Web: message bodies as HTML, listed attachment types through a
    ''' temp file, and a blank page for other attachments.
    ''' </summary>
    Private Sub Tree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles Tree.SelectedItemChanged
        If Tree.SelectedItem Is Nothing Then Web.Navigate("about:blank") : Exit Sub
        ' Group nodes have no Tag, so neither branch runs and the previous page stays visible.
        Dim Obj = CType(Tree.SelectedItem, TreeViewItem).Tag
        If TypeOf (Obj) Is MsgReader.Outlook.Storage.Message Then
            Dim msg As MsgReader.Outlook.Storage.Message = Obj
            If msg.BodyHtml Is Nothing Then
                ' A plain-text body is wrapped in a minimal UTF-8 page, with CRLF line breaks
                ' turned into <br />.
                Web.NavigateToString("<html><head><meta http-equiv='Content-Type' content='text/html;charset=UTF-8'></head><body>" & msg.BodyText.Replace(vbCrLf, "<br />") & "</body></html>")
            Else
                ' The charset meta tag is inserted only where the body contains the exact
                ' lowercase text "<head>".
                Web.NavigateToString(msg.BodyHtml.Replace("<head>", "<head><meta http-equiv='Content-Type' content='text/html;charset=UTF-8'>"))
            End If
        ElseIf TypeOf (Obj) Is MsgReader.Outlook.Storage.Attachment Then
            Dim att As MsgReader.Outlook.Storage.Attachment = Obj
            ' GetExtension returns the extension with its dot, e.g. ".pdf", and that is what is
            ' searched for in this string.
            Dim DirectlyOpen As String = ".jpg.jpeg.png.gif.tif.tiff.pdf.txt.htm.html"
            ' GetFileName drops any directory part, so the file lands directly in the temp folder.
            ' Attachments with the same name reuse one path.
            Dim tmpName As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(att.FileName))
            Dim ext As String = IO.Path.GetExtension(tmpName).ToLower

            If DirectlyOpen.Contains(ext) Then
                ' Added before writing, so the path is deleted on close even if the write or the
                ' navigation fails.
                tempFiles.Add(tmpName)
                ' The temp file may still be open in another program.
                Try
                    ' FileMode.Create truncates a file already at this path.
                    Dim stream = New IO.FileStream(tmpName, IO.FileMode.Create)
                    Dim bytes = att.Data
                    stream.Write(bytes, 0, bytes.Length)
                    stream.Close()
                    Web.Navigate(tmpName)
                Catch ex As Exception
                    ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
                End Try
            Else
                ' Other types are not previewed here; the context menu's Open passes them to the
                ' system.
                Web.Navigate("about:blank")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by all three filter buttons. Each button's Tag holds the SortMode for Fill. Checked
    ''' fires only for the newly checked button, so each switch triggers one rebuild.
    ''' </summary>
    Private Sub btnFilterNormal_Checked(sender As Object, e As RoutedEventArgs) Handles btnFilterNormal.Checked, btnFilterDay.Checked, btnFilterPerson.Checked
        Dim btn As RadioButton = sender
        Fill(btn.Tag)
    End Sub

    ''' <summary>
    ''' Only top-level nodes are iterated; ExpandSubtree also opens all of their descendants.
    ''' </summary>
    Private Sub btnExpand_Click(sender As Object, e As RoutedEventArgs) Handles btnExpand.Click
        For Each itm As TreeViewItem In Tree.Items
            itm.ExpandSubtree()
        Next
    End Sub

    ''' <summary>
    ''' Only top-level nodes are collapsed. Nested nodes keep their own IsExpanded, so they show up
    ''' expanded again when their parent reopens.
    ''' </summary>
    Private Sub btnCollapse_Click(sender As Object, e As RoutedEventArgs) Handles btnCollapse.Click
        For Each itm As TreeViewItem In Tree.Items
            itm.IsExpanded = False
        Next
    End Sub

    ''' <summary>
    ''' Deletes the temp files written by preview and Open. If a file is still held by another
    ''' program, the exception is swallowed, the file stays and the loop moves on.
    ''' </summary>
    Private Sub frmMail_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Tree.DisposeAndClear()

        For Each tmp As String In tempFiles
            Try
                If IO.File.Exists(tmp) Then IO.File.Delete(tmp)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sets up the menu by the selected node's Tag. A Message can be deleted but not saved, an
    ''' Attachment can be saved but not deleted, and a group node disables the whole menu.
    ''' </summary>
    Private Sub Tree_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles Tree.ContextMenuOpening
        If Tree.SelectedItem Is Nothing Then Tree.ContextMenu.IsEnabled = False : Exit Sub
        Tree.ContextMenu.IsEnabled = True

        Dim itm As TreeViewItem = Tree.SelectedItem

        If TypeOf (itm.Tag) Is MsgReader.Outlook.Storage.Message Then
            treeMnuSave.IsEnabled = False
            treeMnuDel.IsEnabled = True
        ElseIf TypeOf (itm.Tag) Is MsgReader.Outlook.Storage.Attachment Then
            treeMnuSave.IsEnabled = True
            treeMnuDel.IsEnabled = False
        Else : Tree.ContextMenu.IsEnabled = False : End If
    End Sub

    ''' <summary>
    ''' Writes the message or attachment to the temp folder and opens it with the program tied to
    ''' its extension. Unlike the preview, any extension is allowed here.
    ''' </summary>
    Private Sub treeMnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles treeMnuOpen.Click
        Dim itm As TreeViewItem = Tree.SelectedItem

        If TypeOf (itm.Tag) Is MsgReader.Outlook.Storage.Message Then
            Try
                Dim msg As MsgReader.Outlook.Storage.Message = itm.Tag
                Dim tmpName As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(msg.FileName))
                ' Any earlier copy is removed before msg.Save writes the message to this path.
                If IO.File.Exists(tmpName) Then IO.File.Delete(tmpName)
                tempFiles.Add(tmpName)
                msg.Save(tmpName)
                Dim proc As New Process()
                proc.StartInfo.Verb = "open"
                proc.StartInfo.FileName = tmpName
                proc.Start()
            Catch ex As Exception
                ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
            End Try
        ElseIf TypeOf (itm.Tag) Is MsgReader.Outlook.Storage.Attachment Then
            Try
                Dim att As MsgReader.Outlook.Storage.Attachment = itm.Tag
                Dim tmpName As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(att.FileName))
                tempFiles.Add(tmpName)
                Dim stream = New IO.FileStream(tmpName, IO.FileMode.Create)
                Dim bytes = att.Data
                stream.Write(bytes, 0, bytes.Length)
                stream.Close()
                Dim proc As New Process()
                proc.StartInfo.Verb = "open"
                proc.StartInfo.FileName = tmpName
                proc.Start()
            Catch ex As Exception
                ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
            End Try
        End If
    End Sub

    Private Sub treeMnuView_Click(sender As Object, e As RoutedEventArgs) Handles treeMnuView.Click

    End Sub

    ''' <summary>
    ''' Lets the user save an attachment anywhere. The dialog is preset with its name and a filter
    ''' built from its extension, e.g. "report.xlsx" gives "Default|*.xlsx".
    ''' </summary>
    Private Sub treeMnuSave_Click(sender As Object, e As RoutedEventArgs) Handles treeMnuSave.Click
        Dim itm As TreeViewItem = Tree.SelectedItem

        If TypeOf (itm.Tag) Is MsgReader.Outlook.Storage.Attachment Then
            Try
                Dim att As MsgReader.Outlook.Storage.Attachment = itm.Tag
                Dim tmpName As String = att.FileName
                Dim dlg As New Microsoft.Win32.SaveFileDialog()
                dlg.FileName = tmpName
                dlg.Filter = "Default|*" & IO.Path.GetExtension(tmpName)
                ' ShowDialog returns True only on confirm; a cancel writes nothing.
                If dlg.ShowDialog(Me) Then
                    tmpName = dlg.FileName
                    Dim stream = New IO.FileStream(tmpName, IO.FileMode.Create)
                    Dim bytes = att.Data
                    stream.Write(bytes, 0, bytes.Length)
                    stream.Close()
                End If
            Catch ex As Exception
                ErrorMsg.Show(ex, "Fehler beim Speichern")
            End Try
        End If
    End Sub

    Private Sub treeMnuDel_Click(sender As Object, e As RoutedEventArgs) Handles treeMnuDel.Click

    End Sub

    ''' <summary>
    ''' Prints whatever Web is currently showing, chosen by the runtime type name of its document.
    ''' The calls are late-bound: a PDF document opens its own print dialog, and an HTML document
    ''' runs its "Print" command with the dialog shown. Any other document is ignored.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        Dim Obj = Web.Document
        ' Document is Nothing while no page is loaded.
        If Obj Is Nothing Then Exit Sub
        Select Case TypeName(Obj)
            Case "IAcroAXDocShim", "AcroPDF"
                Obj.PrintWithDialog
            Case "HTMLDocumentClass"
                Obj.execCommand("Print", True, Nothing)
        End Select
    End Sub
End Class
