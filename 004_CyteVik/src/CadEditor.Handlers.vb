' Binds the editor's commands to their handlers and feeds the command line. Before working on
' files, the handlers call TrySave, and they stop when it fails. The handlers that rewrite other
' pages load each page file of the group, change it, save it back, and finish with ReloadFromFile
' so the shown page matches the disk. Navigation puts the m_Pages enumerator on the shown page
' before moving it, then loads the new page. Zip, print and mail handlers work on the project's
' DrawingSource. Script and command-line work goes through m_Compiler and txtInput's interpreter,
' whose output is appended to txtOutput.
Imports System.IO
Imports System.IO.Compression
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' The handlers of the CadEditorCommands and the command line of the editor.
''' </summary>
Partial Public Class CadEditor

    Private Sub AddBindings()
        ' Each binding is added to the window's CommandBindings, so a command reaches its handler
        ' from any focused element inside the editor window.
        Dim Bind = Sub(Command As ICommand, Handler As ExecutedRoutedEventHandler) CommandBindings.Add(New CommandBinding(Command, Handler))
        Bind(ApplicationCommands.Save, Sub(s, e) Save())
        Bind(ApplicationCommands.Close, Sub(s, e) Close())
        Bind(CadEditorCommands.NewWindow, AddressOf NewWindow_Executed)
        ' The move is passed as a function so it runs only after MovePage has saved and
        ' synchronised the enumerator.
        Bind(CadEditorCommands.Previous, Sub(s, e) MovePage(Function() m_Pages.MovePrevious))
        Bind(CadEditorCommands.Next, Sub(s, e) MovePage(Function() m_Pages.MoveNext))
        Bind(CadEditorCommands.First, Sub(s, e) MovePage(Function() m_Pages.MoveFirst))
        Bind(CadEditorCommands.Last, Sub(s, e) MovePage(Function() m_Pages.MoveLast))
        Bind(CadEditorCommands.PreviousId, Sub(s, e) GotoId(-1))
        Bind(CadEditorCommands.NextId, Sub(s, e) GotoId(1))
        Bind(CadEditorCommands.Goto, AddressOf Goto_Executed)
        Bind(CadEditorCommands.Execute, AddressOf Execute_Executed)
        Bind(CadEditorCommands.SetMouseTool, AddressOf SetMouseTool_Executed)
        Bind(CadEditorCommands.UpdateVariables, AddressOf UpdateVariables_Executed)
        Bind(CadEditorCommands.TakeSnapshot, AddressOf TakeSnapshot_Executed)
        Bind(CadEditorCommands.RestoreSnapshot, AddressOf RestoreSnapshot_Executed)
        Bind(CadEditorCommands.MoveDataPoints, AddressOf MoveDataPoints_Executed)
        Bind(CadEditorCommands.ImportImage, AddressOf ImportImage_Executed)
        Bind(CadEditorCommands.CreatePdfFromPage, Sub(s, e) PrintPages(True, True))
        Bind(CadEditorCommands.CreatePdf, Sub(s, e) PrintPages(False, True))
        Bind(CadEditorCommands.CreateEMail, AddressOf CreateEMail_Executed)
        Bind(CadEditorCommands.PrintPage, AddressOf PrintPage_Executed)
        Bind(CadEditorCommands.Print, Sub(s, e) PrintPages(False, False))
        ' Moves the page by one number. MoveCurrentPage rejects a target below 1, so on page 1
        ' MovePageBackward does nothing.
        Bind(CadEditorCommands.MovePageForward, Sub(s, e) MoveCurrentPage(CurrentNumber + 1))
        Bind(CadEditorCommands.MovePageBackward, Sub(s, e) MoveCurrentPage(CurrentNumber - 1))
        Bind(CadEditorCommands.MovePageTo, AddressOf MovePageTo_Executed)
        ' One Nothing entry means a single empty page.
        Bind(CadEditorCommands.CreateNew, Sub(s, e) InsertPages({Nothing}))
        ' The page is saved first, so the duplicate copies the file with the current edits in it.
        Bind(CadEditorCommands.Duplicate, Sub(s, e) If TrySave() Then InsertPages({m_CurrentFile}))
        Bind(CadEditorCommands.RenameId, AddressOf RenameId_Executed)
        Bind(CadEditorCommands.CheckOut, AddressOf CheckOut_Executed)
        Bind(CadEditorCommands.ShowHelp, AddressOf ShowHelp_Executed)
        Bind(CadEditorCommands.ExportToZip, AddressOf ExportToZip_Executed)
        Bind(CadEditorCommands.ImportFromZip, AddressOf ImportFromZip_Executed)
        Bind(CadEditorCommands.OpenFileExplorer, Sub(s, e) ShowFileExplorer())
        Bind(CadEditorCommands.RenameWireText, AddressOf RenameWireText_Executed)
        Bind(CadEditorCommands.AddMarkedPages, AddressOf AddMarkedPages_Executed)
        Bind(CadEditorCommands.OpenProjectFile, AddressOf OpenProjectFile_Executed)
        Bind(CadEditorCommands.ShowForum, Sub(s, e) Forum.ShowForum())
        Bind(CadEditorCommands.SetByte, AddressOf SetByte_Executed)
        ' The parameter gives the amount, defaulting to "10". Shrink puts a minus sign in front,
        ' so a parameter of 5 sends "Stretch -5" to the interpreter.
        Bind(CadEditorCommands.Stretch, Sub(s, e) RunCommand("Stretch " & If(e.Parameter, "10").ToString))
        Bind(CadEditorCommands.Shrink, Sub(s, e) RunCommand("Stretch -" & If(e.Parameter, "10").ToString))
        Bind(CadEditorCommands.OpenLabelCreator, Sub(s, e) ShowLabelCreator())
    End Sub

#Region "Navigation"

    ''' <summary>
    ''' Saves or drops the changes, then moves the page enumerator and shows its page. The page
    ''' stays when there is no page in that direction.
    ''' </summary>
    Private Sub MovePage(Move As Func(Of Boolean))
        If Not TrySave() Then Exit Sub
        ' The move starts from the page on screen, wherever another handler may have left the
        ' enumerator.
        m_Pages.MoveTo(Page.Id)
        If Move() Then
            LoadPage(m_Pages.Current)
            Reload()
        End If
    End Sub

    ''' <summary>
    ''' The parameter is the page to go to (a PageUri, or a page text such as "12a"); without one
    ''' the page is asked for.
    ''' </summary>
    Private Sub Goto_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Target As PageUri
        If TypeOf e.Parameter Is PageUri Then
            Target = DirectCast(e.Parameter, PageUri)
        Else
            ' A parameter that is not a PageUri is taken as page text. With no parameter at all,
            ' the user is asked.
            Dim Text As String = If(e.Parameter IsNot Nothing, e.Parameter.ToString, Nothing)
            ' The dialog appears only when no text was passed, pre-filled with the current page
            ' id. Cancelling it ends the command.
            If Text Is Nothing AndAlso Not New UserInput(Me).ShowDialog("Gehe zu", "Seite:", Page.Id.GetPageId, Text, UserInput.UserInputOptions.Default).GetValueOrDefault Then Exit Sub
            Try
                ' Text that does not parse as a page leaves the command silently through the catch
                ' below.
                Target = New PageUri(Text.Trim)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                Exit Sub
            End Try
        End If
        ' When the target is the shown page, nothing is saved or reloaded. Only a point carried by
        ' the target is marked.
        If Target.GetPageNumber = Page.Id.GetPageNumber AndAlso Target.GetPageId = Page.Id.GetPageId Then
            If Target.Point <> WSPoint.Zero Then preview.ViewModel.MarkPoint(Target.Point)
        ElseIf TrySave() Then
            ' If the target page does not exist, the message is shown and the editor stays on the
            ' page it has.
            If Not GotoPage(Target) Then
                Call New MessageBox(Me).ShowDialog("Gehe zu", "Die Seite " & Target.GetPageId & " gibt es nicht.", MessageBox.MessageBoxOptions.OKOnly)
            Else
                Reload()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Goes to the next (or previous) part with the id of the selected part, on this page or on
    ''' the following (preceding) pages.
    ''' </summary>
    Private Sub GotoId(Direction As Integer)
        Dim Part As WSPart = preview.ViewModel.LastSelection.OfType(Of WSPart).FirstOrDefault
        If Part Is Nothing OrElse Part.Id Is Nothing OrElse String.IsNullOrEmpty(Part.Id.Value) Then Exit Sub
        Dim Id As String = Part.Id.Value
        ' Parts are ordered by Position.ToLinear, so "next" means the nearest larger linear
        ' position and "previous" the nearest smaller one.
        Dim Position As Integer = Part.Position.ToLinear
        Dim Same = Function(p As WSPage) p.Children.OfType(Of WSPart).Where(Function(x) x.Id IsNot Nothing AndAlso x.Id.Value = Id).OrderBy(Function(x) x.Position.ToLinear).ToList
        ' Only positions strictly beyond the selected part count, so the selected part itself is
        ' never found again.
        Dim OnPage = Same(Page).Where(Function(x) If(Direction > 0, x.Position.ToLinear > Position, x.Position.ToLinear < Position)).ToList
        Dim Found As WSPart = If(Direction > 0, OnPage.FirstOrDefault, OnPage.LastOrDefault)
        If Found Is Nothing Then
            If Not TrySave() Then Exit Sub
            ' A separate enumerator walks the pages, so m_Pages moves only when a page with a
            ' match is found.
            Dim Search As PageEnumerator = m_Project.DrawingSource.GetPageEnumerator(m_FileGroup)
            Search.MoveTo(Page.Id)
            While If(Direction > 0, Search.MoveNext, Search.MovePrevious)
                Dim Parts = Same(m_Project.DrawingSource.Load(Search.Current, False))
                If Parts.Any Then
                    m_Pages.MoveTo(Search.CurrentKey)
                    LoadPage(m_Pages.Current)
                    ' The part is taken from the newly loaded Page, so the selection belongs to
                    ' the board's page: the first match going forward, the last going back. For
                    ' example, with three matches going back, the index is 2.
                    Found = Same(Page).ElementAt(If(Direction > 0, 0, Parts.Count - 1))
                    Exit While
                End If
            End While
        End If
        ' When no page in that direction holds the id, the selection and the page stay as they
        ' were.
        If Found IsNot Nothing Then
            preview.ViewModel.SetSelection(New ISelectable() {Found})
            preview.ViewModel.SetViewPort(Found)
        End If
    End Sub

    ''' <summary>
    ''' An empty editor on the same page.
    ''' </summary>
    Private Sub NewWindow_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Opens a second, independent editor window on the same project, file group and page.
        Dim Editor As New CadEditor(m_Project, m_FileGroup, Page.Id)
        Editor.Show()
    End Sub

