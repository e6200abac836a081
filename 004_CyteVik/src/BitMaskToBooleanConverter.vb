' Reads one bit of an integer mask as a Boolean for one-way bindings. The Bit property, set in
' markup, picks which bit Convert tests.
Imports System.Windows.Data


Public Class BitMaskToBooleanConverter
    Implements IValueConverter

    Private m_Bit As Integer

    Public Property Bit() As Integer
        Get
            Return Me.m_Bit
        End Get
        Set(ByVal value As Integer)
            ' Values outside 0 to 31 are ignored, and the previous bit, 0 by default, stays in
            ' effect.
            If value < 0 Or value > 31 Then Return
            Me.m_Bit = value
        End Set
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Integer Then
            ' Shifts right, then masks the lowest bit. Value 10 (binary 1010) with Bit 1 gives 5
            ' And 1 = 1, so True.
            Return CBool(value >> Me.m_Bit And 1)
        ElseIf TypeOf value Is String Then
            Dim Number As Integer = 0
            ' A failed parse leaves Number at 0, so the result is False.
            Integer.TryParse(CType(value, String), Number)
            Return CBool(Number >> Me.m_Bit And 1)
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
