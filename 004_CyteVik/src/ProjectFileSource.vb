Imports System.IO
Imports System.Xml.Serialization
Imports Teldatra.CadLib

''' <summary>
''' A project's drawing folder as page source, with its PLC database: the file plc.xml in the same
''' folder.
''' </summary>
Public Class ProjectFileSource
    Inherits FileSystemSource(Of IPLCDatabase)

    Public Sub New(Directory As String)
        MyBase.New(Directory)
    End Sub

    Public Overrides Function GetPLCDatabase() As IPLCDatabase
        Return New PLCFileDatabase(Path.Combine(m_Directory, PLCFileDatabase.FileName))
    End Function

    Public Overrides Function DeletePLCDatabase() As Boolean
        Dim FileName As String = Path.Combine(m_Directory, PLCFileDatabase.FileName)
        If Not File.Exists(FileName) Then Return False
        File.Delete(FileName)
        Return True
    End Function
End Class

''' <summary>
''' The PLC database of a project as one XML file: the data points (key: BEZUG, the full id of the
''' part they belong to, and PNAME, the address) and the main parts with the page they are drawn
''' on. The file is read when the database is opened and written by Close.
''' </summary>
Public Class PLCFileDatabase
    Implements IPLCDatabase

    Public Const FileName As String = "plc.xml"

    ''' <summary>
    ''' A main part; State 0 is free, any other value drawn on Page.
    ''' </summary>
    Public Class MainPartEntry
        Public Property Id As String
        Public Property Name As String
        Public Property Page As String
        Public Property State As Integer
    End Class

    <XmlRoot("plc")>
    Public Class Content
        Public Property DataPoints As New List(Of PLCDataPoint)
        Public Property MainParts As New List(Of MainPartEntry)
    End Class

    Private m_File As String
    Private m_Content As New Content

    Public Sub New(File As String)
        m_File = File
        If IO.File.Exists(File) Then
            Using Stream = IO.File.OpenRead(File)
                m_Content = DirectCast(New XmlSerializer(GetType(Content)).Deserialize(Stream), Content)
            End Using
        End If
    End Sub

    Public Function GetFreeDataPoints() As List(Of PLCDataPoint) Implements IPLCDatabase.GetFreeDataPoints
        Return m_Content.DataPoints.Where(Function(x) Not x.ISTDA).ToList
    End Function

    Public Function GetFreeMainParts() As List(Of PLCMainPart) Implements IPLCDatabase.GetFreeMainParts
        Return m_Content.MainParts.Where(Function(x) x.State = 0).Select(Function(x) New PLCMainPart With {.Id = x.Id, .Name = x.Name}).ToList
    End Function

    Private Function Find(BEZUG As String, PNAME As String) As PLCDataPoint
        Return m_Content.DataPoints.FirstOrDefault(Function(x) x.BEZUG = BEZUG AndAlso x.PNAME = PNAME)
    End Function

    Public Sub UpdateDataPoints(Points As List(Of PLCDataPoint)) Implements IPLCDatabase.UpdateDataPoints
        For Each Point In Points
            Dim Stored = Find(Point.BEZUG, Point.PNAME)
            If Stored Is Nothing Then
                m_Content.DataPoints.Add(Point)
            ElseIf Stored IsNot Point Then
                Stored.BLATT = Point.BLATT
                Stored.XPFAD = Point.XPFAD
                Stored.ISTDA = Point.ISTDA
            End If
        Next
    End Sub

    ''' <summary>
    ''' A connected PLC part carries the data point's BEZUG as id and its PNAME as pin name (see the
    ''' PLCConnector); those points on this page, and the page's main part, become free again.
    ''' </summary>
    Public Function DisconnectParts(Page As WSPage, Ranges As List(Of AOKRange)) As Boolean Implements IPLCDatabase.DisconnectParts
        Dim Freed As Boolean = False
        Dim PageId As String = Page.Id.GetPageId
        ' GetPLCData gives Nothing for a page without PLC parts (e.g. only plain parts deleted).
        For Each Data As PLCData In If(Page.GetPLCData, New List(Of PLCData))
            Dim Id As String = Data.Part.Id.FullId(Ranges).ToString
            For Each Pin In Data.Pins
                Dim Point = Find(Id, Pin.Name)
                If Point IsNot Nothing AndAlso Point.ISTDA AndAlso (String.IsNullOrEmpty(Point.BLATT) OrElse Point.BLATT = PageId) Then
                    Point.ISTDA = False : Point.BLATT = Nothing : Point.XPFAD = 0
                    Freed = True
                End If
            Next
        Next
        Dim MainPart = Page.GetMainPart
        If MainPart IsNot Nothing Then
            Dim Entry = m_Content.MainParts.FirstOrDefault(Function(x) x.Id = MainPart.Id.FullId(Ranges).ToString AndAlso x.State <> 0)
            If Entry IsNot Nothing Then
                Entry.State = 0 : Entry.Page = Nothing
                Freed = True
            End If
        End If
        Return Freed
    End Function

    ''' <summary>
    ''' Stores each address of the parts as a data point (PNAME the first pin's name, KOMTEXT the
    ''' address text, SYMTEXT the symbol), and each part as a main part that is still free. A part on
    ''' a page is connected there at once.
    ''' </summary>
    Public Sub WritePLCDataToDB(Data As List(Of PLCData), Ranges As List(Of AOKRange)) Implements IPLCDatabase.WritePLCDataToDB
        For Each d In Data
            Dim Id As String = d.Part.Id.FullId(Ranges).ToString
            Dim Page As WSPage = TryCast(d.Part.Parent, WSPage)
            Dim Point = Find(Id, d.Name)
            If Point Is Nothing Then
                Point = New PLCDataPoint With {.BEZUG = Id, .PNAME = d.Name}
                m_Content.DataPoints.Add(Point)
            End If
            Point.KOMTEXT = d.Value
            Point.SYMTEXT = d.Symbol
            Point.ISTDA = Page IsNot Nothing
            If Page IsNot Nothing Then
                Point.BLATT = Page.Id.GetPageId
                Point.XPFAD = CInt(d.Part.Position.X * 10.0# / Page.WSPageSize.X)
            End If
            If Not m_Content.MainParts.Any(Function(x) x.Id = Id) Then
                m_Content.MainParts.Add(New MainPartEntry With {.Id = Id, .Name = d.Part.Name.Value})
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the addresses of a part from the data points of main part Id, in their stored order,
    ''' and marks those points connected.
    ''' </summary>
    Public Sub WritePLCDataToPart(Id As String, Data As List(Of PLCData)) Implements IPLCDatabase.WritePLCDataToPart
        Dim Points = m_Content.DataPoints.Where(Function(x) x.BEZUG = Id).ToList
        For i = 0 To Math.Min(Points.Count, Data.Count) - 1
            Data(i).Value = Points(i).KOMTEXT
            Data(i).Symbol = Points(i).SYMTEXT
            Data(i).SetPinData(Points(i))
            Points(i).ISTDA = True
            Dim Page As WSPage = TryCast(Data(i).Part.Parent, WSPage)
            If Page IsNot Nothing Then Points(i).BLATT = Page.Id.GetPageId
        Next
    End Sub

    Public Sub ConnectMainPart(Id As String, PageId As String, State As Integer) Implements IPLCDatabase.ConnectMainPart
        Dim Entry = m_Content.MainParts.FirstOrDefault(Function(x) x.Id = Id)
        If Entry Is Nothing Then
            Entry = New MainPartEntry With {.Id = Id}
            m_Content.MainParts.Add(Entry)
        End If
        Entry.Page = PageId
        Entry.State = State
    End Sub

    Public Sub Close() Implements IPLCDatabase.Close
        Using Stream = IO.File.Create(m_File)
            Call New XmlSerializer(GetType(Content)).Serialize(Stream, m_Content)
        End Using
    End Sub
End Class
