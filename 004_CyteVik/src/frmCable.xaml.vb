' Window listing a project's cables through a selectable CableAdapter, which loads, imports and
' saves them to the database. The adapter chosen in lstSystem backs every database call and is the
' grid's item source. Edits in the grid, text replacement and dragging a cable out each write the
' affected Cable back through UpdateDataBase. Dragging is allowed only for cables not yet marked
' Drawn.
Imports [Property] = CyteVik.Property
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Partial Public Class frmCable

    Private m_Project As Project
    Private m_Adapter As CableAdapter
    Private m_AdapterList As List(Of CableAdapter)

    Public Sub New(ByVal Prj As Project)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Position des Fensters unten rechts
        Me.Left = System.Windows.SystemParameters.WorkArea.Width - Me.Width
        ' Anchors the window to the bottom-right of the work area; with a 1920 px wide work area
        ' and a 600 px window, Left becomes 1320.
        Me.Top = System.Windows.SystemParameters.WorkArea.Height - Me.Height

        ' Projekt holen
        m_Project = Prj
        Me.Title = "Kabelliste " & m_Project.Name

        m_AdapterList = New List(Of CableAdapter)
        m_AdapterList.Add(New SiemensCableAdapter)
        lstSystem.ItemsSource = m_AdapterList
        ' Selecting index 0 raises SelectionChanged, which sets m_Adapter before Loaded uses it.
        lstSystem.SelectedIndex = 0

    End Sub

    Private Sub frmCable_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        m_Adapter.LoadFromDataBase(m_Project)
        m_Adapter.ConnectArticles()
        Grid.ItemsSource = m_Adapter                                                   ' Zuweisung der Quelle Datenquelle

    End Sub

    '--------------------------------------------------------------------------------------------------
    ' Die DataGrid soll per Drag & Drop ein Kabel in den Projektbaum ziehen
    '--------------------------------------------------------------------------------------------------

    Private dragStartPoint As Point

    Private Sub Grid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Grid.PreviewMouseLeftButtonDown
        dragStartPoint = e.GetPosition(Nothing)
    End Sub

    Private Sub Grid_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles Grid.PreviewMouseMove

        If TypeOf e.OriginalSource Is TextBlock AndAlso (IsDragging(dragStartPoint, e) And TypeOf Grid.SelectedItem Is Cable) Then
            Dim item As Cable = Grid.SelectedItem
            ' A cable already drawn cannot be dragged again.
            If Not item.Drawn Then
                ' DoDragDrop blocks until the drop ends; only a target that accepts with Link
                ' marks the cable drawn and saves it, so a cancelled drag leaves it draggable.
                Dim rc As DragDropEffects = DragDrop.DoDragDrop(sender, New DataObject("Cable", item), DragDropEffects.Link)
                If rc = DragDropEffects.Link Then
                    item.Drawn = True
                    m_Adapter.UpdateDataBase(m_Project, item)
                End If
                e.Handled = True
            End If
        End If

    End Sub

    ' Minimum movement separating the start location of the
    ' mouse down and the location of the mouse as we move
    ' the mouse, that will qualify as a drag-drop operation.
    Private Function IsDragging(dragStartPoint As Point, e As MouseEventArgs) As Boolean

        Dim diff As Vector = e.GetPosition(Nothing) - dragStartPoint

        ' A drag needs the left button held and movement past the system threshold on either axis.
        Return e.LeftButton = MouseButtonState.Pressed And (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance Or _
                                                           Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)

    End Function

    '--------------------------------------------------------------------------------------------------

    Private Sub Grid_SourceUpdated(sender As Object, e As DataTransferEventArgs) Handles Grid.SourceUpdated

        ' Runs when a binding writes an edited value into a Cable; the change is saved at once,
        ' and a database error is shown instead of thrown.
        If TypeOf e.TargetObject Is Control AndAlso TypeOf DirectCast(e.TargetObject, Control).DataContext Is Cable Then
            Try
                Dim Cb As Cable = DirectCast(e.TargetObject, Control).DataContext
                m_Adapter.UpdateDataBase(m_Project, Cb)
            Catch ex As Exception
                ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
            End Try
        End If

    End Sub

    Private Sub lstSystem_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstSystem.SelectionChanged

        ' Adapter ändern
        m_Adapter = lstSystem.SelectedItem

    End Sub

    Private Async Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click
        ' Daten aus Datei lesen und Objektliste anlegen

        Try

            Dim dlg As Microsoft.Win32.OpenFileDialog

            dlg = m_Adapter.GetOpenFileDialog()
            ' A missing dialog or a cancelled file choice ends the import through the final cursor
            ' reset.
            If dlg Is Nothing Then Exit Try
            If Not dlg.ShowDialog(Me).GetValueOrDefault() Then Exit Try

            Mouse.OverrideCursor = Cursors.AppStarting

            ' Loading and saving run on a worker thread so the window stays responsive;
            ' ConnectArticles and the rebinding continue on the UI thread after the Await.
            Await Task.Run(Sub() Me.Import(dlg.FileName))

            ' Objekte zuordnen
            m_Adapter.ConnectArticles()

            ' Grid neu anzeigen
            Grid.ItemsSource = Nothing
            Grid.ItemsSource = m_Adapter

        Catch ex As Exception

            Mouse.OverrideCursor = Nothing
            ErrorMsg.Show(ex, "Import fehlgeschlagen")

        End Try
        Mouse.OverrideCursor = Nothing

    End Sub

    Private Sub Import(ByVal strFile As String)

        m_Adapter.Load(strFile)                                                       ' Import aller Kabel
        m_Adapter.SaveToDataBase(m_Project)                                           ' Speichern der Kabel in DB

    End Sub

    Private Sub Find_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Find/replace is offered only while the grid has rows.
        e.CanExecute = Me.Grid.Items.Count > 0
    End Sub

    Private Sub Find_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' ersetzen
        If TypeOf Me.Grid.SelectedItem Is Cable Then

            Dim dlg As New UserInputEx(Me)
            Dim str As String
            Dim Result As Boolean?

            str = DirectCast(Me.Grid.SelectedItem, CyteVik.Cable).Text
            Result = dlg.ShowDialog("Text ersetzen", "Zu ersetzender Text:", str, str, UserInput.UserInputOptions.EmptyValid)
            ' A cancelled first dialog exits; the replacement runs only for a non-empty search
            ' text and a dialog result.
            If Result.HasValue AndAlso Result = False Then Exit Sub
            If str.Length > 0 AndAlso Result.HasValue Then

                Dim strAlt As String = str

                Dim dlg1 As New UserInputEx(Me)
                Result = dlg1.ShowDialog("Text ersetzen", "Neuer Text:", str, str, UserInput.UserInputOptions.EmptyValid)
                ' After the second dialog, str is used as the replacement text.
                If Result = True Then

                    Dim cnt As Integer = 0

                    For Each cbl As Cable In m_Adapter

                        ' The count is of changed cables, not occurrences: replacing "A" in "A-A"
                        ' changes both but counts one.
                        If cbl.Text.Contains(strAlt) Then
                            cbl.Text = cbl.Text.Replace(strAlt, str)
                            m_Adapter.UpdateDataBase(m_Project, cbl)
                            cnt += 1
                        End If

                    Next

                    If cnt > 0 Then
                        MsgBox(cnt.ToString & " Ersetzungen vorgenommen.", vbInformation, "Ersetzen")
                    End If

                End If

            End If

        End If

    End Sub
End Class
