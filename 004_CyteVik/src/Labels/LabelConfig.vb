Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Labels
    ''' <summary>
    ''' One label template, read from an XML file of the templates folder. Sizes are millimetres of
    ''' the DXF drawing.
    ''' </summary>
    Public Class LabelConfig
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        <XmlAttribute> Public Property Name As String
        ''' <summary>
        ''' "LED" makes LED strips from the texts of the page, "Switch" labels for the selected
        ''' parts.
        ''' </summary>
        <XmlAttribute> Public Property Generator As String = "LED"
        <XmlAttribute> Public Property StripHeight As Double = 10
        ''' <summary>
        ''' The longest strip; the labels that don't fit start the next strip.
        ''' </summary>
        <XmlAttribute> Public Property StripLength As Double = 200
        ''' <summary>
        ''' Width of one grid space, which one label takes (a switch label one per sub-text).
        ''' </summary>
        <XmlAttribute> Public Property LabelWidth As Double = 12.5
        ''' <summary>
        ''' Gap between two labels.
        ''' </summary>
        <XmlAttribute> Public Property Distance As Double = 1
        <XmlAttribute> Public Property Rotation As Double
        ''' <summary>
        ''' Font sizes, first for the main text and last for the shared or sub-texts, e.g. "3 2.5".
        ''' </summary>
        <XmlAttribute("FontSize")> Public Property FontSizes As String = "3 2.5"
        <XmlAttribute> Public Property FontName As String
        <XmlAttribute> Public Property StartX As Double
        <XmlAttribute> Public Property StartY As Double
        ''' <summary>
        ''' Shrinks a strip's spacing so it fits StripLength instead of starting another strip.
        ''' </summary>
        <XmlAttribute> Public Property ScaleToFit As Boolean
        ''' <summary>
        ''' Cuts a label to its grid spaces, without the stretch of Padding.
        ''' </summary>
        <XmlAttribute> Public Property CutLabelToGridSpace As Boolean
        ''' <summary>
        ''' Left and right margin of each strip, the last entry for all further strips.
        ''' </summary>
        Public Property Margin As New List(Of LabelMargin)
        ''' <summary>
        ''' Width factor by the number of grid spaces of a label, "spaces#factor" as in
        ''' StretchDictionary, e.g. "2#0.98".
        ''' </summary>
        <XmlAttribute("Padding")> Public Property PaddingText As String = "1"

        <XmlIgnore> Public ReadOnly Property FontSize As StretchDictionary
            Get
                Return StretchDictionary.Create(FontSizes)
            End Get
        End Property

        <XmlIgnore> Public ReadOnly Property Padding As StretchDictionary
            Get
                Return StretchDictionary.Create(PaddingText)
            End Get
        End Property

        <XmlIgnore> Public ReadOnly Property Font As netDxf.Tables.TextStyle
            Get
                If String.IsNullOrEmpty(FontName) Then Return Nothing
                Return New netDxf.Tables.TextStyle(IO.Path.GetFileNameWithoutExtension(FontName), FontName)
            End Get
        End Property

        <XmlIgnore> Public ReadOnly Property StartPoint As Windows.Point
            Get
                Return New Windows.Point(StartX, StartY)
            End Get
        End Property

        ''' <summary>
        ''' The margin of strip Index (from 0); no entries give no margin.
        ''' </summary>
        Public Function GetMargin(Index As Integer) As LabelMargin
            If Margin.Count = 0 Then Return New LabelMargin
            Return Margin(Math.Min(Index, Margin.Count - 1))
        End Function

        Private m_IsSelected As Boolean
        <XmlIgnore> Public Property IsSelected As Boolean
            Get
                Return m_IsSelected
            End Get
            Set(value As Boolean)
                m_IsSelected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End Set
        End Property
        <XmlIgnore> Public Property IsExpanded As Boolean

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class LabelMargin
        <XmlAttribute> Public Property Left As Double
        <XmlAttribute> Public Property Right As Double
        <XmlIgnore> Public ReadOnly Property Margin As Tuple(Of Double, Double)
            Get
                Return Tuple.Create(Left, Right)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Header and detail rows of a label set (the ConfigData template of the label creator).
    ''' </summary>
    Public Class ConfigData
        Public Property Prefix As String
        Public Property Header As String
        Public Property Details As New List(Of StretchItem)
        Public Property PerPart As Integer = 1
    End Class

    ''' <summary>
    ''' A framed area of a label: its rotation, the data path it shows and its content.
    ''' </summary>
    Public Class BoxConfig
        Public Property Rotation As Double
        Public Property Path As String
        Public Property Content As String
        Public Property Data As New List(Of StretchItem)
    End Class

    ''' <summary>
    ''' A single text line of a label.
    ''' </summary>
    Public Class SingleLineConfig
        Inherits BoxConfig
    End Class

    ''' <summary>
    ''' A wrapped text block of a label.
    ''' </summary>
    Public Class TextConfig
        Inherits BoxConfig
        Public Property FontSize As Double = 3
        Public Property LineOffset As Double
        Public Property ParagraphOffset As Double
    End Class
End Namespace
