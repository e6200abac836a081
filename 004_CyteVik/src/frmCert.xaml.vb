' Lets the user drag one label's view model onto another to copy its values, and prints the label
' collection. A left-button press on either items control records dragStartPoint. A mouse move
' beyond the system drag distance then starts a drag that carries the element's DataContext under
' the "Cert" format, and the drop handler calls TakeValues on the target. dragStartPoint also acts
' as a flag: a drop only acts while it differs from the default point, and it is reset afterwards.
' Printing runs only when at least one item in the "col" resource is visible.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Class frmCert
    Private dragStartPoint As Point
    Private m_Project As Project
    Sub New()
        ' Without a project, the other constructor skips handing one to the first view model.
        Me.New(Nothing)
    End Sub
    Sub New(project As Project)

        Me.m_Project = project
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If m_Project IsNot Nothing Then
            ' This must come after InitializeComponent because icInput and its ItemsSource only
            ' exist once the XAML is loaded; only the first view model receives the project.
            CType(Me.icInput.ItemsSource, CertViewModelList).First.SetProject(m_Project)
        End If
    End Sub


    Private Sub icInput_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles icPage.PreviewMouseLeftButtonDown, icInput.PreviewMouseLeftButtonDown
        ' The position is taken relative to the window root (Nothing), so IsDragging compares in
        ' the same coordinates.
        dragStartPoint = e.GetPosition(Nothing)
    End Sub

    Private Sub icInput_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles icPage.PreviewMouseMove, icInput.PreviewMouseMove

        If IsDragging(dragStartPoint, e) Then
            ' The payload is the DataContext of the element under the mouse, so the drag carries
            ' whichever view model that element is bound to.
            DragDrop.DoDragDrop(sender, New DataObject("Cert", DirectCast(e.OriginalSource, FrameworkElement).DataContext), DragDropEffects.Move)
            e.Handled = True
        End If

    End Sub

    Private Sub icInput_DragEnter(sender As Object, e As DragEventArgs) Handles icPage.DragEnter, icInput.DragEnter
        e.Handled = True
        If sender IsNot e.Data.GetData("Cert") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub

    Private Sub icInput_Drop(sender As Object, e As DragEventArgs) Handles icPage.Drop, icInput.Drop
        e.Handled = True
        ' A default Point means no press was recorded since the last drop, so such drops do
        ' nothing until the next press.
        If Not dragStartPoint = New Point() Then
            If e.Data.GetDataPresent("Cert") Then
                Dim gettedData = e.Data.GetData("Cert")
                If TypeOf gettedData Is CertViewModel Then
                    Dim cert As CertViewModel = DirectCast(gettedData, CertViewModel)
                    ' Dropping an item onto itself is skipped, so TakeValues never copies a view
                    ' model into itself.
                    If cert IsNot DirectCast(e.OriginalSource, FrameworkElement).DataContext Then
                        DirectCast(DirectCast(e.OriginalSource, FrameworkElement).DataContext, CertViewModel).TakeValues(cert)
                    End If
                End If
            End If

            dragStartPoint = New Point
        End If

    End Sub

    Private Function IsDragging(ByVal dragStartPoint As Point, ByVal e As MouseEventArgs) As Boolean
        Dim diff As Vector = e.GetPosition(Nothing) - dragStartPoint
        ' Either axis is enough. For example, with a horizontal minimum of 4, moving 5 pixels
        ' right and 0 down starts a drag.
        Return e.LeftButton = MouseButtonState.Pressed And (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance Or Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)
    End Function

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
        Dim sourceCollection As CertViewModelList = CType(Me.Resources("col"), CertViewModelList)
        For Each item As CertViewModel In sourceCollection
            ' One visible item is enough to print the whole collection, and the loop stops at the
            ' first one.
            If item.Visibility = Visibility.Visible Then
                Draw()
                Exit Sub
            End If
        Next
        MsgBox("Bitte Etiketten auswählen!", MsgBoxStyle.Exclamation, "Keine Etiketten ausgewählt")
    End Sub

    Private Sub Draw()

        Dim IC As New ItemsControl
        IC.Width = 793.0
        IC.Margin = CertViewModel.CertPageMargin
        IC.Style = CType(Application.Current.Resources("PrintTemplate"), Style)
        ' The print control binds to the same "col" resource that btnPrint_Click checked, so it
        ' shows those items.
        IC.ItemsSource = CType(Me.Resources("col"), IEnumerable)


        Dim PrintDlg = New PrintDialog
        ' The page is only assembled and sent when the dialog is confirmed; cancelling leaves IC
        ' unused.
        If PrintDlg.ShowDialog = True Then

            Dim st As New StackPanel
            st.Orientation = Orientation.Horizontal
            st.Width = 793
            st.Children.Add(IC)
            PrintHelper.PrintNoPreview(PrintDlg, PrintHelper.GetFixedDocument(st, PrintDlg))
        End If

    End Sub

End Class
