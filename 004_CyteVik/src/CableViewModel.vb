''' <summary>
''' Turns a cable record into a flat row of display text and merges rows that share an Id. The
''' CableData constructor takes the first connected part as source and the last as target, then
''' computes a Sort key. Group orders rows by that key and buckets them by Id. It then feeds each
''' bucket to the list constructor, which keeps the first row's fields, sums Count and concatenates
''' Positions.
''' </summary>
Public Class CableViewModel
    Public Property Id As String
    Public Property Name As String
    Public Property Article As String
    Public Property Count As Integer
    Public Property Description As String
    Public Property Inlet As String

    Public Source As String
    Public SourcePins As New List(Of String)

    Public Target As String
    Public TargetPins As New List(Of String)

    Public Positions As New List(Of String)

    Public Sort As String

    Public ReadOnly Property SourceText As String
        Get
            ' Empty pin strings are skipped, so Source "X1" with pins {"1", "", "3"} yields "X1:
            ' 1, 3"; with no non-empty pins the result is just "X1".
            Dim Pins = String.Join(", ", SourcePins.Where(Function(x) x.Length > 0))
            If Pins.Length > 0 Then
                Return Source & ": " & Pins
            Else
                Return Source
            End If

        End Get
    End Property

    Public ReadOnly Property TargetText As String
        Get
            Dim Pins = String.Join(", ", TargetPins.Where(Function(x) x.Length > 0))
            If Pins.Length > 0 Then
                Return Target & ": " & Pins
            Else
                Return Target
            End If
        End Get
    End Property

    Public ReadOnly Property SourcePinText As String
        Get
            Return String.Join(", ", SourcePins.Where(Function(x) x.Length > 0))
        End Get
    End Property
    Public ReadOnly Property TargetPinText As String
        Get
            Return String.Join(", ", TargetPins.Where(Function(x) x.Length > 0))
        End Get
    End Property
    Public ReadOnly Property PositionText As String
        Get
            Return String.Join(", ", Positions)
        End Get
    End Property

    Public Sub New(Cable As CableData)
        ' With a single connected part it is both first and last, so Source and Target name the
        ' same part; with none, both stay Nothing.
        Dim ConnectedParts As List(Of CableData.ConnectedPart) = Cable.GetConnectedParts
        Dim FirstConnection As CableData.ConnectedPart = ConnectedParts.FirstOrDefault
        Dim LastConnection As CableData.ConnectedPart = ConnectedParts.LastOrDefault
        Id = Cable.Id
        Name = Cable.Name
        Article = Cable.Article
        Count = Cable.Count
        Inlet = Cable.Inlet

        If Not FirstConnection Is Nothing Then
            Source = FirstConnection.Id
            SourcePins.AddRange(FirstConnection.Pins.Select(Function(x) x.Number))
        End If
        If Not LastConnection Is Nothing Then
            Dim TextParameter = LastConnection.Part.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.FunText)
            If Not TextParameter Is Nothing Then
                ' The order of the two replacements matters: "Motor-" + newline + "schutz" +
                ' newline + "links" becomes "Motorschutz links", whereas replacing plain newlines
                ' first would leave "Motor- schutz links".
                Description = TextParameter.Value.Replace("-" & vbNewLine, "").Replace(vbNewLine, " ")
            End If
            Target = LastConnection.Id
            ' Unlike source pins, a target pin whose Number is empty falls back to its Name.
            TargetPins.AddRange(LastConnection.Pins.Select(Function(y) If(y.Number = String.Empty, y.Name, y.Number)))
            Positions.Add(LastConnection.Part.GetTargetText)

        Else
            ' With no connected parts, the position comes from the cable's own part.
            Positions.Add(Cable.Part.GetTargetText)
        End If

        BuildSort()

    End Sub

    ''' <summary>
    ''' The list must not be empty, since First throws on an empty sequence; every field except
    ''' Count and Positions is taken from the first row only.
    ''' </summary>
    Public Sub New(List As IEnumerable(Of CableViewModel))
        With List.First
            Id = .Id
            Name = .Name
            Article = .Article
            Count = List.Sum(Function(x) x.Count)
            Description = .Description
            Inlet = .Inlet
            Source = .Source
            SourcePins.AddRange(.SourcePins)
            Target = .Target
            TargetPins.AddRange(.TargetPins)
        End With
        For Each Item In List
            Positions.AddRange(Item.Positions)
        Next

        BuildSort()
    End Sub

    ''' <summary>
    ''' Left-pads each run of characters that IsNumber accepts with zeros to four characters, so
    ''' that plain string ordering works numerically: if digits qualify, "W2" gives W0002 and sorts
    ''' before "W10", which gives W0010. Runs longer than four are kept whole.
    ''' </summary>
    Private Sub BuildSort()
        Dim NumberFound As Boolean = False
        Dim Result As New Text.StringBuilder
        Dim Buffer As String = String.Empty

        For Each x In Id
            If NumberFound Then
                If Not CStr(x).IsNumber Then
                    'Number is over
                    NumberFound = False
                    Result.Append(Buffer.PadLeft(4, "0"c))
                    Buffer = x
                Else
                    'Number is continued
                    Buffer &= x
                End If
            Else
                If CStr(x).IsNumber Then
                    'Number starts
                    NumberFound = True
                    Result.Append(Buffer)
                    Buffer = x
                Else
                    Buffer &= x
                End If
            End If
        Next
        ' The last run is still in Buffer and is flushed here; for "W12A3" the key builds up as W,
        ' 0012, A, and then 0003 is appended here.
        Result.Append(If(NumberFound, Buffer.PadLeft(4, "0"c), Buffer))
        Sort = Result.ToString()
    End Sub

    Public Shared Function Group(List As IEnumerable(Of CableViewModel)) As IEnumerable(Of CableViewModel)
        ' GroupBy keeps the order in which each Id first appears, so the groups come out in Sort
        ' order. The query is deferred, and each enumeration builds new merged rows.
        Return List.OrderBy(Function(x) x.Sort).GroupBy(Function(x) x.Id, Function(Id, x) New With {.Id = Id, .g = x}).Select(Function(x) New CableViewModel(x.g))
    End Function
End Class
