' Holds sticker label texts as a list of strings, one entry per printed label. A shared
' constructor reads Sticker.xml once to get the output file name, the number of rows on a page and
' an optional newline token. Every constructor that fills the list replaces that token with a real
' line break. Labels come from a plain list, from the lines of a text file, or from small parts.
' For the last two, the names in Filter.xml decide which entries are kept and how many copies are
' added. SaveTo writes the list out and collapses runs of equal entries.
Imports System.Windows

Public Class Sticker : Inherits List(Of String)

    ''' <summary>
    ''' Row to start on, which StickerPage reads from the first sticker to continue a partly used
    ''' sheet.
    ''' </summary>
    Private m_Lines As Integer
	Shared max_Lines As Integer
	Private Shared m_File As String
	Private Shared m_NewLine As String

	Public Shared ReadOnly Property FileName As String
		Get
			Return m_File
		End Get
	End Property

	Public Shared Property NewLineChar As String
		Get
			Return m_NewLine
		End Get
		Set(ByVal value As String)
			m_NewLine = value
		End Set
	End Property


	Public Property Lines As Integer
		Get
			Return m_Lines
		End Get
		Set(value As Integer)
			' Only values from 0 to the page row count are accepted; any other value is silently
			' ignored.
			If value > -1 And value <= max_Lines Then
				m_Lines = value
			End If
		End Set
	End Property

	Shared Sub New()
		Dim xml As New Xml.XmlDocument()
		Dim stream As IO.Stream = Application.GetContentStream(New Uri("/Sticker.xml", UriKind.Relative)).Stream
		xml.Load(stream)
		m_File = xml("configuration")("source").Attributes("file").Value
		max_Lines = CInt(xml("configuration")("page").Attributes("sizeY").Value)
		' When the attribute is absent, m_NewLine stays unset and the constructors add lines
		' unchanged.
		If xml("configuration")("label").HasAttribute("newline") Then
			m_NewLine = xml("configuration")("label").Attributes("newline").Value
		End If
		stream.Close()
	End Sub

	Public Sub New()
	End Sub

	Public Sub New(Stickers As IEnumerable(Of String))
		For Each Line As String In Stickers
			If String.IsNullOrEmpty(m_NewLine) Then
				Add(Line)
			Else
				Add(Line.Replace(m_NewLine, vbNewLine))
			End If
		Next
	End Sub

    Public Sub New(ByVal strFile As String)
        Dim xml As New Xml.XmlDocument
        Dim stream As IO.Stream
        Dim Line As String
        Dim FilterIndex, FilterCount As Integer
        Dim rd As IO.StreamReader
        Dim ndQuery As Xml.XmlNode

        If IO.File.Exists(strFile) Then
            rd = New IO.StreamReader(strFile)
            stream = Application.GetContentStream(New Uri("/Filter.xml", UriKind.Relative)).Stream
            xml.Load(stream)
            Do While Not rd.EndOfStream
                Line = rd.ReadLine
                If Line.Length > 0 Then
                    ' The token runs up to the first space, else up to a CR, else to the end of
                    ' the line. It is kept only if it starts with "-" and is at least two
                    ' characters long. For example, "-AB12 x" gives "-AB12".
                    FilterIndex = Line.IndexOf(" "c)
                    If FilterIndex = -1 Then FilterIndex = Line.IndexOf(vbCr)
                    If FilterIndex = -1 Then FilterIndex = Line.Length
                    If FilterIndex > 1 And Line(0) = "-"c Then
                        Line = Line.Substring(0, FilterIndex)
                        For Each ndQuery In xml("Filter").ChildNodes
                            ' The upper-cased token is matched as a substring against each filter
                            ' Name. Every filter that matches adds its own Count copies.
                            If Line.ToUpper.Contains(ndQuery.Attributes("Name").Value) Then
                                FilterCount = Integer.Parse(ndQuery.Attributes("Count").Value)
                                For FilterIndex = 1 To FilterCount
                                    If String.IsNullOrEmpty(m_NewLine) Then
                                        Add(Line)
                                    Else
                                        Add(Line.Replace(m_NewLine, vbNewLine))
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Loop
            rd.Close()
            stream.Close()
        End If

    End Sub

	Public Sub New(ByVal lst As List(Of Teldatra.CadLib.WSSmallPart), Optional ByVal copies As Integer = 1)
		Dim xml As New Xml.XmlDocument
		Dim stream As IO.Stream = Application.GetContentStream(New Uri("/Filter.xml", UriKind.Relative)).Stream
		xml.Load(stream)

		' The sort key is the dash-free Id's non-digits followed by its digits padded to five
		' places. For example, "-AB-7" becomes "AB" & "00007" = "AB00007", so numbers of up to
		' five digits sort numerically.
		Dim orderedList = lst.OrderBy(Function(y) Text.RegularExpressions.Regex.Replace(y.Id.Replace("-", ""), "[\d]", "") & Text.RegularExpressions.Regex.Replace(y.Id.Replace("-", ""), "[^\d]", "").PadLeft(5, "0"c))

		Dim Line As String
		Dim FilterIndex As Integer
		Dim ndQuery As Xml.XmlNode

		' Each pass adds the whole ordered list again, so the copies follow one another as full
		' sets.
		For i As Integer = 1 To copies
			For Each SmallPart As Teldatra.CadLib.WSSmallPart In orderedList
				Line = SmallPart.Id
				If Line.Length > 0 Then
					FilterIndex = Line.IndexOf(" "c)
					If FilterIndex = -1 Then FilterIndex = Line.IndexOf(vbCr)
					If FilterIndex = -1 Then FilterIndex = Line.Length
					If FilterIndex > 1 And Line(0) = "-"c Then
						Line = Line.Substring(0, FilterIndex)
						For Each ndQuery In xml("Filter").ChildNodes
							If Line.ToUpper.Contains(ndQuery.Attributes("Name").Value) Then
								Dim cmax As Integer = Integer.Parse(ndQuery.Attributes("Count").Value)
								For q As Integer = 1 To cmax
									If String.IsNullOrEmpty(m_NewLine) Then
										Add(Line)
									Else
										Add(Line.Replace(m_NewLine, vbNewLine))
									End If
								Next
							End If
						Next
					End If
				End If
			Next
		Next
		stream.Close()
	End Sub

	''' <summary>
	''' Overwrites strFile. An entry equal to the one before it is written only once.
	''' </summary>
	Public Sub SaveTo(ByVal strFile As String)
		Dim wr As New IO.StreamWriter(strFile, False)
		Dim str As String
		Dim last As String = ""

		For Each str In Me
			If last <> str Then
				wr.WriteLine(str)
			End If
			last = str
		Next
		wr.Close()
	End Sub

End Class
