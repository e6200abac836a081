' WPF binding converters that turn bound values into grid widths, brushes, visibilities, booleans,
' images and display objects, plus a PropertyTask helper. The converters keep no state apart from
' the threshold and brush properties set from markup. The two asynchronous converters return a
' PropertyTask instead of a final value. The binding gets the task at once, the delegate runs on a
' background thread, and the result appears later through the task's Value property and its
' PropertyChanged event. Most ConvertBack methods throw, so those converters only suit one-way
' bindings.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Scales a numeric source by 0.4 into a pixel GridLength and back. A bound width of 250 becomes a
''' column of 100, and ConvertBack of 100 returns 250.
''' </summary>
Public Class GridLengthToDoubleConverter
    Implements System.Windows.Data.IValueConverter

    Const cMetric As Double = .4

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' The multiplication is late-bound on the boxed value, and Math.Max clamps negative
        ' results to zero. A source of -50 therefore yields a width of 0, which ConvertBack turns
        ' into 0 rather than -50.
        Return New GridLength(Math.Max(value * cMetric, 0))

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return CType(value, GridLength).Value / cMetric

    End Function

End Class

Public Class IntToColorConverter
    Implements IValueConverter

    Private m_Treshold As Integer

    Public Property Treshold As Integer
        Get
            Return m_Treshold
        End Get
        Set(ByVal value As Integer)
            m_Treshold = value
        End Set
    End Property

    Public Property TrueColor As Brush

    Public Property FalseColor As Brush

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Only boxed Integer or Long values are compared. A Double, Decimal or numeric string
        ' falls to FalseColor even when it exceeds the threshold.
        If TypeOf value Is Integer Or TypeOf value Is Long Then

            ' The comparison is strictly greater: with Treshold 5, a value of 5 gives FalseColor
            ' and 6 gives TrueColor.
            If value > m_Treshold Then
                Return TrueColor
            Else
                Return FalseColor
            End If

        Else
            Return FalseColor
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


Public Class PicCountConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' IsNumeric also accepts numeric strings, so "3" produces a PicCount just as 3 does. Zero,
        ' negatives, Nothing and non-numeric text all fall through to the dash.
        If IsNumeric(value) Then

            If value > 0 Then

                Return New PicCount(value)

            End If

        End If

        ' The binding target receives either a PicCount or this String, so it must accept both.
        Return "-"

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotSupportedException

    End Function

End Class


Public Class ProjectStateToImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim state As Project.ProjectState = CType(value, Project.ProjectState)

        ' The flags are tested in a fixed priority order, so a state holding both Baubereit and
        ' Bestellung shows checked.png. A state with none of the three bits set yields Nothing,
        ' and no image is shown.
        If (state And Project.ProjectState.Baubereit) <> 0 Then

            ' Relative URIs resolve against the application's resources, and a new BitmapImage is
            ' built on every call.
            Return New BitmapImage(New Uri("/Pictures/checked.png", UriKind.Relative))

        ElseIf (state And Project.ProjectState.Bestellung) <> 0 Then

            Return New BitmapImage(New Uri("/Pictures/buy.png", UriKind.Relative))

        ElseIf (state And Project.ProjectState.Kommissioniert) <> 0 Then

            Return New BitmapImage(New Uri("/Pictures/liste.png", UriKind.Relative))

        Else

            Return Nothing

        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


Public Class SumCountConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If IsNumeric(value) Then

            If value > 0 Then

                ' The ConverterParameter is passed on as text, so it must be set whenever the
                ' value is positive. It is not read when the dash is returned.
                Return New SumCount(value, parameter.ToString)

            End If

        End If

        Return "-"

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotSupportedException

    End Function

End Class


Public Class VisibilityToBooleanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Hidden and Collapsed both map to False, so a round trip through ConvertBack can turn
        ' Collapsed into Hidden.
        Return CType(value, Visibility) = Visibility.Visible
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' A Nothing Boolean? counts as False in an If, so null and False take the same branch.
        If CType(value, Boolean?) Then
            Return Visibility.Visible
        Else
            ' Any ConverterParameter, whatever its content, selects Collapsed. Omitting it selects
            ' Hidden, which keeps the element's layout space.
            If parameter Is Nothing Then
                Return Visibility.Hidden
            Else
                Return Visibility.Collapsed
            End If
        End If
    End Function
End Class


Public Class MultiBindingTextConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        ' Only the first bound value reaches the target. The other bindings in the MultiBinding
        ' only cause Convert to run again when their sources change.
        Return values(0)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' The edited value is sent back to the first binding only.
        Return New Object() {value}
    End Function


End Class

Public Class StringToBooleanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The value must already be a String, so a boxed integer 20000 gives False.
        If TypeOf value Is String AndAlso IsNumeric(value) Then
            ' The test is strictly above 10000: "10001" is True and "10000" is False. CInt rounds
            ' fractional text, so "10000.6" becomes 10001 and is True. Numeric text beyond the
            ' Integer range makes CInt throw an OverflowException.
            If CInt(value) > 10000 Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class


Public Class IntToVisibleConverter
    Implements IValueConverter

    Private m_Treshold As Integer

    Public Property Treshold As Integer
        Get
            Return m_Treshold
        End Get
        Set(ByVal value As Integer)
            m_Treshold = value
        End Set
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Uses the same type and threshold rule as IntToColorConverter. Values at or below the
        ' threshold, and values of other types, give Collapsed, so the element gives up its layout
        ' space.
        If TypeOf value Is Integer Or TypeOf value Is Long Then

            If value > m_Treshold Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class

