Imports System.Windows.Media
Imports Teldatra.CadLib

Namespace Labels
    ''' <summary>
    ''' Lays labels out on strips and writes each strip as one DXF file through the text writers of
    ''' the derived generator.
    ''' </summary>
    Public MustInherit Class GeneratorBase
        ''' <summary>
        ''' Height of a text line as a multiple of the font size.
        ''' </summary>
        Protected Const cFontHeight As Double = 1.4
        ''' <summary>
        ''' Preview units per millimetre.
        ''' </summary>
        Private Const cPreviewScale As Double = 4

        Protected m_Label As LabelConfig
        Protected m_Typeface As Typeface
        Protected m_Labels As New List(Of Label)
        Private m_OutputPath As String

        Public MustOverride Function CreatePreview() As WSPage
        Public MustOverride Function SaveToDxf(Id As Integer) As Integer
        Public MustOverride Sub LoadTexts(Source As IEnumerable(Of WSDataObject.ISelectable), Project As Project)

        Public Shared Function Create(Config As LabelConfig, OutputPath As String) As GeneratorBase
            Dim Generator As GeneratorBase
            If String.Equals(Config.Generator, "Switch", StringComparison.OrdinalIgnoreCase) Then
                Generator = New SwitchGenerator
            Else
                Generator = New LedGenerator
            End If
            Generator.m_Label = Config
            Generator.m_OutputPath = OutputPath
            Generator.m_Typeface = New Typeface(If(Config.FontName, "Arial"))
            Return Generator
        End Function

        Public ReadOnly Property Labels As List(Of Label)
            Get
                Return m_Labels
            End Get
        End Property

        ''' <summary>
        ''' Each text of Source becomes a label; texts at the same X form one label, the top text
        ''' first. The labels follow one another from left to right.
        ''' </summary>
        Protected Sub LoadTextsFromPage(Source As IEnumerable(Of WSDataObject.ISelectable), Project As Project)
            m_Labels.Clear()
            For Each Column In Source.OfType(Of WSText).Where(Function(x) Not String.IsNullOrWhiteSpace(x.Value)).GroupBy(Function(x) x.AbsolutePosition.X).OrderBy(Function(g) g.Key)
                AddLabel(Column.OrderBy(Function(x) x.AbsolutePosition.Y).Select(Function(x) x.Value).ToList, 1)
            Next
        End Sub

        ''' <summary>
        ''' Each part of Source becomes a label: its function text (or its id), then its extra texts
        ''' as sub-texts, one grid space per sub-text.
        ''' </summary>
        Protected Sub LoadTextsFromParts(Source As IEnumerable(Of WSDataObject.ISelectable), Project As Project)
            m_Labels.Clear()
            For Each Part In Source.OfType(Of WSPart).OrderBy(Function(x) CType(x, WSDataObject).Position.ToLinear)
                Dim Texts As New List(Of String)
                Dim Main = Part.GetTextParameter(WSDataObject.TextParameters.FunText)
                Texts.Add(If(Main IsNot Nothing AndAlso Main.Value <> "", Main.Value, Part.Id.Value))
                For Each p In {WSDataObject.TextParameters.ExtText1, WSDataObject.TextParameters.ExtText2, WSDataObject.TextParameters.ExtText3, WSDataObject.TextParameters.ExtText4}
                    Dim t = Part.GetTextParameter(p)
                    If t IsNot Nothing AndAlso Not String.IsNullOrEmpty(t.Value) Then Texts.Add(t.Value)
                Next
                AddLabel(Texts, Math.Max(1, Texts.Count - 1))
            Next
        End Sub

        Private Sub AddLabel(Texts As List(Of String), Spaces As Integer)
            Dim Width = m_Label.LabelWidth * Spaces
            If Not m_Label.CutLabelToGridSpace Then Width *= m_Label.Padding.Value(Spaces)
            m_Labels.Add(New Label With {.Text = Texts, .Width = Width - m_Label.Distance})
        End Sub

        ''' <summary>
        ''' Positions the labels on strips no longer than StripLength (with ScaleToFit: one strip
        ''' whose gaps shrink to fit).
        ''' </summary>
        Protected Function GetStrips() As List(Of Strip)
            Dim Strips As New List(Of Strip)
            Dim Current As Strip = Nothing
            Dim Pos As Double
            For Each Item In m_Labels
                ' The margin of the strip the label would join (the first strip before any exists).
                Dim Margin = m_Label.GetMargin(Math.Max(0, Strips.Count - 1))
                If Current Is Nothing OrElse (Not m_Label.ScaleToFit AndAlso Pos + Item.Width + m_Label.Distance + Margin.Right > m_Label.StripLength AndAlso Current.Any) Then
                    Current = New Strip(m_Label)
                    Strips.Add(Current)
                    Pos = m_Label.GetMargin(Strips.Count - 1).Left
                End If
                Item.Position = Pos
                Current.Add(Item)
                Pos += Item.Width + m_Label.Distance
            Next
            If m_Label.ScaleToFit AndAlso Current IsNot Nothing AndAlso Current.Width > m_Label.StripLength Then
                Dim Factor = m_Label.StripLength / Current.Width
                For Each Item In Current
                    Item.Position *= Factor
                    Item.Width *= Factor
                Next
            End If
            Return Strips
        End Function

        Private Function CreateDocument(Strip As Strip, TextWriter As Action(Of netDxf.DxfDocument, Label), StripWriter As Action(Of netDxf.DxfDocument, List(Of Label))) As netDxf.DxfDocument
            Dim Doc As New netDxf.DxfDocument
            For Each Item In Strip
                TextWriter(Doc, Item)
            Next
            If StripWriter IsNot Nothing Then StripWriter(Doc, Strip)
            Return Doc
        End Function

        ''' <summary>
        ''' Writes one DXF file per strip, named after the template and numbered from Id, e.g.
        ''' "LED_001.dxf". Returns the number after the last file written.
        ''' </summary>
        Protected Function SaveToDxf(Id As Integer, TextWriter As Action(Of netDxf.DxfDocument, Label), StripWriter As Action(Of netDxf.DxfDocument, List(Of Label))) As Integer
            For Each Strip In GetStrips()
                CreateDocument(Strip, TextWriter, StripWriter).Save(IO.Path.Combine(m_OutputPath, String.Format("{0}_{1:000}.dxf", m_Label.Name, Id)))
                Id += 1
            Next
            Return Id
        End Function

        ''' <summary>
        ''' A page showing the strips one below the other: each label's outline and the texts the
        ''' DXF writers place in it.
        ''' </summary>
        Protected Function CreatePreview(TextWriter As Action(Of netDxf.DxfDocument, Label), StripWriter As Action(Of netDxf.DxfDocument, List(Of Label))) As WSPage
            Dim Page = WSPage.CreateNew()
            Dim Top As Double = 0
            For Each Strip In GetStrips()
                Dim Bottom = Top + m_Label.StripHeight
                For Each Item In Strip
                    Dim Rect As New WSRect
                    Rect.Point1 = ToPreview(m_Label.StartPoint.X + Item.Position, Top)
                    Rect.Point2 = ToPreview(m_Label.StartPoint.X + Item.Position + Item.Width, Bottom)
                    Page.Children.Add(Rect)
                Next
                For Each Text As netDxf.Entities.MText In CreateDocument(Strip, TextWriter, StripWriter).MTexts
                    ' DXF counts Y upwards from the strip's start point.
                    Dim t As New WSText(ToPreview(Text.Position.X, Bottom - (Text.Position.Y - m_Label.StartPoint.Y)), Text.Value)
                    t.FontSize = CByte(Math.Max(1, Math.Min(255, Text.Height * cPreviewScale)))
                    t.Padding = WSText.TextPadding.CenterMiddle
                    Page.Children.Add(t)
                Next
                Top = Bottom + m_Label.Distance * 2
            Next
            Return Page
        End Function

        Private Shared Function ToPreview(X As Double, Y As Double) As WSDataObject.WSPoint
            Return New WSDataObject.WSPoint(CShort(X * cPreviewScale), CShort(Y * cPreviewScale))
        End Function
    End Class
End Namespace
