''' <summary>
''' Holds a data label, a raw value and a unit. Reading Value formats a numeric raw value with the
''' "n" format when Unit is "€", returns "0,00" for a Nothing or non-numeric euro value, and returns
''' the raw string unchanged for any other unit.
''' </summary>
Public Class ExcelItem
    Sub New(_Data As String, _Value As String, _Unit As String)
        Me.Data = _Data
        Me.Value = _Value
        Me.Unit = _Unit
    End Sub
    Public Property Data As String
    Private m_Value As String
    Public Property Value As String
        Get
            Select Case Me.Unit
                Case "€"
                    If m_Value IsNot Nothing AndAlso IsNumeric(m_Value) Then
                        Return Format(Double.Parse(m_Value), "n")
                    Else
                        Return "0,00"
                    End If
                Case Else
                    Return m_Value
            End Select
        End Get
        Set(value As String)
            m_Value = value
        End Set
    End Property
    Public Property Unit As String
End Class