Public Class InverseBooleanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' CBool treats Nothing as False, so a null source becomes True, and text such as "True" is
        ' parsed. ConvertBack applies the same negation, so the converter is its own inverse.
        Return Not CBool(value)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Not CBool(value)

    End Function

End Class


Public Class NullToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Any non-null value counts, including an empty string, zero or False.
        If value IsNot Nothing Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


''' <summary>
''' Wraps a delegate whose result arrives later. The binding holds the PropertyTask immediately and
''' shows the start value through Value. The binding updates once the background call finishes and
''' PropertyChanged fires for Value.
''' </summary>
Public Class PropertyTask(Of TRequest, TResult)
    Implements ComponentModel.INotifyPropertyChanged


    Private m_Value As TResult
    Private m_Task As Func(Of TRequest, TResult)

    Public Sub New(ByVal StartValue As TResult, ByVal Task As Func(Of TRequest, TResult))

        m_Value = StartValue
        m_Task = Task

    End Sub

    Public Sub Run(ByVal Request As TRequest)

        ' BeginInvoke runs the lambda on a thread-pool thread and returns at once. EndInvoke is
        ' never called, so an exception in the task is not observed and Value keeps its previous
        ' content. Calling Run twice starts two calls whose results land in whichever order they
        ' finish.
        Call New Action(Of TRequest)(Sub(x)
                                         Value = m_Task.Invoke(x)
                                     End Sub).BeginInvoke(Request, Nothing, Nothing)

    End Sub

    Public Property Value As TResult
        Get
            Return m_Value
        End Get
        Private Set(ByVal value As TResult)
            m_Value = value
            ' The event is raised on whichever background thread ran the task. It fires on every
            ' assignment, even when the new value equals the old one.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class

Public Class KplusStateToImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If IsNumeric(value) Then

            Dim id As Integer = 0
            ' A numeric value that is not an integer, such as "3.5", fails TryParse and leaves id
            ' at 0. That 0 is still sent to the lookup.
            Integer.TryParse(value, id)

            ' Value reads -1 until Kplus.GetProjectState returns. The converter returns the task
            ' itself, so the XAML must bind through its Value property.
            Dim task As New PropertyTask(Of Integer, Integer)(-1, Function(x) Kplus.GetProjectState(x))
            task.Run(id)
            Return task

        Else

            Return Nothing

        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


Public Class MetalworkingConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If IsNumeric(value) Then

            Dim id As Integer = 0
            Integer.TryParse(value, id)

            ' Starts as Hidden, so the element keeps its space but stays invisible until
            ' Project.HasMetalworking answers for the parsed id.
            Dim task As New PropertyTask(Of Integer, Visibility)(Visibility.Hidden, Function(x)
                                                                                        If Project.HasMetalworking(x) Then
                                                                                            Return Visibility.Visible
                                                                                        Else
                                                                                            Return Visibility.Hidden
                                                                                        End If
                                                                                    End Function)
            task.Run(id)
            Return task

        Else

            Return Nothing

        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class


Public Class VisibilityAndCheckedConverter
    Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' values(0) is expected to be a Visibility and values(1) something CBool accepts. The
        ' second value acts as a gate over the first.
        Dim vis As Visibility = values(0)
        ' When values(1) is False the result is Collapsed, whatever values(0) says. When it is
        ' True the incoming Visibility passes through unchanged, so Hidden stays Hidden.
        If CBool(values(1)) Then
            Return vis
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class TypeToImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' TypeOf also matches derived types, so the branches are tried top to bottom and the first
        ' match wins. A subtype must therefore be tested before any base type it derives from. The
        ' two List checks match only lists typed with exactly that element type, so a list typed
        ' with a derived element type does not match.
        If TypeOf value Is List(Of MultiPage.MacroBase) Then

            Return New BitmapImage(New Uri("/Pictures/open.png", UriKind.Relative))

        ElseIf TypeOf value Is List(Of MultiPage.DataItem) Then

            Return New BitmapImage(New Uri("/Pictures/zahnrad.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.PageSelector Then

            Return New BitmapImage(New Uri("/Pictures/liste.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.PageGroup Then

            Return New BitmapImage(New Uri("/Pictures/splitpage.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.EnumBase Then

            Return New BitmapImage(New Uri("/Pictures/database.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.MacroBase Then

            Return New BitmapImage(New Uri("/Pictures/pageedit.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.ItemSelector Then

            ' Shares liste.png with the PageSelector branch, so both types show the same icon.
            Return New BitmapImage(New Uri("/Pictures/liste.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.ItemGroup Then

            Return New BitmapImage(New Uri("/Pictures/link.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.TextInput Then

            Return New BitmapImage(New Uri("/Pictures/text-icon.png", UriKind.Relative))

        ElseIf TypeOf value Is MultiPage.DataItem Then

            Return New BitmapImage(New Uri("/Pictures/numbers.png", UriKind.Relative))

        Else

            ' Any other value, including Nothing, gets settings.png.
            Return New BitmapImage(New Uri("/Pictures/settings.png", UriKind.Relative))

        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function


End Class
