Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls

Public Class EditTemplateColumn
    Inherits DataGridTemplateColumn

    ''' <summary>
    '''   Set Focus on first editable Element when Cell goes into Edit Mode
    ''' </summary>
    Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
        ' Focus moves before the base call, so keyboard input reaches the first focusable element
        ' in the editing template rather than the cell.
        editingElement.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
        Return MyBase.PrepareCellForEdit(editingElement, editingEventArgs)
    End Function

End Class
