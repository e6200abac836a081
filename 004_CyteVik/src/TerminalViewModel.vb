Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports Teldatra.CadLib

''' <summary>
''' The terminal strips of a project part (frmTerminal) as one drawing object: every strip of the
''' material database whose group starts with Filter, each terminal as wide as the chosen terminal
''' type gives for its wire size, with an end block at both ends and the strip's name in front.
''' Any change of a setting draws the strips again and raises PropertyChanged, and the object can
''' go onto a page like any part.
''' </summary>
Partial Public Class TerminalViewModel
    Inherits WSDataObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Enum ShieldingMode
        None
        ''' <summary>
        ''' A shield bar beside every strip that has cables on it.
        ''' </summary>
        OnSometimesNeeded
    End Enum

    ''' <summary>
    ''' Drawing units per mm, and the height of a terminal in mm.
    ''' </summary>
    Private Const cScale As Double = 2
    Private Const cHeight As Double = 40
    ''' <summary>
    ''' With WrapRows a strip continues in a new row after this many mm.
    ''' </summary>
    Private Const cWrapLength As Double = 300

    Private Class Terminal
        Public Strip As String
        Public Name As String
        Public Size As String
        Public Cable As String
    End Class

    Private m_Terminals As New List(Of Terminal)
    Private m_Part As WSPart = WSPart.CreateNew(New WSPoint(20, 20))
    Private m_TerminalType As String
    Private m_Shielding As ShieldingMode
    Private m_IsTransparent, m_ForceHorizontal, m_WrapRows, m_VerticalText As Boolean

    ''' <summary>
    ''' The start of the group (AOK) the strips are taken from; empty for all.
    ''' </summary>
    Public Property Filter As String = String.Empty

    Public Property TerminalType As String
        Get
            Return m_TerminalType
        End Get
        Set(value As String)
            m_TerminalType = value : Build()
        End Set
    End Property
    Public Property Shielding As ShieldingMode
        Get
            Return m_Shielding
        End Get
        Set(value As ShieldingMode)
            m_Shielding = value : Build()
        End Set
    End Property
    Public Property IsTransparent As Boolean
        Get
            Return m_IsTransparent
        End Get
        Set(value As Boolean)
            m_IsTransparent = value : Build()
        End Set
    End Property
    Public Property ForceHorizontal As Boolean
        Get
            Return m_ForceHorizontal
        End Get
        Set(value As Boolean)
            m_ForceHorizontal = value : Build()
        End Set
    End Property
    Public Property WrapRows As Boolean
        Get
            Return m_WrapRows
        End Get
        Set(value As Boolean)
            m_WrapRows = value : Build()
        End Set
    End Property
    Public Property VerticalText As Boolean
        Get
            Return m_VerticalText
        End Get
        Set(value As Boolean)
            m_VerticalText = value : Build()
        End Set
    End Property

    ''' <summary>
    ''' The names of the terminal types of Terminals.xml.
    ''' </summary>
    Public ReadOnly Property TerminalTypes As List(Of String)
        Get
            Dim Doc = LoadTypes()
            If Doc Is Nothing Then Return New List(Of String)
            Return Doc.SelectNodes("terminals/terminal").Cast(Of Xml.XmlElement).Select(Function(x) x.GetAttribute("name")).ToList
        End Get
    End Property

    ''' <summary>
    ''' The widths of a terminal type; Nothing for an unknown type.
    ''' </summary>
    Public Shared Function LoadTerminals(Name As String) As TerminalSet
        Dim Doc = LoadTypes()
        If Doc Is Nothing OrElse Name Is Nothing Then Return Nothing
        Dim Node = Doc.SelectNodes("terminals/terminal").Cast(Of Xml.XmlElement).FirstOrDefault(Function(x) x.GetAttribute("name") = Name)
        If Node Is Nothing Then Return Nothing
        Dim Result As New TerminalSet
        For Each Width As Xml.XmlElement In Node.SelectNodes("width")
            Result(Width.GetAttribute("size")) = Double.Parse(Width.GetAttribute("value"), Globalization.CultureInfo.InvariantCulture)
        Next
        Return Result
    End Function

    Private Shared Function LoadTypes() As Xml.XmlDocument
        Try
            Dim Doc As New Xml.XmlDocument
            Using Stream = Application.GetContentStream(New Uri("/Terminals.xml", UriKind.Relative)).Stream
                Doc.Load(Stream)
            End Using
            Return Doc
        Catch ex As Exception
            ' Without the file (also in the designer) there are no types.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the terminals of the strips in Filter, in strip and connection order, and draws them.
    ''' </summary>
    Public Sub Load()
        m_Terminals.Clear()
        Using Conn = SQL.Provider.GetConnection
            Conn.Open()
            Dim Cmd = SQL.Provider.GetGenerateTerminalsCommand(Conn)
            Cmd.Parameters(0).Value = MaterialState.Filter_Terminal
            Cmd.Parameters(1).Value = MaterialState.Filter_Pin
            Cmd.Parameters(2).Value = Filter
            Cmd.Parameters(3).Value = "%"
            Using Reader = Cmd.ExecuteReader
                While Reader.Read
                    m_Terminals.Add(New Terminal With {.Strip = Reader("Term").ToString, .Name = Reader("Name").ToString, .Size = Reader("Size").ToString, .Cable = Reader("Cable").ToString})
                End While
            End Using
        End Using
        Build()
    End Sub

    ''' <summary>
    ''' Draws the strips into the inner part: one row (or with ForceHorizontal off, one column) per
    ''' strip; WrapRows breaks a strip after cWrapLength mm.
    ''' </summary>
    Private Sub Build()
        m_Part = WSPart.CreateNew(New WSPoint(20, 20))
        Dim Widths As TerminalSet = LoadTerminals(m_TerminalType)
        If Widths IsNot Nothing AndAlso Widths.ContainsKey("") AndAlso Widths.ContainsKey("Block") Then
            Dim Row As Integer = 0
            For Each Strip In m_Terminals.GroupBy(Function(x) x.Strip)
                Dim Pos As Double = 0
                AddText(Strip.Key, Row, -5, m_VerticalText)
                AddBox(Row, Pos, Widths("Block"), ColorType.Black, Nothing) : Pos += Widths("Block")
                For Each T In Strip
                    Dim W As Double = If(Widths.ContainsKey(T.Size), Widths(T.Size), Widths(""))
                    If m_WrapRows AndAlso Pos + W > cWrapLength Then Row += 1 : Pos = 0
                    Dim Color As ColorType = If(T.Name.EndsWith("_PE"), ColorType.Green, If(T.Name.EndsWith("_N"), ColorType.Blue, ColorType.Gray))
                    AddBox(Row, Pos, W, Color, T.Cable)
                    Pos += W
                Next
                AddBox(Row, Pos, Widths("Block"), ColorType.Black, Nothing) : Pos += Widths("Block")
                If m_Shielding = ShieldingMode.OnSometimesNeeded AndAlso Strip.Any(Function(x) x.Cable.Length > 0) Then AddShield(Row, Pos)
                Row += 1
            Next
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
    End Sub

    ''' <summary>
    ''' A point Along mm down the strip in row Row, Across mm into the terminal.
    ''' </summary>
    Private Function StripPoint(Row As Integer, Along As Double, Across As Double) As WSPoint
        Dim RowOffset As Double = Row * (cHeight + 30) + 40
        If m_ForceHorizontal Then Return New WSPoint(CShort(Along * cScale), CShort((RowOffset + Across) * cScale))
        Return New WSPoint(CShort((RowOffset + Across) * cScale), CShort(Along * cScale))
    End Function

    Private Sub AddBox(Row As Integer, Along As Double, Width As Double, Color As ColorType, Cable As String)
        Dim P1 = StripPoint(Row, Along, 0), P2 = StripPoint(Row, Along + Width, cHeight)
        Dim Box As WSRect = If(m_IsTransparent, WSFactory.CreateWSRect(0, 1, Color), WSFactory.CreateWSFilledRect(Color))
        If m_IsTransparent Then Box.Color = ColorType.Frame
        Box.Position = P1 : Box.Point1 = P1 : Box.Point2 = P2
        m_Part.Children.Add(Box)
        If Not String.IsNullOrEmpty(Cable) Then
            Dim Text As New WSText(m_Part.Position, Cable) With {.Position = StripPoint(Row, Along + Width / 2, cHeight + 2), .FontSize = 4}
            Text.Orientation = If(m_ForceHorizontal, WSText.TextOrientation.Vertical, WSText.TextOrientation.Horizontal)
            m_Part.Children.Add(Text)
        End If
    End Sub

    Private Sub AddText(Value As String, Row As Integer, Along As Double, Vertical As Boolean)
        Dim Text As New WSText(m_Part.Position, Value) With {.Position = StripPoint(Row, Along, cHeight / 2), .FontSize = 8, .Padding = WSText.TextPadding.RightMiddle}
        If Vertical Then Text.Orientation = WSText.TextOrientation.Vertical
        m_Part.Children.Add(Text)
    End Sub

    Private Sub AddShield(Row As Integer, Length As Double)
        Dim Line = WSFactory.CreateWSLine(0, 2, ColorType.Shield)
        Line.Points.Add(StripPoint(Row, 0, -5))
        Line.Points.Add(StripPoint(Row, Length, -5))
        Line.Position = Line.Points(0)
        m_Part.Children.Add(Line)
    End Sub

#Region "WSDataObject"
    ''' <summary>
    ''' On a page the strips are one part.
    ''' </summary>
    Public Overrides Sub Write(writer As BinaryWriter)
        m_Part.Write(writer)
    End Sub

    Public Overrides Sub WriteSubPart(writer As BinaryWriter)
        m_Part.WriteSubPart(writer)
    End Sub

    Public Overrides Sub RenderTo(List As IList)
        m_Part.RenderTo(List)
    End Sub

    Public Overrides ReadOnly Property Length As Integer
        Get
            Return m_Part.Length
        End Get
    End Property
#End Region

End Class
