Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Data.SQLite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' The cable inlets of a project part (frmInlets): the glands counted in the material database,
''' grouped by the first three letters of their name ("M20"), laid out row by row on the chosen
''' gland plate, largest first, and written as a DXF of the plate with its holes.
''' </summary>
Public Class InletViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A gland size: how many the database holds and the hole diameter in mm (read from a metric
    ''' name such as "M20", else 0 until it is typed into the grid; 0 places no hole).
    ''' </summary>
    Public Class InletType
        Implements INotifyPropertyChanged
        Private m_Diameter As Double
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Property Name As String
        Public Property Count As Integer
        Public Property Diameter As Double
            Get
                Return m_Diameter
            End Get
            Set(value As Double)
                m_Diameter = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Diameter)))
            End Set
        End Property
    End Class

    Public Class InletPlate
        Public Property Name As String
        Public Property Width As Double
        Public Property Height As Double
        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1} x {2})", Name, Width, Height)
        End Function
    End Class

    ''' <summary>
    ''' One placed hole: centre and diameter in mm from the plate's top left corner.
    ''' </summary>
    Public Structure Inlet
        Public X As Double
        Public Y As Double
        Public Diameter As Double
        Public Name As String
    End Structure

    Private m_Plates As New List(Of InletPlate)
    Private m_Inlets As New List(Of Inlet)
    Private m_LayoutPlate As InletPlate
    Private m_Gap As Double = 5
    Private m_Margin As Double = 10

    Public Property AOKFilter As String = "%"
    Public Property BMKZFilter As String
    Public ReadOnly Property InletTypes As New ObservableCollection(Of InletType)
    ''' <summary>
    ''' The plates; its current item (the list's selection) is the one laid out.
    ''' </summary>
    Public ReadOnly Property Rectangles As ListCollectionView
    Public Property ExportFile As String = "{0}.dxf"
    Public Property CreateSubdirectories As Boolean

    Public ReadOnly Property ExportPath As String
        Get
            Return Config.MetalworkingMainDir
        End Get
    End Property

    Public ReadOnly Property Inlets As List(Of Inlet)
        Get
            Return m_Inlets
        End Get
    End Property

    Public Sub New()
        Try
            Dim Doc As New Xml.XmlDocument
            Using Stream = Application.GetContentStream(New Uri("/Inlets.xml", UriKind.Relative)).Stream
                Doc.Load(Stream)
            End Using
            Dim Root = Doc.DocumentElement
            ExportFile = Root.GetAttribute("file")
            CreateSubdirectories = Root.GetAttribute("subdirectories") = "true"
            m_Gap = Val(Root.GetAttribute("gap"))
            m_Margin = Val(Root.GetAttribute("margin"))
            For Each Node As Xml.XmlElement In Root.SelectNodes("plate")
                m_Plates.Add(New InletPlate With {.Name = Node.GetAttribute("name"), .Width = Val(Node.GetAttribute("width")), .Height = Val(Node.GetAttribute("height"))})
            Next
        Catch ex As Exception
            ' Without the file (also in the designer) there are no plates to choose.
        End Try
        Rectangles = New ListCollectionView(m_Plates)
    End Sub

    ''' <summary>
    ''' Counts the glands of the filtered groups; with a BMKZ filter the parts whose BMKZ holds it
    ''' are left out.
    ''' </summary>
    Public Sub Load()
        InletTypes.Clear()
        Using Conn As SQLiteConnection = SQL.Provider.GetConnection
            Conn.Open()
            Dim Cmd As SQLiteCommand
            If String.IsNullOrEmpty(BMKZFilter) Then
                Cmd = SQL.Provider.GetInlets1Command(Conn)
            Else
                Cmd = SQL.Provider.GetInlets2Command(Conn)
                Cmd.Parameters(2).Value = BMKZFilter
            End If
            ' Every kind of material row counts.
            Cmd.Parameters(0).Value = Integer.MaxValue
            Cmd.Parameters(1).Value = AOKFilter
            Using Reader = Cmd.ExecuteReader
                While Reader.Read
                    Dim Name As String = Reader("Name").ToString
                    Dim Size As Double = 0
                    If Name.StartsWith("M") Then Double.TryParse(Name.Substring(1), Size)
                    Dim Item As New InletType With {.Name = Name, .Count = CInt(Reader("Stk")), .Diameter = Size}
                    ' A diameter typed into the grid lays the holes out again.
                    AddHandler Item.PropertyChanged, Sub() CreateInlets()
                    InletTypes.Add(Item)
                End While
            End Using
        End Using
        CreateInlets()
    End Sub

    ''' <summary>
    ''' Places the holes on the current plate: largest first, left to right with the gap between
    ''' them, a new row when the plate's width is used up. Holes that do not fit any more are left
    ''' out.
    ''' </summary>
    Public Sub CreateInlets()
        m_Inlets = New List(Of Inlet)
        m_LayoutPlate = TryCast(Rectangles.CurrentItem, InletPlate)
        If m_LayoutPlate IsNot Nothing Then
            Dim X As Double = m_Margin, Y As Double = m_Margin, RowHeight As Double = 0
            For Each T In InletTypes.Where(Function(it) it.Diameter > 0).OrderByDescending(Function(it) it.Diameter)
                For i = 1 To T.Count
                    If X + T.Diameter > m_LayoutPlate.Width - m_Margin Then
                        X = m_Margin : Y += RowHeight + m_Gap : RowHeight = 0
                    End If
                    If Y + T.Diameter > m_LayoutPlate.Height - m_Margin Then Exit For
                    m_Inlets.Add(New Inlet With {.X = X + T.Diameter / 2, .Y = Y + T.Diameter / 2, .Diameter = T.Diameter, .Name = T.Name})
                    X += T.Diameter + m_Gap
                    RowHeight = Math.Max(RowHeight, T.Diameter)
                Next
            Next
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Inlets)))
    End Sub

    ''' <summary>
    ''' Draws the plate and its holes, one screen unit per mm; a changed plate is laid out first.
    ''' </summary>
    Public Sub RenderTo(List As IList)
        If Rectangles.CurrentItem IsNot m_LayoutPlate Then CreateInlets()
        If m_LayoutPlate Is Nothing Then Return
        Dim Plate As New Rectangle With {.Width = m_LayoutPlate.Width, .Height = m_LayoutPlate.Height, .Stroke = Brushes.Black, .Fill = Brushes.LightGray}
        List.Add(Plate)
        For Each Hole In m_Inlets
            Dim Circle As New Ellipse With {.Width = Hole.Diameter, .Height = Hole.Diameter, .Stroke = Brushes.Black, .Fill = Brushes.White, .ToolTip = Hole.Name}
            Canvas.SetLeft(Circle, Hole.X - Hole.Diameter / 2)
            Canvas.SetTop(Circle, Hole.Y - Hole.Diameter / 2)
            List.Add(Circle)
        Next
    End Sub

    ''' <summary>
    ''' Writes the plate outline (layer 0) and the holes (layer "Bohrungen") as an R12 DXF, in mm
    ''' with Y upwards.
    ''' </summary>
    Public Sub SaveToDxf(FileName As String)
        If Rectangles.CurrentItem IsNot m_LayoutPlate Then CreateInlets()
        Dim Inv = Globalization.CultureInfo.InvariantCulture
        Using Writer As New IO.StreamWriter(FileName, False, Text.Encoding.ASCII)
            Dim Pair = Sub(Code As Integer, Value As Object) Writer.Write(Code.ToString & vbCrLf & Convert.ToString(Value, Inv) & vbCrLf)
            Pair(0, "SECTION") : Pair(2, "ENTITIES")
            If m_LayoutPlate IsNot Nothing Then
                Dim W = m_LayoutPlate.Width, H = m_LayoutPlate.Height
                Dim Corners = {New Point(0, 0), New Point(W, 0), New Point(W, H), New Point(0, H), New Point(0, 0)}
                For i = 0 To 3
                    Pair(0, "LINE") : Pair(8, "0")
                    Pair(10, Corners(i).X) : Pair(20, Corners(i).Y) : Pair(11, Corners(i + 1).X) : Pair(21, Corners(i + 1).Y)
                Next
                For Each Hole In m_Inlets
                    Pair(0, "CIRCLE") : Pair(8, "Bohrungen")
                    Pair(10, Hole.X) : Pair(20, H - Hole.Y) : Pair(40, Hole.Diameter / 2)
                Next
            End If
            Pair(0, "ENDSEC") : Pair(0, "EOF")
        End Using
    End Sub
End Class