#End Region

#Region "Pages"

    ''' <summary>
    ''' Gives the current page another number; the pages between move one place.
    ''' </summary>
    Private Sub MoveCurrentPage(Target As Integer)
        ' A target below 1 is rejected before anything is saved.
        If Target < 1 OrElse Not TrySave() Then Exit Sub
        Try
            ' The page number lives in the file extension, so the page to show is built from the
            ' extension of the new path.
            Dim NewPath As String = PageFile.MovePage(m_CurrentFile, Target)
            ' The enumerator is invalidated because the page files have been renumbered under it.
            m_Pages.Invalidate()
            GotoPage(New PageUri(Path.GetExtension(NewPath)))
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Seite konnte nicht verschoben werden.")
        End Try
    End Sub

    Private Sub MovePageTo_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Target As Integer
        If New UserInput(Me).ShowDialog("Seite verschieben", "Neue Seitennummer:", CurrentNumber, Target, UserInput.UserInputOptions.NumericOnly).GetValueOrDefault Then
            MoveCurrentPage(Target)
        End If
    End Sub

    ''' <summary>
    ''' Puts pages right of the current page, in the given order: a copy of each file, or an empty
    ''' page of this page's format for Nothing. The pages after move on; the first new page is
    ''' shown. The files are read first, as the pages they name may be among those that move on.
    ''' </summary>
    Private Sub InsertPages(Files As IEnumerable(Of String))
        If Not TrySave() Then Exit Sub
        Try
            Dim Number As Integer = CurrentNumber
            ' ToList reads every source file before the first write, so sources that later move
            ' are still read with their original content.
            For Each Source As Byte() In Files.Select(Function(f) If(f Is Nothing, Nothing, IO.File.ReadAllBytes(f))).ToList
                ' Each new page is first written behind the highest number, then moved into place.
                ' For example, with pages 1 to 5 on page 3: the first copy is written as 6 and
                ' moved to 4; the second is written as 7 and moved to 5.
                Dim Last As Integer = PageFile.GetPages(m_CurrentFile).Max(Function(x) x.Id.GetPageNumber)
                Dim NewPath As String = PageFile.GetPath(m_CurrentFile, Last + 1)
                If Source Is Nothing Then
                    ' An empty page takes the format of the page being edited.
                    WSPage.CreateNew(Page).Save(NewPath)
                Else
                    IO.File.WriteAllBytes(NewPath, Source)
                End If
                Number += 1
                PageFile.MovePage(NewPath, Number)
            Next
            m_Pages.Invalidate()
            ' Shows the page right after the current one, which is the first inserted page.
            GotoPage(New PageUri(Path.GetExtension(PageFile.GetPath(m_CurrentFile, CurrentNumber + 1))))
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Seite konnte nicht eingefügt werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Copies of the pages marked in the file explorer, right of the current page.
    ''' </summary>
    Private Sub AddMarkedPages_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Without an open file explorer, the list is empty and the hint is shown.
        Dim Marked As List(Of PageFile) = If(m_FileExplorer IsNot Nothing, m_FileExplorer.MarkedFiles, New List(Of PageFile))
        If Marked.Count = 0 Then
            Call New MessageBox(Me).ShowDialog("Markierte Seiten hinzufügen", "Bitte zuerst Seiten im Dateifenster (F11) markieren.", MessageBox.MessageBoxOptions.OKOnly)
        Else
            InsertPages(Marked.Select(Function(x) x.Path).ToList)
        End If
    End Sub

    ''' <summary>
    ''' Writes the page variables of this page into every page of the file group.
    ''' </summary>
    Private Sub UpdateVariables_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If Not TrySave() Then Exit Sub
        Dim Variables = {TextParameters.Variable1, TextParameters.Variable2, TextParameters.Variable3, TextParameters.Variable4, TextParameters.Variable5,
                         TextParameters.Variable6, TextParameters.Variable7, TextParameters.Variable8, TextParameters.Variable9, TextParameters.Variable10}
        ' Only variables that have a text on this page are copied, and only the first text of
        ' each.
        Dim Values = Variables.Select(Function(v) New With {.Id = v, .Text = Page.GetWSTexts(v).FirstOrDefault}).Where(Function(x) x.Text IsNot Nothing).ToList
        Dim Count As Integer = 0
        Try
            For Each File In PageFile.GetPages(m_CurrentFile)
                Dim Other As WSPage = File.Page
                Dim Changed As Boolean = False
                For Each Value In Values
                    ' Only texts that differ are overwritten, so unchanged pages are neither saved
                    ' nor counted.
                    For Each OtherText In Other.GetWSTexts(Value.Id).Where(Function(x) x.Value <> Value.Text.Value)
                        OtherText.Value = Value.Text.Value
                        Changed = True
                    Next
                Next
                If Changed Then
                    Other.Save(File.Path)
                    Count += 1
                End If
            Next
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Variablen konnten nicht übernommen werden.")
        End Try
        ' This runs after the try, so after an error the count still reports the pages saved
        ' before it.
        txtOutput.AppendText("Variablen auf " & Count & " Seite(n) übernommen." & vbCrLf)
        ' The current page is one of the group's files, so it is reloaded from what was written.
        ReloadFromFile()
    End Sub

    ''' <summary>
    ''' Replaces an id on every page of the file group.
    ''' </summary>
    Private Sub RenameId_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Part As WSPart = preview.ViewModel.LastSelection.OfType(Of WSPart).FirstOrDefault
        Dim OldId As String = If(Part IsNot Nothing AndAlso Part.Id IsNot Nothing, Part.Id.Value, String.Empty)
        Dim NewId As String = Nothing
        ' The old id is pre-filled from the selected part but can be edited. Cancelling or leaving
        ' it empty ends the command.
        If Not New UserInput(Me).ShowDialog("Bezugname ersetzen", "Alter Bezugname:", OldId, OldId, UserInput.UserInputOptions.Default).GetValueOrDefault OrElse String.IsNullOrEmpty(OldId) Then Exit Sub
        If Not New UserInput(Me).ShowDialog("Bezugname ersetzen", "Neuer Bezugname für " & OldId & ":", OldId, NewId, UserInput.UserInputOptions.Default).GetValueOrDefault OrElse String.IsNullOrEmpty(NewId) Then Exit Sub
        If Not TrySave() Then Exit Sub
        Try
            For Each File In PageFile.GetPages(m_CurrentFile)
                Dim Other As WSPage = File.Page
                ' Only pages that hold a part with the old id are changed and saved.
                If Other.Children.OfType(Of WSPart).Any(Function(x) x.Id IsNot Nothing AndAlso x.Id.Value = OldId) Then
                    Other.ChangeId(OldId, NewId)
                    Other.Save(File.Path)
                End If
            Next
        Catch ex As Exception
            ErrorMsg.Show(ex, "Der Bezugname konnte nicht ersetzt werden.")
        End Try
        ReloadFromFile()
    End Sub

    ''' <summary>
    ''' Gives the selected wire cross-reference a new text on every page of the file group.
    ''' </summary>
    Private Sub RenameWireText_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Selected As WSWireText = preview.ViewModel.LastSelection.OfType(Of WSWireText).FirstOrDefault
        If Selected Is Nothing Then
            Call New MessageBox(Me).ShowDialog("Leitungsquerverweis umbenennen", "Bitte einen Leitungsquerverweis markieren.", MessageBox.MessageBoxOptions.OKOnly)
            Exit Sub
        End If
        Dim OldText As String = Selected.Value
        Dim NewText As String = Nothing
        If Not New UserInput(Me).ShowDialog("Leitungsquerverweis umbenennen", "Neuer Text für " & OldText & ":", OldText, NewText, UserInput.UserInputOptions.Default).GetValueOrDefault OrElse String.IsNullOrEmpty(NewText) Then Exit Sub
        If Not TrySave() Then Exit Sub
        Try
            For Each File In PageFile.GetPages(m_CurrentFile)
                Dim Other As WSPage = File.Page
                ' Only cross-references whose text equals the old text exactly are renamed.
                Dim Texts = Other.Children.OfType(Of WSWireText).Where(Function(x) x.Value = OldText).ToList
                If Texts.Any Then
                    Texts.ForEach(Sub(x) x.Value = NewText)
                    Other.Save(File.Path)
                End If
            Next
        Catch ex As Exception
            ErrorMsg.Show(ex, "Der Leitungsquerverweis konnte nicht umbenannt werden.")
        End Try
        ReloadFromFile()
    End Sub

