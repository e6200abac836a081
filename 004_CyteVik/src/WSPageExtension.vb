Imports System.Runtime.CompilerServices
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Namespace Extensions

    ''' <summary>
    ''' Page queries of the editor: wires, pins, open ends, AOK areas and PLC data of a WSPage.
    ''' </summary>
    Public Module WSPageExtension

        Private Function Wires(ByVal Page As WSPage) As IEnumerable(Of WSWire)
            Return Page.Children.OfType(Of WSWire)
        End Function

        Private Function Pins(ByVal Page As WSPage) As IEnumerable(Of WSPin)
            Return Page.Children.OfType(Of WSPart).SelectMany(Function(x) x.Pins)
        End Function

        ''' <summary>
        ''' True when P is a point of a wire or lies on one of its segments.
        ''' </summary>
        Public Function IsOnWire(ByVal Wire As WSLine, ByVal P As WSPoint) As Boolean
            Dim Points As List(Of WSPoint) = Wire.Points
            For i As Integer = 0 To Points.Count - 1
                If Points(i) = P Then Return True
                If i > 0 AndAlso P.IsOnLine(Points(i - 1), Points(i)) Then Return True
            Next
            Return False
        End Function

        <Extension()>
        Public Function IsOnAnyWire(ByVal Page As WSPage, ByVal P As WSPoint) As Boolean
            Return Wires(Page).Any(Function(x) IsOnWire(x, P))
        End Function

        <Extension()>
        Public Function GetWireAtPoint(ByVal Page As WSPage, ByVal P As WSPoint) As WSWire
            Return Wires(Page).FirstOrDefault(Function(x) IsOnWire(x, P))
        End Function

        <Extension()>
        Public Function GetPinOnPoint(ByVal Page As WSPage, ByVal P As WSPoint) As WSPin
            Return Pins(Page).FirstOrDefault(Function(x) x.AbsolutePosition = P)
        End Function

        ''' <summary>
        ''' The nearest pin straight above, below, left or right of P (not on P itself), or Nothing.
        ''' </summary>
        <Extension()>
        Public Function GetNextPin(ByVal Page As WSPage, ByVal P As WSPoint) As WSPin
            Return Pins(Page).Where(Function(x) x.AbsolutePosition <> P AndAlso (x.AbsolutePosition.X = P.X OrElse x.AbsolutePosition.Y = P.Y)) _
                             .OrderBy(Function(x) Math.Abs(x.AbsolutePosition.X - P.X) + Math.Abs(x.AbsolutePosition.Y - P.Y)) _
                             .FirstOrDefault
        End Function

        ''' <summary>
        ''' Wire ends that touch no pin, no dot and no other wire.
        ''' </summary>
        <Extension()>
        Public Function GetOpenWireEnds(ByVal Page As WSPage) As List(Of WSPoint)
            Dim Result As New List(Of WSPoint)
            Dim Dots = Page.Children.OfType(Of WSDot).Select(Function(x) x.Position).ToList
            For Each Wire In Wires(Page).Where(Function(x) x.Points.Count > 1)
                For Each P In {Wire.Points.First, Wire.Points.Last}
                    Dim EndPoint As WSPoint = P
                    If GetPinOnPoint(Page, EndPoint) Is Nothing AndAlso Not Dots.Contains(EndPoint) AndAlso
                       Not Wires(Page).Any(Function(x) x IsNot Wire AndAlso IsOnWire(x, EndPoint)) Then Result.Add(EndPoint)
                Next
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Open ends of vertical wires, each facing away from its wire, named after the page.
        ''' </summary>
        <Extension()>
        Public Function GetVerticalOpenEnds(ByVal Page As WSPage) As List(Of OpenEnd)
            Dim Result As New List(Of OpenEnd)
            Dim Open = GetOpenWireEnds(Page)
            For Each Wire In Wires(Page).Where(Function(x) x.Points.Count > 1)
                Dim First As WSPoint = Wire.Points.First
                Dim Last As WSPoint = Wire.Points.Last
                If Open.Contains(First) AndAlso Wire.Points(1).X = First.X Then
                    Result.Add(New OpenEnd(Page.Name, Page.Id, Page.WSPageSize.X, First, Wire.Points(1)))
                End If
                If Open.Contains(Last) AndAlso Wire.Points(Wire.Points.Count - 2).X = Last.X Then
                    Result.Add(New OpenEnd(Page.Name, Page.Id, Page.WSPageSize.X, Last, Wire.Points(Wire.Points.Count - 2)))
                End If
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The wire texts with this value and the wires they sit on.
        ''' </summary>
        <Extension()>
        Public Function GetWireAndWireText(ByVal Page As WSPage, ByVal Value As String) As IEnumerable(Of ISelectable)
            Dim Result As New List(Of ISelectable)
            For Each Text As WSWireText In Page.Children.OfType(Of WSWireText).Where(Function(x) x.Value = Value)
                Result.Add(Text)
                Dim TextPosition As WSPoint = Text.Position
                Result.AddRange(Wires(Page).Where(Function(x) IsNearWire(x, TextPosition)))
            Next
            Return Result.Distinct
        End Function

        ''' <summary>
        ''' A wire text sits beside its wire: within 10 units of a segment.
        ''' </summary>
        Private Function IsNearWire(ByVal Wire As WSLine, ByVal P As WSPoint) As Boolean
            For i As Integer = 1 To Wire.Points.Count - 1
                Dim A As WSPoint = Wire.Points(i - 1)
                Dim B As WSPoint = Wire.Points(i)
                If P.X >= Math.Min(A.X, B.X) - 10 AndAlso P.X <= Math.Max(A.X, B.X) + 10 AndAlso
                   P.Y >= Math.Min(A.Y, B.Y) - 10 AndAlso P.Y <= Math.Max(A.Y, B.Y) + 10 Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The Id of the nearest terminal to the left in the same row that carries one.
        ''' </summary>
        <Extension()>
        Public Function GetIdFromLeftTerminal(ByVal Page As WSPage, ByVal Terminal As WSPart) As IdData
            Dim Left As WSPart = Page.Children.OfType(Of WSPart) _
                .Where(Function(x) x.Mode = PartMode.Terminal AndAlso x.Position.Y = Terminal.Position.Y AndAlso x.Position.X < Terminal.Position.X AndAlso x.Id.Value.Length > 0) _
                .OrderByDescending(Function(x) x.Position.X).FirstOrDefault
            If Left Is Nothing Then Return New IdData(String.Empty)
            Return New IdData(Left.Id.Value)
        End Function

        ''' <summary>
        ''' The AOK areas drawn on the page, in page order; Id is the area name joined with its
        ''' location ("=FELD" and "+LOC").
        ''' </summary>
        <Extension()>
        Public Function GetAOKRanges(ByVal Page As WSPage) As List(Of AOKRange)
            Return Page.Children.OfType(Of WSAOKRect).Select(Function(x) New AOKRange(x.Name.Value & x.Id.Value, x.Point1, x.Point2)).ToList
        End Function

        ''' <summary>
        ''' The PLC data of every part on the page; Nothing when there is none.
        ''' </summary>
        <Extension()>
        Public Function GetPLCData(ByVal Page As WSPage) As List(Of PLCData)
            Dim Result As New List(Of PLCData)
            For Each Part In Page.Children.OfType(Of WSPart)
                Dim Data = WSPartExtension.GetMyPLCData(Part)
                If Data IsNot Nothing Then Result.AddRange(Data)
            Next
            If Result.Count = 0 Then Return Nothing
            Return Result
        End Function

        ''' <summary>
        ''' The PLC data of one part; the page is not needed.
        ''' </summary>
        <Extension()>
        Public Function GetPLCData(ByVal Page As WSPage, ByVal Part As WSPart) As List(Of PLCData)
            Return WSPartExtension.GetMyPLCData(Part)
        End Function

        ''' <summary>
        ''' The first PLC main part on the page.
        ''' </summary>
        <Extension()>
        Public Function GetMainPart(ByVal Page As WSPage) As WSPart
            Return Page.Children.OfType(Of WSPart).FirstOrDefault(Function(x) WSPartExtension.IsPLCMainPart(x))
        End Function

        ''' <summary>
        ''' A page read from page-file bytes (the clipboard format); Nothing for no bytes.
        ''' </summary>
        <Extension()>
        Public Function FromArray(ByVal Bytes As Byte()) As WSPage
            If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Nothing
            Using Str As New IO.MemoryStream(Bytes)
                Return WSPage.Open(Str)
            End Using
        End Function

        ''' <summary>
        ''' Connects a part placed on a wire: a wire segment running through two of its pins is
        ''' cut there, so the wire ends on the pins and nothing runs through the part.
        ''' </summary>
        <Extension()>
        Public Sub ConnectPart(ByVal Page As WSPage, ByVal Part As WSPart)
            Dim PinPoints = Part.Pins.Select(Function(x) x.AbsolutePosition).ToList
            For Each Wire In Wires(Page).ToList
                For i As Integer = 1 To Wire.Points.Count - 1
                    Dim A As WSPoint = Wire.Points(i - 1)
                    Dim B As WSPoint = Wire.Points(i)
                    Dim Inside = PinPoints.Where(Function(p) p <> A AndAlso p <> B AndAlso p.IsOnLine(A, B)).OrderBy(Function(p) Math.Abs(p.X - A.X) + Math.Abs(p.Y - A.Y)).ToList
                    If Inside.Count < 2 Then Continue For
                    Dim Tail As WSWire = WSFactory.CreateWSWire(Wire.Style)
                    Tail.Points.Add(Inside.Last)
                    Tail.Points.AddRange(Wire.Points.Skip(i))
                    Wire.Points.RemoveRange(i, Wire.Points.Count - i)
                    Wire.Points.Add(Inside.First)
                    Page.Children.Add(Tail)
                    Exit For
                Next
            Next
        End Sub

        ''' <summary>
        ''' The reverse of ConnectPart: two wires that end on two pins of the part in one straight
        ''' line are joined into one again.
        ''' </summary>
        <Extension()>
        Public Sub DisconnectPart(ByVal Page As WSPage, ByVal Part As WSPart)
            Dim PinPoints = Part.Pins.Select(Function(x) x.AbsolutePosition).ToList
            For Each P1 In PinPoints
                For Each P2 In PinPoints
                    If P1 = P2 OrElse (P1.X <> P2.X AndAlso P1.Y <> P2.Y) Then Continue For
                    Dim First As WSWire = Wires(Page).FirstOrDefault(Function(w) w.Points.Count > 1 AndAlso w.Points.Last = P1)
                    Dim Second As WSWire = Wires(Page).FirstOrDefault(Function(w) w IsNot First AndAlso w.Points.Count > 1 AndAlso w.Points.First = P2)
                    If First Is Nothing OrElse Second Is Nothing Then Continue For
                    First.Points.AddRange(Second.Points)
                    Page.Children.Remove(Second)
                Next
            Next
        End Sub

    End Module

End Namespace
