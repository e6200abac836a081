' Groups text chunks from a PDF text-extraction strategy into rows and reads fields from fixed
' chunk positions in each row. Chunks 1 and 2 form a data-point key, and chunk 6 is body text
' rewritten by the adapter's lists, using chunk 4 as a trigger. Chunk 7 is an optional symbol.
' PDFDataPointList holds these rows and looks up text or symbol by key. Rows too short for a field
' give Nothing or an empty string instead of failing.
Imports iTextSharp.text.pdf.parser

Public Class ChunkCollection
    Inherits List(Of iTextSharp.text.pdf.parser.LocationTextExtractionStrategy.TextChunk)

    Private _Line As iTextSharp.text.pdf.parser.LocationTextExtractionStrategy.TextChunk
    Private m_Adapter As PDFDataAdapter

    Public Property Line() As iTextSharp.text.pdf.parser.LocationTextExtractionStrategy.TextChunk
        Get
            Return Me._Line
        End Get
        Set(ByVal value As iTextSharp.text.pdf.parser.LocationTextExtractionStrategy.TextChunk)
            Me._Line = value

        End Set
    End Property

    Public Sub New(ByVal Name As iTextSharp.text.pdf.parser.LocationTextExtractionStrategy.TextChunk, adapter As PDFDataAdapter)
        Me.Line = Name
        m_Adapter = adapter
    End Sub

    Public ReadOnly Property DataPoint As String
        Get
            If Me.Count > 2 Then
                ' Only the last hyphen-separated part is kept when it is numeric: "X-12" gives
                ' "12" and the key "<item 1> 12", while "X-Y" keeps "X-Y" whole.
                Dim DP = Me.Item(2).Text.Split(New Char() {"-"c}).Last
                If Not IsNumeric(DP) Then
                    DP = Me.Item(2).Text
                End If

                Return Me.Item(1).Text & " " & DP

            Else
                Return Nothing
            End If

        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            ' Checking for more than six chunks also covers chunk 4, which the call below reads.
            If Me.Count > 6 Then
                Return ProcessText(Me.Item(6).Text, Me.Item(4).Text)
            Else
                Return String.Empty
            End If

        End Get
    End Property

    Public ReadOnly Property Symbol As String
        Get
            ' When the adapter's flag is off, the symbol is empty whatever the row holds.
            If m_Adapter.ImportSymbol = False Then
                Return String.Empty

            Else
                If Me.Count > 7 Then
                    Return Me.Item(7).Text
                Else
                    Return String.Empty
                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' Each replacement runs on the output of the one before, in list order. After that, only the
    ''' first start entry whose trigger appears in Trigger adds its prefix.
    ''' </summary>
    Private Function ProcessText(strText As String, Trigger As String) As String
        For Each Rt In m_Adapter.ReplaceTextList
            strText = strText.Replace(Rt.Trigger, Rt.Text)
        Next

        For Each Rt In m_Adapter.StartTextList
            If Trigger.Contains(Rt.Trigger) Then
                Return Rt.Text & strText
            End If
        Next

        Return strText
    End Function

End Class

Public Class PDFDataPointList
    Inherits List(Of ChunkCollection)
    Implements IDataPointList

    Private _Name As String

    Public Sub New(ByVal strName As String)
        Me.Name = strName
    End Sub

    Public Property Id As Integer Implements IDataPointList.Id

    Public Property Name() As String Implements IDataPointList.Name
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    Public Function GetDPText(strDP As String) As String Implements IDataPointList.GetDPText
        If strDP Is Nothing Then Return Nothing

        ' Linear scan; the first row whose key matches wins.
        For Each Pos In Me
            If Pos.DataPoint = strDP Then
                Return Pos.Text
            End If
        Next

        Return Nothing

    End Function

    Public Function GetDPSymbol(strDP As String) As String Implements IDataPointList.GetDPSymbol
        If strDP Is Nothing Then Return Nothing

        ' This is the same scan as GetDPText but returns the symbol, which is empty when symbol
        ' import is off.
        For Each Pos In Me
            If Pos.DataPoint = strDP Then
                Return Pos.Symbol
            End If
        Next

        Return Nothing

    End Function

End Class
