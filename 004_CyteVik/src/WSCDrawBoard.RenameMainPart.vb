' Renames a part's main id in the current page's drawing and in the configured default cabinet
' file, then reloads the editor. Pending edits are saved first, the rename runs on a background
' task, and the editor reloads from disk afterwards.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports System.Windows.Input
Imports System.Threading.Tasks
Imports Teldatra.CadLib
Imports System.IO
Imports CyteVik.SQL

Partial Public Class WSCDrawBoard
    Inherits Canvas

    Private Async Sub RenameMainPart(Part As WSPart, newId As String)
        If Project IsNot Nothing AndAlso Not String.IsNullOrEmpty(m_VM.Page.Name) Then
            Try
                ' Saving first means the files that DrawingSet reopens already hold the current
                ' edits; otherwise the reload would drop them.
                ApplicationCommands.Save.Execute(Nothing, Me)
                Dim oldFullId As IdData = WSSymbolIdTextExtension.FullId(Part.Id, m_VM.Page)
                ' newId is resolved against the old full id, so an id that resolves to the same
                ' value returns before the cursor changes.
                Dim newFullId As IdData = oldFullId.AbsoluteFromThis(New IdData(newId))
                If oldFullId = newFullId Then
                    Return
                End If
                Mouse.OverrideCursor = Cursors.AppStarting
                Await Task.Run(Sub()
                                   ' The page file is named without its extension, and the work
                                   ' runs off the UI thread.
                                   Dim drawings As DrawingSet = DrawingSet.Create(Project, New String() {System.IO.Path.GetFileNameWithoutExtension(m_VM.Page.Name), Config.CadDefaultCabinetFile})
                                   drawings.RenameMainPart(oldFullId, newFullId)
                                   drawings.Save()
                               End Sub)
                ' The rewritten files are reloaded into the owning window, which this cast
                ' requires to be a CadEditor.
                CType(Window.GetWindow(Me), CadEditor).ReloadFromFile()
            Catch ex As ArgumentException
                Mouse.OverrideCursor = Nothing
                ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
            Catch ex As Exception
                Mouse.OverrideCursor = Nothing
                ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
            End Try
            Mouse.OverrideCursor = Nothing
        End If
    End Sub
End Class
