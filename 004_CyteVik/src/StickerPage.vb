' Lays out sticker label texts on a grid of labels and renders each printed page into its own
' DrawingVisual. The private constructor reads the page, label and font nodes from Sticker.xml,
' and the public constructors wrap one or more Sticker lists. Draw converts the configured
' millimetre sizes to WPF units. It starts on the row given by the first sticker's Lines value and
' fills labels left to right, then top to bottom, opening a new visual whenever the rows run out.
Imports System.IO

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class StickerPage

	Private col As New List(Of Sticker)
	Private Page As Xml.XmlNode
	Private Label As Xml.XmlNode
	Private Font As Xml.XmlNode

	''' <summary>
	''' Increases at every page break and is never reset, so it keeps counting across Draw calls.
	''' </summary>
	Private _currentPage As Integer = 0

	Private Sub New()
		Dim xml As New Xml.XmlDocument
		Dim stream As IO.Stream = Application.GetContentStream(New Uri("/Sticker.xml", UriKind.Relative)).Stream
		xml.Load(stream)
		Page = xml("configuration")("page")
		Label = xml("configuration")("label")
		Font = xml("configuration")("font")
		stream.Close()
	End Sub

	Public Sub New(ByVal Obj As Sticker)
		Me.New()
		col.Add(Obj)
	End Sub

	Public Sub New(ByVal List As IEnumerable(Of Sticker))
		Me.New()
		col.AddRange(List)
	End Sub

	Public Function Draw(Optional ByVal TestPrint As Boolean = False) As List(Of DrawingVisual)
		Dim PageX As Integer = Integer.Parse(Page.Attributes("sizeX").Value)
		Dim PageY As Integer = Integer.Parse(Page.Attributes("sizeY").Value)
		' Dividing millimetres by 25.4/96 gives 1/96-inch units, so 10 mm becomes about 37.8.
		Dim pLeft As Double = Double.Parse(Page.Attributes("spaceLeft").Value) / (25.4 / 96)
		Dim pTop As Double = Double.Parse(Page.Attributes("spaceTop").Value) / (25.4 / 96)

		Dim LabelX As Double = Double.Parse(Label.Attributes("sizeX").Value) / (25.4 / 96)
		Dim LabelY As Double = Double.Parse(Label.Attributes("sizeY").Value) / (25.4 / 96)

		Dim LabelLeft As Double = Double.Parse(Label.Attributes("spaceLeft").Value) / (25.4 / 96)
		Dim LabelTop As Double = Double.Parse(Label.Attributes("spaceTop").Value) / (25.4 / 96)

		Dim pX, pY As Double
		pX = 0
		' col must not be empty, since First would throw. A start row at or beyond the page's row
		' count falls back to the top row.
		pY = col.First.Lines
		If pY >= PageY Then pY = 0

		Dim drawVis As New DrawingVisual
		Dim ret As New List(Of DrawingVisual)
		Dim dc As DrawingContext = drawVis.RenderOpen()

		For Each Labels As Sticker In col
			' Each sticker after the first starts on a new row if the previous one left a row
			' partly filled.
			If pX > 0 Then
				pX = 0
				pY += 1
				If pY >= PageY Then
					dc.Close()
					ret.Add(drawVis)
					drawVis = New DrawingVisual
					dc = drawVis.RenderOpen()

					_currentPage += 1
					pX = 0
					pY = 0
				End If
			End If

			For Each LabelText As String In Labels
				If TestPrint Then dc.DrawRectangle(Brushes.Transparent, New Pen(Brushes.Black, 1), New Rect(New Point((pLeft + LabelLeft) + (pX * (LabelX + LabelLeft)), (pTop + LabelTop) + (pY * (LabelY + LabelTop))), New Point((pLeft + LabelLeft) + (pX * (LabelX + LabelLeft)) + LabelX, (pTop + LabelTop) + (pY * (LabelY + LabelTop)) + LabelY)))

				Dim ft As New FormattedText(LabelText, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(Font.Attributes("name").Value), Double.Parse(Font.Attributes("size").Value), Brushes.Black)

				' The text is centred in its cell. A cell's left edge is the page margin plus the
				' label spacing, plus the column times (label width + spacing); the same rule
				' applies vertically.
				dc.DrawText(ft, New Point((pLeft + LabelLeft) + (pX * (LabelX + LabelLeft)) + (LabelX - ft.Width) / 2, (pTop + LabelTop) + (pY * (LabelY + LabelTop)) + (LabelY - ft.Height) / 2))

				pX += 1
				If pX >= PageX Then
					pX = 0
					pY += 1
				End If
				If pY >= PageY Then
					dc.Close()
					ret.Add(drawVis)
					drawVis = New DrawingVisual
					dc = drawVis.RenderOpen()

					_currentPage += 1
					pX = 0
					pY = 0
				End If
			Next
		Next
		dc.Close()
		' If a page break has just reset pX and pY to 0, that page is already in ret. The open
		' visual is therefore added only if it holds labels or if no page was produced at all.
		If pX > 0 OrElse pY > 0 OrElse ret.Count = 0 Then ret.Add(drawVis)

		Return ret
	End Function

End Class
