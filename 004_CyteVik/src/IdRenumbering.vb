Imports System.Text.RegularExpressions
Imports Teldatra.CadLib

''' <summary>
''' The numbering rule of the board's Rename*Ids commands: ids are numbered anew per letter prefix
''' (and per area and location) in the order they are given, 1, 2, 3 ...; an id that stands more
''' than once (a coil and its contacts) keeps one new number.
''' </summary>
Public Module IdRenumbering

    <Flags>
    Public Enum Scope
        Standard = 1
        PLC = 2
        Cable = 4
    End Enum

    Private ReadOnly Numbered As New Regex("^(-?\D*?)(\d+)$")

    ''' <summary>
    ''' The old ids that change, with their new ids. Ids without a trailing number stay.
    ''' </summary>
    Public Function Renumber(ByVal Ids As IEnumerable(Of String)) As Dictionary(Of String, String)
        Dim Result As New Dictionary(Of String, String)
        Dim Counters As New Dictionary(Of String, Integer)
        Dim Seen As New HashSet(Of String)
        For Each Id In Ids
            If Not Seen.Add(Id) Then Continue For
            Dim Data As New IdData(Id)
            Dim M As Match = Numbered.Match(Data.Id)
            If Not M.Success Then Continue For
            Dim Key As String = Data.AK & Data.OK & M.Groups(1).Value
            Dim Counter As Integer
            Counters.TryGetValue(Key, Counter)
            Counter += 1
            Counters(Key) = Counter
            Dim NewId As String = Data.AK & Data.OK & M.Groups(1).Value & Counter.ToString
            If NewId <> Id Then Result.Add(Id, NewId)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' PLC parts belong to PLC, cable wires to Cable, every other part with an id to Standard.
    ''' </summary>
    Public Function InScope(ByVal Scope As Scope, ByVal Mode As WSDataObject.PartMode) As Boolean
        Select Case Mode
            Case WSDataObject.PartMode.Plc, WSDataObject.PartMode.SPS, WSDataObject.PartMode.PLCConfig
                Return (Scope And Scope.PLC) <> 0
            Case WSDataObject.PartMode.CableWire, WSDataObject.PartMode.Shield
                Return (Scope And Scope.Cable) <> 0
            Case Else
                Return (Scope And Scope.Standard) <> 0
        End Select
    End Function

End Module
