' Stand-in for the PropertyGrid of the Xceed WPF Toolkit, which no package registry serves: the
' selected object's browsable public properties as name/value rows (read through TypeDescriptor),
' under a heading with SelectedObjectTypeName. A value typed into a row is converted with the
' property's type converter and set on the object. Only the members that 004_CyteVik uses.
Imports System.ComponentModel
Imports System.Globalization

Namespace Xceed.Wpf.Toolkit

    Public Class PropertyGrid
        Inherits UserControl

        Public Shared ReadOnly SelectedObjectProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelectedObject), GetType(Object), GetType(PropertyGrid), New PropertyMetadata(Nothing, AddressOf OnSelectedObjectChanged))

        Public Shared ReadOnly SelectedObjectTypeNameProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelectedObjectTypeName), GetType(String), GetType(PropertyGrid), New PropertyMetadata(String.Empty))

        Private ReadOnly m_Grid As DataGrid

        Public Sub New()
            Dim heading As New TextBlock With {.FontWeight = FontWeights.Bold, .Margin = New Thickness(2, 2, 2, 4)}
            heading.SetBinding(TextBlock.TextProperty, New Binding(NameOf(SelectedObjectTypeName)) With {.Source = Me})
            DockPanel.SetDock(heading, Dock.Top)

            m_Grid = New DataGrid With {
                .AutoGenerateColumns = False,
                .CanUserAddRows = False,
                .CanUserDeleteRows = False,
                .HeadersVisibility = DataGridHeadersVisibility.Column}
            m_Grid.Columns.Add(New DataGridTextColumn With {
                .Header = "Name",
                .Binding = New Binding(NameOf(PropertyRow.Name)),
                .IsReadOnly = True})
            m_Grid.Columns.Add(New DataGridTemplateColumn With {
                .Header = "Wert",
                .Width = New DataGridLength(1, DataGridLengthUnitType.Star),
                .CellTemplate = ValueTemplate()})

            Dim panel As New DockPanel
            panel.Children.Add(heading)
            panel.Children.Add(m_Grid)
            Content = panel
        End Sub

        ''' <summary>
        ''' A text box on the row's Value, read-only where the property is.
        ''' </summary>
        Private Shared Function ValueTemplate() As DataTemplate
            Dim box As New FrameworkElementFactory(GetType(TextBox))
            box.SetBinding(TextBox.TextProperty, New Binding(NameOf(PropertyRow.Value)) With {
                .Mode = BindingMode.TwoWay,
                .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus,
                .ValidatesOnExceptions = True})
            box.SetBinding(Primitives.TextBoxBase.IsReadOnlyProperty, New Binding(NameOf(PropertyRow.IsReadOnly)))
            box.SetValue(Control.BorderThicknessProperty, New Thickness(0))
            Return New DataTemplate With {.VisualTree = box}
        End Function

        ''' <summary>
        ''' The object whose properties are shown.
        ''' </summary>
        Public Property SelectedObject As Object
            Get
                Return GetValue(SelectedObjectProperty)
            End Get
            Set(value As Object)
                SetValue(SelectedObjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The heading above the rows.
        ''' </summary>
        Public Property SelectedObjectTypeName As String
            Get
                Return CStr(GetValue(SelectedObjectTypeNameProperty))
            End Get
            Set(value As String)
                SetValue(SelectedObjectTypeNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' One row per browsable property, by category and then by name.
        ''' </summary>
        Private Shared Sub OnSelectedObjectChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim grid = DirectCast(d, PropertyGrid)
            If e.NewValue Is Nothing Then
                grid.m_Grid.ItemsSource = Nothing
                Return
            End If
            grid.m_Grid.ItemsSource = (From p As PropertyDescriptor In TypeDescriptor.GetProperties(e.NewValue, {BrowsableAttribute.Yes})
                                       Order By p.Category, p.DisplayName
                                       Select New PropertyRow(e.NewValue, p)).ToList
        End Sub
    End Class

    ''' <summary>
    ''' One property of the selected object, shown and set as text.
    ''' </summary>
    Public Class PropertyRow
        Private ReadOnly m_Owner As Object
        Private ReadOnly m_Property As PropertyDescriptor

        Friend Sub New(owner As Object, [property] As PropertyDescriptor)
            m_Owner = owner
            m_Property = [property]
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_Property.DisplayName
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return m_Property.IsReadOnly
            End Get
        End Property

        ''' <summary>
        ''' The value as text; set, it is converted to the property's type and written to the object.
        ''' </summary>
        Public Property Value As String
            Get
                Return m_Property.Converter.ConvertToString(Nothing, CultureInfo.CurrentCulture, m_Property.GetValue(m_Owner))
            End Get
            Set(value As String)
                m_Property.SetValue(m_Owner, m_Property.Converter.ConvertFromString(Nothing, CultureInfo.CurrentCulture, value))
            End Set
        End Property
    End Class

End Namespace
