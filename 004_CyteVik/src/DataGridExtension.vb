Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
''' <summary>
''' Helpers for finding cells and typed descendants in a visual tree.
''' </summary>
Public Module DataGridExtension
    ''' <summary>
    ''' Get cell by grid position.
    ''' </summary>
    ''' <param name="dataGrid">The data grid.</param>
    ''' <param name="rowContainer">The row container.</param>
    ''' <param name="column">The column position.</param>
    ''' <returns>
    ''' The data grid cell.
    ''' </returns>
    Public Function GetCell(dataGrid As DataGrid, rowContainer As DataGridRow, column As Integer) As DataGridCell
        If rowContainer IsNot Nothing Then
            Dim presenter As DataGridCellsPresenter = DataGridExtension.FindVisualChild(Of DataGridCellsPresenter)(rowContainer)
            If presenter Is Nothing Then
                ' A row that has not been rendered yet has no visual children. Applying its
                ' template builds them so the presenter can be found.
                rowContainer.ApplyTemplate()
                presenter = DataGridExtension.FindVisualChild(Of DataGridCellsPresenter)(rowContainer)
            End If
            If presenter IsNot Nothing Then
                ' try to get the cell but it may possibly be virtualized
                Dim cell As DataGridCell = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                If cell Is Nothing Then
                    ' now try to bring into view and retreive the cell
                    dataGrid.ScrollIntoView(rowContainer.Item, dataGrid.Columns(column))
                    dataGrid.UpdateLayout()
                    cell = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                End If
                ' This can still be Nothing when the cell was not generated.
                Return cell
            End If
        End If
        Return Nothing
    End Function

    Public Function FindVisualChild(Of childItem As DependencyObject)(obj As DependencyObject) As childItem
        ' Returns the first match in depth-first order, or Nothing when there is none.
        For Each child As childItem In DataGridExtension.FindVisualChildren(Of childItem)(obj)
            Return child
        Next

        Return Nothing
    End Function

    Public Function GetContainerFromIndex(Of TContainer As DependencyObject)(itemsControl As ItemsControl, index As Integer) As TContainer
        ' Returns Nothing for an item that has not been generated. DirectCast throws if the
        ' container is of another type.
        Return DirectCast(itemsControl.ItemContainerGenerator.ContainerFromIndex(index), TContainer)
    End Function

    Public Function TryToFindGridCell(grid As DataGrid, cellInfo As DataGridCellInfo) As DataGridCell
        Dim cellContent As DataGridCell = Nothing
        ' Returns Nothing for a virtualized row. This helper never scrolls, unlike GetCell.
        Dim rowContainer As DataGridRow = DirectCast(grid.ItemContainerGenerator.ContainerFromItem(cellInfo.Item), DataGridRow)
        If rowContainer IsNot Nothing Then
            ' IndexOf gives -1 when the column does not belong to this grid.
            Dim columnIndex As Integer = grid.Columns.IndexOf(cellInfo.Column)
            If columnIndex > -1 Then
                Dim presenter As DataGridCellsPresenter = FrameworkElementExtension.GetVisualChild(Of DataGridCellsPresenter)(rowContainer)
                cellContent = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)
            End If
        End If
        Return cellContent
    End Function

    ''' <summary>
    ''' Finds all children of a given type in the visual tree.
    ''' </summary>
    ''' <param name="depObj">The parent of the queried items.</param>
    ''' <typeparam name="T">The type of the queried items.</typeparam>
    ''' <returns>All descendant items that match the submitted type parameter.</returns>
    Public Iterator Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        ' A Nothing root yields an empty sequence.
        If depObj IsNot Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                ' A match is yielded before its own descendants. The search still descends into
                ' matches, so nested matches are returned too.
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Yield DirectCast(child, T)
                End If

                For Each childOfChild As T In FindVisualChildren(Of T)(child)
                    Yield childOfChild
                Next
            Next
        End If
    End Function
End Module
