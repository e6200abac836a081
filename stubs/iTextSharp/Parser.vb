' Stand-in for the text parser part of iTextSharp 5 (iTextSharp.text.pdf.parser), which no package
' registry serves. Only the members that 004_CyteVik calls; the page text and its positions come
' from PdfPig.
Imports UglyToad.PdfPig.Content

Namespace iTextSharp.text.pdf.parser

    ''' <summary>
    ''' A point in PDF user space (x, y, z); the index 0, 1 or 2 picks a coordinate.
    ''' </summary>
    Public Class Vector
        Private ReadOnly m_Values(2) As Single

        Public Sub New(x As Single, y As Single, z As Single)
            m_Values(0) = x
            m_Values(1) = y
            m_Values(2) = z
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Single
            Get
                Return m_Values(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A content stream operator that a caller adds to the parser. PdfPig runs the standard operators
    ''' itself, so added operators are not run.
    ''' </summary>
    Public Interface IContentOperator
    End Interface

    ''' <summary>
    ''' Collects the text runs of a page with their baseline start and end points.
    ''' </summary>
    Public Class LocationTextExtractionStrategy

        Private ReadOnly m_Chunks As New List(Of TextChunk)

        ''' <summary>
        ''' The baseline start and end of a text run.
        ''' </summary>
        Public Class TextChunkLocation
            Private ReadOnly m_Start As Vector
            Private ReadOnly m_End As Vector

            Public Sub New(startLocation As Vector, endLocation As Vector)
                m_Start = startLocation
                m_End = endLocation
            End Sub

            Public ReadOnly Property StartLocation As Vector
                Get
                    Return m_Start
                End Get
            End Property

            Public ReadOnly Property EndLocation As Vector
                Get
                    Return m_End
                End Get
            End Property

            ''' <summary>
            ''' Direction of the baseline in thousandths of a radian; text of one direction sorts together.
            ''' </summary>
            Friend ReadOnly Property OrientationMagnitude As Integer
                Get
                    Return CInt(Math.Atan2(m_End(1) - m_Start(1), m_End(0) - m_Start(0)) * 1000)
                End Get
            End Property

            ''' <summary>
            ''' Distance of the baseline from the origin across the text direction, in whole units:
            ''' runs with the same value stand on one line. For horizontal text this is -y, so upper
            ''' lines come first.
            ''' </summary>
            Friend ReadOnly Property DistPerpendicular As Integer
                Get
                    Dim angle = Math.Atan2(m_End(1) - m_Start(1), m_End(0) - m_Start(0))
                    Return CInt(Fix(m_Start(0) * Math.Sin(angle) - m_Start(1) * Math.Cos(angle)))
                End Get
            End Property

            ''' <summary>
            ''' Position of the run's start along the text direction.
            ''' </summary>
            Friend ReadOnly Property DistParallelStart As Double
                Get
                    Dim angle = Math.Atan2(m_End(1) - m_Start(1), m_End(0) - m_Start(0))
                    Return m_Start(0) * Math.Cos(angle) + m_Start(1) * Math.Sin(angle)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' One run of text as the page shows it, with its place on the page.
        ''' </summary>
        Public Class TextChunk
            Private ReadOnly m_Text As String
            Private ReadOnly m_Location As TextChunkLocation
            Private ReadOnly m_CharSpaceWidth As Single

            Public Sub New(str As String, startLocation As Vector, endLocation As Vector, charSpaceWidth As Single)
                m_Text = str
                m_Location = New TextChunkLocation(startLocation, endLocation)
                m_CharSpaceWidth = charSpaceWidth
            End Sub

            Public ReadOnly Property Text As String
                Get
                    Return m_Text
                End Get
            End Property

            Public ReadOnly Property Location As TextChunkLocation
                Get
                    Return m_Location
                End Get
            End Property

            ''' <summary>
            ''' Width of a space in the run's font and size.
            ''' </summary>
            Public ReadOnly Property CharSpaceWidth As Single
                Get
                    Return m_CharSpaceWidth
                End Get
            End Property
        End Class

        Friend Sub AddChunk(chunk As TextChunk)
            m_Chunks.Add(chunk)
        End Sub

        ''' <summary>
        ''' The runs in reading order: by text direction, then line by line from the top, then from
        ''' left to right within a line.
        ''' </summary>
        Public Function GetResultantList() As List(Of TextChunk)
            Return m_Chunks.OrderBy(Function(x) x.Location.OrientationMagnitude).
                ThenBy(Function(x) x.Location.DistPerpendicular).
                ThenBy(Function(x) x.Location.DistParallelStart).ToList
        End Function
    End Class

    ''' <summary>
    ''' Hands the text of one page of a PdfReader to a strategy.
    ''' </summary>
    Public Class PdfReaderContentParser
        Private ReadOnly m_Reader As PdfReader

        Public Sub New(reader As PdfReader)
            m_Reader = reader
        End Sub

        ''' <summary>
        ''' Reads page pageNumber (from 1) and gives each text run to renderListener, then returns it.
        ''' A run is the text of one show-text operation; it is cut where the next letter leaves the
        ''' baseline or jumps further than a space.
        ''' </summary>
        Public Function ProcessContent(Of E As LocationTextExtractionStrategy)(pageNumber As Integer, renderListener As E, additionalContentOperators As IDictionary(Of String, IContentOperator)) As E
            Dim page = m_Reader.Document.GetPage(pageNumber)
            Dim letters = page.Letters
            Dim run As New List(Of Letter)

            For Each letter In letters
                If run.Count > 0 AndAlso Not BelongsToRun(run, letter, letters) Then
                    renderListener.AddChunk(CreateChunk(run, letters))
                    run.Clear()
                End If
                run.Add(letter)
            Next
            If run.Count > 0 Then renderListener.AddChunk(CreateChunk(run, letters))

            Return renderListener
        End Function

        Private Shared Function BelongsToRun(run As List(Of Letter), letter As Letter, letters As IReadOnlyList(Of Letter)) As Boolean
            Dim last = run.Last
            If letter.TextSequence <> last.TextSequence Then Return False
            If Math.Abs(letter.StartBaseLine.Y - last.EndBaseLine.Y) > 0.5 Then Return False
            Dim gap = Math.Abs(letter.StartBaseLine.X - last.EndBaseLine.X)
            Return gap <= SpaceWidth(run, letters)
        End Function

        ''' <summary>
        ''' The width of a space letter of the run, else of a space in the same font and size on the
        ''' page, else a quarter of the font size (the usual width of a space).
        ''' </summary>
        Private Shared Function SpaceWidth(run As List(Of Letter), letters As IReadOnlyList(Of Letter)) As Double
            Dim space = run.FirstOrDefault(Function(x) x.Value = " " AndAlso x.Width > 0)
            If space Is Nothing Then
                Dim first = run.First
                space = letters.FirstOrDefault(Function(x) x.Value = " " AndAlso x.Width > 0 AndAlso x.FontName = first.FontName AndAlso x.PointSize = first.PointSize)
            End If
            If space IsNot Nothing Then Return space.Width
            Return run.First.PointSize / 4
        End Function

        Private Shared Function CreateChunk(run As List(Of Letter), letters As IReadOnlyList(Of Letter)) As LocationTextExtractionStrategy.TextChunk
            Dim text = String.Concat(run.Select(Function(x) x.Value))
            Dim first = run.First.StartBaseLine
            Dim last = run.Last.EndBaseLine
            Return New LocationTextExtractionStrategy.TextChunk(text,
                                                                New Vector(CSng(first.X), CSng(first.Y), 1),
                                                                New Vector(CSng(last.X), CSng(last.Y), 1),
                                                                CSng(SpaceWidth(run, letters)))
        End Function
    End Class

End Namespace
