Imports Teldatra.CadLib

''' <summary>
''' One PLC address of a part: the group of input pins it covers, the address text placed at the
''' first of them and, if the part has one, the symbol text.
''' </summary>
Public Class PLCData
    Private m_Text As WSText
    Private m_Symbol As WSText

    Public Property Part As WSPart
    Public Property Pins As New List(Of WSPin)
    Public Property MultiLine As Boolean
    Public Property AlignCenter As Boolean
    Public Property MemberCount As Integer
    Public Property TextLength As Integer
    Public Property Selected As Boolean

    Public Sub New(Part As WSPart, Text As WSText, Symbol As WSText)
        Me.Part = Part
        m_Text = Text
        m_Symbol = Symbol
    End Sub

    ''' <summary>
    ''' Name of the first pin, the key of a module mapping.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Pins.Select(Function(x) x.Name).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property DataType As String
        Get
            Return PLCDataPoint.GetDataType(Name)
        End Get
    End Property

    Public Property Value As String
        Get
            Return m_Text.Value
        End Get
        Set(value As String)
            m_Text.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Empty when the part has no symbol text; a value set then is dropped.
    ''' </summary>
    Public Property Symbol As String
        Get
            If m_Symbol Is Nothing Then Return String.Empty
            Return m_Symbol.Value
        End Get
        Set(value As String)
            If m_Symbol IsNot Nothing Then m_Symbol.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Names the pins after the data point's address.
    ''' </summary>
    Public Sub SetPinData(DataPoint As PLCDataPoint)
        For Each Pin In Pins
            Pin.Name = DataPoint.PNAME
        Next
    End Sub
End Class
