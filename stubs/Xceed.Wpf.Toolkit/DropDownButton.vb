' Stand-in for the DropDownButton of the Xceed WPF Toolkit, which no package registry serves: a
' toggle button that opens a popup holding DropDownContent below it. Only the members that
' 004_CyteVik uses (IsOpen, DropDownContent, the button's Content).
Imports System.Windows.Controls.Primitives

Namespace Xceed.Wpf.Toolkit

    Public Class DropDownButton
        Inherits ToggleButton

        Public Shared ReadOnly IsOpenProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsOpen), GetType(Boolean), GetType(DropDownButton),
                                        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsOpenChanged))

        Public Shared ReadOnly DropDownContentProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(DropDownContent), GetType(Object), GetType(DropDownButton), New PropertyMetadata(Nothing))

        Private ReadOnly m_Popup As Popup

        Public Sub New()
            Dim presenter As New ContentPresenter
            presenter.SetBinding(ContentPresenter.ContentProperty, New Binding(NameOf(DropDownContent)) With {.Source = Me})

            m_Popup = New Popup With {
                .PlacementTarget = Me,
                .Placement = PlacementMode.Bottom,
                .StaysOpen = False,
                .Child = New Border With {
                    .Child = presenter,
                    .Background = SystemColors.WindowBrush,
                    .BorderBrush = SystemColors.ActiveBorderBrush,
                    .BorderThickness = New Thickness(1)}}
            m_Popup.SetBinding(FrameworkElement.DataContextProperty, New Binding(NameOf(DataContext)) With {.Source = Me})
            m_Popup.SetBinding(Popup.IsOpenProperty, New Binding(NameOf(IsOpen)) With {.Source = Me, .Mode = BindingMode.TwoWay})
            SetBinding(IsCheckedProperty, New Binding(NameOf(IsOpen)) With {.Source = Me, .Mode = BindingMode.TwoWay})
        End Sub

        ''' <summary>
        ''' True while the drop-down is shown; the button stays pressed as long.
        ''' </summary>
        Public Property IsOpen As Boolean
            Get
                Return CBool(GetValue(IsOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsOpenProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' While the drop-down is open the button takes no clicks: a click on it only closes the
        ''' drop-down (as any click outside it does) and does not open it again.
        ''' </summary>
        Private Shared Sub OnIsOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DropDownButton).IsHitTestVisible = Not CBool(e.NewValue)
        End Sub

        ''' <summary>
        ''' What the drop-down shows.
        ''' </summary>
        Public Property DropDownContent As Object
            Get
                Return GetValue(DropDownContentProperty)
            End Get
            Set(value As Object)
                SetValue(DropDownContentProperty, value)
            End Set
        End Property
    End Class

End Namespace