#End Region

#Region "Project files"

    ''' <summary>
    ''' The snapshots lie in the drawing folder as Snap&lt;date&gt;.zip; SaveToZip leaves older
    ''' snapshots out of a new one.
    ''' </summary>
    Private Sub TakeSnapshot_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If Not TrySave() Then Exit Sub
        Try
            ' The file name carries the time to the second and matches the Snap*.zip filter that
            ' the restore dialog offers.
            Dim File As String = Path.Combine(m_Project.DrawingPath, "Snap" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
            m_Project.DrawingSource.SaveToZip(File)
            txtOutput.AppendText("Snapshot " & Path.GetFileName(File) & " angelegt." & vbCrLf)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Der Snapshot konnte nicht angelegt werden.")
        End Try
    End Sub

    Private Sub RestoreSnapshot_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.InitialDirectory = m_Project.DrawingPath, .Filter = "Snapshot (Snap*.zip)|Snap*.zip"}
        ' The overwrite question is asked only after a file has been chosen, because AndAlso
        ' short-circuits.
        If Dialog.ShowDialog(Me).GetValueOrDefault AndAlso
           New MessageBox(Me).ShowDialog("Snapshot wiederherstellen", "Die Zeichnungsdateien werden mit dem Stand von " & Path.GetFileName(Dialog.FileName) & " überschrieben. Fortfahren?", MessageBox.MessageBoxOptions.HasYes Or MessageBox.MessageBoxOptions.HasNo) = MessageBox.MessageBoxResult.Yes Then
            ExtractInto(Dialog.FileName, m_Project.DrawingPath)
        End If
    End Sub

    Private Sub ExportToZip_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If Not TrySave() Then Exit Sub
        Try
            Dim File As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), m_Project.ID & " - " & m_Project.Name & ".zip")
            m_Project.DrawingSource.SaveToZip(File)
            txtOutput.AppendText("Projekt nach " & File & " exportiert." & vbCrLf)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Das Projekt konnte nicht exportiert werden.")
        End Try
    End Sub

    Private Sub ImportFromZip_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Zip-Datei (*.zip)|*.zip"}
        If Dialog.ShowDialog(Me).GetValueOrDefault AndAlso
           New MessageBox(Me).ShowDialog("Projekt importieren", "Die Dateien aus " & Path.GetFileName(Dialog.FileName) & " überschreiben die Zeichnungsdateien. Fortfahren?", MessageBox.MessageBoxOptions.HasYes Or MessageBox.MessageBoxOptions.HasNo) = MessageBox.MessageBoxResult.Yes Then
            ExtractInto(Dialog.FileName, m_Project.DrawingPath)
        End If
    End Sub

    ''' <summary>
    ''' Writes every file of the zip into the folder, over the files there, and shows the page
    ''' again from its file.
    ''' </summary>
    Private Sub ExtractInto(ZipFileName As String, Folder As String)
        Try
            ' The archive is opened read-only. The Using block closes it even when an entry fails.
            Using Archive As ZipArchive = ZipFile.OpenRead(ZipFileName)
                Dim Root As String = Path.GetFullPath(Folder)
                ' Entries with an empty Name are folder entries and carry no file.
                For Each Entry In Archive.Entries.Where(Function(x) x.Name.Length > 0)
                    ' GetFullPath resolves ".." parts, so the check below compares the real target
                    ' path against the folder.
                    Dim Target As String = Path.GetFullPath(Path.Combine(Root, Entry.FullName))
                    ' Entries that would land outside the folder are left out.
                    If Not Target.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(Target))
                    ' True overwrites existing files. An error stops the loop, and the entries
                    ' already written stay written.
                    Entry.ExtractToFile(Target, True)
                Next
            End Using
            ReloadFromFile()
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die Zip-Datei konnte nicht entpackt werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the project as a zip onto the first removable drive.
    ''' </summary>
    Private Sub CheckOut_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The first removable drive that is ready is used; drives not ready, such as empty card
        ' readers, are skipped.
        Dim Drive As DriveInfo = DriveInfo.GetDrives.FirstOrDefault(Function(x) x.DriveType = DriveType.Removable AndAlso x.IsReady)
        If Drive Is Nothing Then
            Call New MessageBox(Me).ShowDialog("Projekt kopieren", "Es ist kein USB-Stick angeschlossen.", MessageBox.MessageBoxOptions.OKOnly)
            Exit Sub
        End If
        If Not TrySave() Then Exit Sub
        Try
            ' The zip is named after the project's ID and Name, in the drive's root folder.
            Dim File As String = Path.Combine(Drive.RootDirectory.FullName, m_Project.ID & " - " & m_Project.Name & ".zip")
            m_Project.DrawingSource.SaveToZip(File)
            txtOutput.AppendText("Projekt nach " & File & " kopiert." & vbCrLf)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Das Projekt konnte nicht kopiert werden.")
        End Try
    End Sub

    ''' <summary>
    ''' The project as a zip in the temp folder, attached to a new mail.
    ''' </summary>
    Private Sub CreateEMail_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If Not TrySave() Then Exit Sub
        Try
            Dim File As String = Path.Combine(Path.GetTempPath, m_Project.ID & " - " & m_Project.Name & ".zip")
            ' The zip goes to the temp folder, and that path is handed to MailTo as the
            ' attachment.
            m_Project.DrawingSource.SaveToZip(File)
            OutlookExtension.MailTo(m_Project, {File})
        Catch ex As Exception
            ErrorMsg.Show(ex, "Die E-Mail konnte nicht erstellt werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a document of the project folder with its program.
    ''' </summary>
    Private Sub OpenProjectFile_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.InitialDirectory = m_Project.ProjectPath}
        If Dialog.ShowDialog(Me).GetValueOrDefault Then
            Try
                ' Shell execute with the "open" verb starts the program registered for the file
                ' type.
                Process.Start(New ProcessStartInfo(Dialog.FileName) With {.UseShellExecute = True, .Verb = "open"})
            Catch ex As Exception
                ErrorMsg.Show(ex, "Die Datei konnte nicht geöffnet werden.")
            End Try
        End If
    End Sub

#End Region

#Region "Output"

    ''' <summary>
    ''' Prints the page, or the part of it inside the selection frame.
    ''' </summary>
    Private Sub PrintPage_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' A selection frame with no width or height means no frame, so the whole page is printed.
        Dim Box As Rect = preview.ViewModel.GetSelectionRect
        Dim Printer As New WSPrinter
        If Box.Width > 0 AndAlso Box.Height > 0 Then
            ' The selection is in screen units, the printer's view box in page units.
            Dim TopLeft As New WSPoint(Box.TopLeft), BottomRight As New WSPoint(Box.BottomRight)
            Printer.Print(Page, New Rect(New Point(TopLeft.X, TopLeft.Y), New Point(BottomRight.X, BottomRight.Y)))
        Else
            Printer.Print(Page)
        End If
    End Sub

    ''' <summary>
    ''' The page or the whole file group; for a Pdf the printer is chosen (one that writes Pdf files).
    ''' </summary>
    Private Sub PrintPages(CurrentOnly As Boolean, ChoosePrinter As Boolean)
        If Not TrySave() Then Exit Sub
        Dim Printer As New WSPrinter
        ' For PDF output the user picks the printer, and cancelling that choice ends the command.
        ' Print uses the printer without asking.
        If ChoosePrinter AndAlso Not Printer.ChoosePrinter() Then Exit Sub
        Try
            If CurrentOnly Then
                ' Only the current page's file is printed. Otherwise every page of the file group
                ' is.
                Printer.Print(m_Project, New List(Of PageFile) From {New PageFile(m_CurrentFile)})
            Else
                Printer.Print(m_Project, {m_FileGroup})
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Beim Drucken ist ein Fehler aufgetreten.")
        End Try
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' Runs a page routine of the scripts on the page: the parameter names it, or Ctrl+1 to Ctrl+9
    ''' and Ctrl+0 run the first to the tenth routine.
    ''' </summary>
    Private Sub Execute_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Without compiled scripts there is nothing to run.
        If m_Compiler Is Nothing Then Exit Sub
        Dim Routine As String = If(e.Parameter IsNot Nothing, e.Parameter.ToString, Nothing)
        If Routine Is Nothing Then
            Dim Keys = {Key.D1, Key.D2, Key.D3, Key.D4, Key.D5, Key.D6, Key.D7, Key.D8, Key.D9, Key.D0}
            ' The pressed digit key chooses the routine. D0 is last in the array, so Ctrl+0 gives
            ' index 9 and Ctrl+3 gives index 2, the third routine. An index beyond the routine
            ' count does nothing.
            Dim Index As Integer = Array.FindIndex(Keys, Function(k) Keyboard.IsKeyDown(k))
            If Index < 0 OrElse Index >= m_Compiler.WSPageRoutines.Count Then Exit Sub
            Routine = m_Compiler.WSPageRoutines(Index)
        End If
        ' The undo point is set before the script changes the page, so the whole routine can be
        ' undone in one step.
        DrawboardCommands.AddUndoPoint.Execute(Nothing, preview)
        m_Compiler.Execute(Page, Routine)
        ' The script changes the page object directly, so the board is rendered again afterwards.
        preview.ViewModel.Render()
        txtOutput.AppendText(Routine & " ausgeführt." & vbCrLf)
    End Sub

    Private Sub SetMouseTool_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If TypeOf e.Parameter Is WSCDrawBoard.MouseTool Then
            preview.MouseMode = DirectCast(e.Parameter, WSCDrawBoard.MouseTool)
        ElseIf e.Parameter IsNot Nothing Then
            Dim Tool As WSCDrawBoard.MouseTool
            ' A text parameter is matched to a tool name ignoring case. Unknown names leave the
            ' tool unchanged.
            If [Enum].TryParse(e.Parameter.ToString, True, Tool) Then preview.MouseMode = Tool
        End If
        ' Focus returns to the board so the tool applies to the next mouse action.
        preview.Focus()
    End Sub

    ''' <summary>
    ''' Sets the PLC byte of the selected pins, counting on from the given byte.
    ''' </summary>
    Private Sub SetByte_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Value As Integer
        If New UserInput(Me).ShowDialog("SPS-Byte setzen", "Erstes SPS-Byte der markierten Pins:", 0, Value, UserInput.UserInputOptions.NumericOnly).GetValueOrDefault Then
            ' The byte is set through the command line, so the interpreter's output appears in
            ' txtOutput.
            RunCommand("SetPLCByte " & Value)
        End If
    End Sub

    ''' <summary>
    ''' Moves the PLC bytes of the selected pins by an offset.
    ''' </summary>
    Private Sub MoveDataPoints_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Offset As Integer
        If New UserInput(Me).ShowDialog("SPS-Datenpunkte schieben", "Um wie viele Bytes verschieben?", 1, Offset, UserInput.UserInputOptions.NumericOnly).GetValueOrDefault Then
            ' The selected pin groups are flattened into one sequence of pins, and Move returns
            ' how many data points it changed.
            Dim Count As Integer = PLCDPMover.Move(preview.ViewModel.GetSelectedPinGroups.SelectMany(Function(x) x), Offset)
            preview.ViewModel.Render()
            txtOutput.AppendText(Count & " Datenpunkt(e) verschoben." & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Puts a picture file on the page at the mouse position.
    ''' </summary>
    Private Sub ImportImage_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Grafik (*.png;*.jpg;*.bmp;*.gif)|*.png;*.jpg;*.bmp;*.gif"}
        If Dialog.ShowDialog(Me).GetValueOrDefault Then
            Try
                ' The image goes on a new page of this page's format, placed at the mouse point,
                ' and Insert brings it onto the board as it does for parts.
                Dim NewPage As WSPage = WSPage.CreateNew(Page)
                Using Str As FileStream = File.OpenRead(Dialog.FileName)
                    NewPage.Children.Add(WSImage.CreateFromStream(Str, New WSPoint(preview.ViewModel.MousePoint)))
                End Using
                preview.Insert(NewPage, Nothing)
            Catch ex As Exception
                ErrorMsg.Show(ex, "Die Grafik konnte nicht importiert werden.")
            End Try
        End If
    End Sub

    Private Sub ShowHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Help As New System.Text.StringBuilder
        ' The help lists every RoutedUICommand property of CadEditorCommands, reading each
        ' command's value from its shared property.
        For Each Prop In GetType(CadEditorCommands).GetProperties.Where(Function(x) x.PropertyType Is GetType(RoutedUICommand))
            Dim Command = DirectCast(Prop.GetValue(Nothing), RoutedUICommand)
            Dim Gestures = Command.InputGestures.OfType(Of KeyGesture).Select(Function(g) g.GetDisplayStringForCulture(Globalization.CultureInfo.CurrentCulture))
            ' Each line holds the command text, then a tab and its key gestures, comma-separated,
            ' when it has any.
            Help.AppendLine(Command.Text & If(Gestures.Any, vbTab & String.Join(", ", Gestures), String.Empty))
        Next
        If txtInput.Interpreter IsNot Nothing Then
            Help.AppendLine()
            Help.AppendLine("Kommandozeile (" & txtInput.Interpreter.InterpreterName & "):")
            txtInput.Interpreter.GetCommands.ForEach(Sub(x) Help.AppendLine(x))
        End If
        Call New MessageBox(Me).ShowDialog("Hilfe", Help.ToString, MessageBox.MessageBoxOptions.OKOnly)
    End Sub

#End Region

#Region "Interpreter"

    ''' <summary>
    ''' Lists the interpreters and starts the one chosen last, or the standard one.
    ''' </summary>
    Private Sub SetupInterpreter()
        Dim Names As List(Of String) = CmdLine.GetInterpreterNames(m_Compiler)
        lstInterpreter.ItemsSource = Names
        ' The last chosen interpreter is used only while it is still in the list; otherwise the
        ' first name is used.
        Dim Name As String = If(Names.Contains(My.Settings.Interpreter), My.Settings.Interpreter, Names.First)
        txtInput.SetInterpreter(Name, m_Compiler)
        ' The interpreter's DataContext is the board, so its commands work on the board shown
        ' here.
        txtInput.Interpreter.DataContext = preview
    End Sub

    Private Sub RunCommand(Line As String)
        ' Lines from the handlers run in the same interpreter as typed lines, so their output also
        ' arrives through txtInput_Output.
        txtInput.Execute(Line)
    End Sub

    Private Sub txtInput_Output(Text As String) Handles txtInput.Output
        txtOutput.AppendText(Text & vbCrLf)
        ' Scrolling to the end keeps the newest output line visible.
        txtOutput.ScrollToEnd()
    End Sub

#End Region

End Class
