' Builds WireSocket records, each a run of connection points in one row that share a facing
' direction, stored as X offsets from the first point. Sockets come from a page's vertical open
' wire ends (FromWSPage), from a part's top and bottom pin rows (FromWSPart), or from every PLC
' sub-part on a macro's page (FromWSMacro). Page sockets are named by tracing wires with
' GetConnectedObject and classifying what GetName reaches. The comparison operators look only at
' direction and offset pattern, so sockets at different places can be checked for fit.
Imports System.Windows
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Public Class WireSocket
    Public Name As String
    Public Position As WSPoint
    Public Direction As Controls.ExpandDirection
    Public Pins As List(Of Integer)
    Public Property Part As WSPart

    ''' <summary>
    ''' The socket takes the pins at a part's top edge: its ends face Down, with the wires coming
    ''' from above (FromWSPart gives those pins Down).
    ''' </summary>
    Public ReadOnly Property IsInput As Boolean
        Get
            Return Direction = Controls.ExpandDirection.Down
        End Get
    End Property

    ''' <summary>
    ''' Which free sockets are taken (InsertNextDP): IsOutputOnly takes only sockets whose wires
    ''' lead to outputs (DO, AO); MatchY only sockets whose signal kind could be read.
    ''' </summary>
    Public Class FilterInfo
        Public IsOutputOnly As Boolean
        Public MatchY As Boolean

        ''' <summary>
        ''' Example: with IsOutputOnly set and MatchY clear, a socket named "DI" fails and one named
        ''' "AO" passes; with only MatchY set, any socket with a non-empty name passes.
        ''' </summary>
        Public ReadOnly Property Matches As Func(Of WireSocket, Boolean)
            Get
                Return Function(x) (Not IsOutputOnly OrElse x.Name = "DO" OrElse x.Name = "AO") AndAlso (Not MatchY OrElse Not String.IsNullOrEmpty(x.Name))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the wire from the open end, then classifies what it reaches: a pin is classified by
    ''' its part's mode, and a dot by where it lies relative to the end. Every case either returns
    ''' or hops further, and it gives up with an empty name after five hops.
    ''' </summary>
    Private Function GetName(OpenEnd As OpenEnd, Page As WSPage) As String
        Dim CenterObj As WSDataObject = GetConnectedObject(OpenEnd.Position, Page)
        For i As Integer = 1 To 5
            If TypeOf CenterObj Is WSPin Then
                Dim Part As WSPart = DirectCast(CenterObj.Parent, WSPart)
                Select Case Part.Mode
                    Case PartMode.Input
                        Return "DI"
                    Case PartMode.Output
                        ' Output parts are not classified directly: the trace jumps to whatever is
                        ' wired to the part's first pin, and the next pass of the loop classifies
                        ' that instead.
                        CenterObj = GetConnectedObject(Part.Pins.First.AbsolutePosition, Page)
                    Case PartMode.Symbol
                        If DirectCast(CenterObj, WSPin).Number.StartsWith("A") Then
                            Return "DO"
                        Else
                            Return String.Empty
                        End If
                    Case Else
                        ' Strips the digits from the last "-" segment of the part identifier, so
                        ' "-12B3" gives "B".
                        Select Case Text.RegularExpressions.Regex.Replace(Part.Id.Value.Split("-").Last, "[\d]", "")
                            Case "B"
                                Return "AI"
                            Case "S"
                                Return "DI"
                            Case "Y"
                                Return "AO"
                            Case Else
                                Return String.Empty
                        End Select
                End Select
            ElseIf TypeOf CenterObj Is WSDot Then
                ' A dot with a smaller Y than the end gives DO, a dot on the same X gives AO, and
                ' a dot offset sideways gives no name.
                If CenterObj.Position.Y < OpenEnd.Position.Y Then
                    Return "DO"
                Else
                    If CenterObj.Position.X = OpenEnd.Position.X Then
                        Return "AO"
                    Else
                        Return String.Empty
                    End If
                End If
            Else
                Return String.Empty
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Takes the first wire that starts at Position and moves to its end point; only if no wire
    ''' starts there does it try the first wire ending there and move to its start. At the far point
    ''' a pin wins; otherwise it returns the first other child placed there, or Nothing.
    ''' </summary>
    Private Function GetConnectedObject(Position As WSPoint, Page As WSPage) As WSDataObject
        Dim CenterPos As WSPoint = Position
        Dim Wire As WSWire = Page.Children.OfType(Of WSWire).Where(Function(x) x.Points.First = CenterPos).FirstOrDefault

        If Wire IsNot Nothing Then
            CenterPos = Wire.Points.Last
            Dim Pin As WSPin = Page.GetPinOnPoint(CenterPos)
            If Pin IsNot Nothing Then Return Pin
            Return Page.Children.Where(Function(x) x.Position = CenterPos AndAlso Not x Is Wire).FirstOrDefault
        Else
            Wire = Page.Children.OfType(Of WSWire).Where(Function(x) x.Points.Last = CenterPos).FirstOrDefault
            If Wire IsNot Nothing Then
                CenterPos = Wire.Points.First
                Dim Pin As WSPin = Page.GetPinOnPoint(CenterPos)
                If Pin IsNot Nothing Then Return Pin
                Return Page.Children.Where(Function(x) x.Position = CenterPos AndAlso Not x Is Wire).FirstOrDefault
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Ends are expected already sorted along the row, as FromWSPage supplies them.
    ''' </summary>
    Public Sub New(OpenEnds As List(Of OpenEnd), Page As WSPage)
        Pins = New List(Of Integer)
        If OpenEnds.Count = 0 Then Exit Sub

        Dim CurrentPosition As WSPoint = OpenEnds.First.Position
        Position = CurrentPosition
        Direction = OpenEnds.First.Direction

        ' Only ends with the first end's direction and Y join, so the first end always yields
        ' offset 0 and a name lookup.
        For Each Pin As OpenEnd In OpenEnds.Where(Function(x) x.Direction = Direction AndAlso x.Position.Y = CurrentPosition.Y)
            ' The run stops at the first gap over 30 from the previous end, and later ends are
            ' ignored. For example, ends at X 100, 110, 120, 160 give Pins 0, 10, 20.
            If CShort(Pin.Position.X - CurrentPosition.X) > 30 Then Exit Sub
            CurrentPosition = Pin.Position
            Me.Pins.Add(CInt(CShort(CurrentPosition.X - Position.X)))
            If String.IsNullOrEmpty(Me.Name) Then Me.Name = GetName(Pin, Page)
        Next
    End Sub

    ''' <summary>
    ''' Same gap rule as the open-end constructor, but the name is the letters of the first pin
    ''' whose letters are non-empty.
    ''' </summary>
    Public Sub New(Pins As List(Of WSPin), Direction As Controls.ExpandDirection)
        Me.Pins = New List(Of Integer)
        If Pins.Count = 0 Then Exit Sub
        Dim CurrentPosition As WSPoint = Pins.First.AbsolutePosition
        Position = CurrentPosition
        Me.Direction = Direction
        For Each Pin As WSPin In Pins
            If CShort(Pin.AbsolutePosition.X - CurrentPosition.X) > 30 Then Exit Sub
            CurrentPosition = Pin.AbsolutePosition
            Me.Pins.Add(CInt(CShort(CurrentPosition.X - Position.X)))
            If String.IsNullOrEmpty(Me.Name) Then
                Me.Name = Text.RegularExpressions.Regex.Replace(Pin.Name, "[^A-Za-z]", "")
            End If
        Next
    End Sub

    Public Shared Function FromWSPart(Part As WSPart) As List(Of WireSocket)
        FromWSPart = New List(Of WireSocket)
        Dim Pins As List(Of WSPin)
        Pins = Part.Pins.Where(Function(x) x.Position.Y = 0).OrderBy(Function(x) x.Position.ToLinear).ToList
        If Pins.Count > 0 Then
            Dim WS As New WireSocket(Pins, Controls.ExpandDirection.Down)
            If Not WS.Name Is Nothing Then
                ' This overrides the constructor's choice, so the name is the first pin's letters
                ' even when that pin has none.
                WS.Name = Text.RegularExpressions.Regex.Replace(Pins.First.Name, "[^A-Za-z]", "")
                WS.Part = Part
                FromWSPart.Add(WS)
            End If
        End If
        ' Pins on the bottom edge (Y equal to the part height) form a second socket that faces Up,
        ' after the top-edge socket.
        Pins = Part.Pins.Where(Function(x) x.Position.Y = Part.Size.Y).OrderBy(Function(x) x.Position.ToLinear).ToList
        If Pins.Count > 0 Then
            Dim WS As New WireSocket(Pins, Controls.ExpandDirection.Up)
            If Not WS.Name Is Nothing Then
                WS.Part = Part
                FromWSPart.Add(WS)
            End If
        End If
    End Function

    ''' <summary>
    ''' Repeatedly builds one socket from the open ends that lie beyond CurrentId.Point in ToLinear
    ''' order, then moves that point to the socket's last pin. Each pass therefore starts after the
    ''' previous socket, and the loop ends once no open ends remain beyond it.
    ''' </summary>
    Public Shared Function FromWSPage(Page As WSPage) As List(Of WireSocket)
        FromWSPage = New List(Of WireSocket)
        Dim OpenEnds As List(Of OpenEnd)
        Dim CurrentId As PageUri = Page.Id
        Do
            OpenEnds = Page.GetVerticalOpenEnds
            OpenEnds = OpenEnds.Where(Function(x) x.Position.ToLinear > CurrentId.Point.ToLinear).OrderBy(Function(x) x.Position.ToLinear).ToList
            If OpenEnds.Count > 0 Then
                Dim WS As New WireSocket(OpenEnds, Page)
                If WS.Name Is Nothing Then
                    Exit Do
                End If
                FromWSPage.Add(WS)
                CurrentId.Point = New WSPoint(CShort(OpenEnds.First.Position.X + WS.Pins.Last), OpenEnds.First.Position.Y)
            End If
        Loop Until OpenEnds.Count = 0
    End Function

    ''' <summary>
    ''' Collects the top and bottom sockets of every PLC sub-part in page child order.
    ''' </summary>
    Public Shared Function FromWSMacro(Macro As WSMacro) As List(Of WireSocket)
        Dim Parts As IEnumerable(Of WSPart)
        Parts = Macro.Page.Children.OfType(Of WSPart).Where(Function(x) x.IsPLCSubPart)
        Return Parts.SelectMany(Function(x) FromWSPart(x)).ToList
    End Function

    ''' <summary>
    ''' True when both sockets share a direction and Obj2's offsets are a prefix of Obj1's. For
    ''' example, {0, 10, 20} &gt;= {0, 10} is true, but {0, 10} &gt;= {0, 10, 20} is false.
    ''' </summary>
    Shared Operator >=(Obj1 As WireSocket, Obj2 As WireSocket) As Boolean
        If Obj1.Direction <> Obj2.Direction OrElse Obj1.Pins.Count < Obj2.Pins.Count Then Return False
        For Pin As Integer = 0 To Obj2.Pins.Count - 1
            If Obj1.Pins(Pin) <> Obj2.Pins(Pin) Then Return False
        Next
        Return True
    End Operator

    ''' <summary>
    ''' The mirror of &gt;=: Obj1's offsets must be a prefix of Obj2's.
    ''' </summary>
    Shared Operator <=(Obj1 As WireSocket, Obj2 As WireSocket) As Boolean
        If Obj1.Direction <> Obj2.Direction OrElse Obj1.Pins.Count > Obj2.Pins.Count Then Return False
        For Pin As Integer = 0 To Obj1.Pins.Count - 1
            If Obj1.Pins(Pin) <> Obj2.Pins(Pin) Then Return False
        Next
        Return True
    End Operator

    ''' <summary>
    ''' Equal means the same direction and the same offsets in order; positions and names are not
    ''' compared.
    ''' </summary>
    Shared Operator =(Obj1 As WireSocket, Obj2 As WireSocket) As Boolean
        If Obj1.Direction <> Obj2.Direction OrElse Obj1.Pins.Count <> Obj2.Pins.Count Then Return False
        For Pin As Integer = 0 To Obj2.Pins.Count - 1
            If Obj1.Pins(Pin) <> Obj2.Pins(Pin) Then Return False
        Next
        Return True
    End Operator

    Shared Operator <>(Obj1 As WireSocket, Obj2 As WireSocket) As Boolean
        If Obj1.Direction <> Obj2.Direction OrElse Obj1.Pins.Count <> Obj2.Pins.Count Then Return True
        For Pin As Integer = 0 To Obj2.Pins.Count - 1
            If Obj1.Pins(Pin) <> Obj2.Pins(Pin) Then Return True
        Next
        Return False
    End Operator
End Class
