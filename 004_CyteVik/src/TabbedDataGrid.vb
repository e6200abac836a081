' Makes a plain Tab move down to the same column in the next row rather than across cells.
' PreviewKeyDown finds the current row's index, then selects the next row and focuses its cell
' through GetRow and GetCell, which scroll the grid so that virtualized containers get created. A
' Tab with a modifier, or on the last row, keeps its default behavior.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives


Public Class TabbedDataGrid : Inherits DataGrid

	Public Sub New()
		MyBase.New
		
	End Sub


    Private Sub Me_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        If Keyboard.Modifiers <> ModifierKeys.None Then Return
        If e.Key = Key.Tab Then

            Dim current_container = ItemContainerGenerator.ContainerFromItem(CurrentItem)
            If current_container Is Nothing Then Return
            Dim current_row_index = ItemContainerGenerator.IndexFromContainer(current_container)

            If (current_row_index < Items.Count - 1) Then

                ' Single mode makes setting IsSelected drop the earlier selection, and Extended is
                ' restored afterwards.
                SelectionMode = DataGridSelectionMode.[Single]
                GetRow(current_row_index + 1).IsSelected = True
                GetCell(current_row_index + 1, CurrentCell.Column.DisplayIndex).Focus()
                SelectionMode = DataGridSelectionMode.Extended
                ' Marking the key handled stops the default Tab move to the next cell.
                e.Handled = True
            End If
        End If
    End Sub

    Private Function GetCell(row As Integer, column As Integer) As DataGridCell

        Dim rowContainer As DataGridRow
        rowContainer = GetRow(row)

        If rowContainer IsNot Nothing Then

            Dim [presenter] = FrameworkElementExtension.GetVisualChild(Of DataGridCellsPresenter)(rowContainer)
            ' With no presenter yet, the row's template is not applied, so the cell is scrolled
            ' into view and the template applied before searching again.
            If [presenter] Is Nothing Then
                ScrollIntoView(rowContainer.Item, Columns(column))
                rowContainer.ApplyTemplate()
                [presenter] = FrameworkElementExtension.GetVisualChild(Of DataGridCellsPresenter)(rowContainer)
            End If
            Return DirectCast([presenter].ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
        End If

        Return Nothing
    End Function

    Private Function GetRow(index As Integer) As DataGridRow
        Dim row As DataGridRow = DirectCast(ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)

        ' Nothing here means the row is virtualized away, so layout and scrolling realize it
        ' before a second lookup, which may still return Nothing.
        If row Is Nothing Then

            UpdateLayout()
            ScrollIntoView(Items(index))
            row = DirectCast(ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)

        End If
        Return row
    End Function


End Class
