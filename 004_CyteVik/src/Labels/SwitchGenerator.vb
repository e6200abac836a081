' Label generator for switches that hands preview and DXF output to GeneratorBase, passing
' DxfSwitchText as the callback that draws each label. DxfSwitchText writes the label's first text
' as wrapped main lines in the first font size, and any further texts as smaller sub-texts in the
' last font size along one edge. Rotation 0 stacks the main lines vertically with the sub-texts
' along the bottom; any other rotation stacks them along X with the sub-texts down the right side
' of the label.
Imports netDxf
Imports netDxf.Entities
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Namespace Labels
Public Class SwitchGenerator
    Inherits GeneratorBase

    Public Overrides Function CreatePreview() As WSPage
        ' DxfSwitchText is supplied as the drawing callback; the second argument is left as
        ' Nothing.
        Return CreatePreview(AddressOf DxfSwitchText, Nothing)
    End Function

    Public Overrides Function SaveToDxf(Id As Integer) As Integer
        Return SaveToDxf(Id, AddressOf DxfSwitchText, Nothing)
    End Function

    Public Overrides Sub LoadTexts(Source As IEnumerable(Of ISelectable), Project As Project)
        ' Texts come from the selected parts through the base class loader.
        LoadTextsFromParts(Source, Project)
    End Sub

    Protected Sub DxfSwitchText(Doc As DxfDocument, Obj As Label)
        If m_Label.Rotation = 0 Then
            ' The main text is wrapped to the label width less a 4-unit margin, then split into
            ' one MText per line.
            Dim lines = StringExtension.BreakLineToWidth(Obj.Text.First, Obj.Width - 4, m_Typeface, m_Label.FontSize.First.Value).Split({Environment.NewLine}, StringSplitOptions.None)
            ' The line pitch is the main font size scaled by cFontHeight.
            Dim lineHeight As Double = m_Label.FontSize.First.Value * cFontHeight
            Dim subCount As Integer = Obj.Text.Count - 1
            Dim offset As Double

            For i = 0 To lines.Count - 1
                Dim mText As New MText
                mText.Value = lines(i)
                mText.Rotation = m_Label.Rotation
                If m_Label.Font IsNot Nothing Then
                    mText.Style = m_Label.Font
                End If
                mText.Height = m_Label.FontSize.First.Value
                mText.AttachmentPoint = MTextAttachmentPoint.MiddleCenter
                ' When sub-texts exist, the main block is shifted up by the sub font size to leave
                ' room for them at the bottom edge.
                If subCount > 0 Then
                    offset = m_Label.FontSize.Last.Value
                End If
                ' The lines are centred vertically in the strip. With StripHeight 10, lineHeight 3
                ' and two lines, the free space is 2 above and below, so the line centres sit at
                ' 6.5 and 3.5 above the start point.
                mText.Position = New Vector3(m_Label.StartPoint.X + Obj.Position + Obj.Width / 2, m_Label.StartPoint.Y + m_Label.StripHeight - (m_Label.StripHeight - lineHeight * lines.Count) / 2 - lineHeight * i - lineHeight / 2 + offset, 0)
                Doc.AddEntity(mText)
            Next

            If subCount <> 0 Then
                ' Sub-texts split the label width evenly and sit half a sub line above the strip's
                ' bottom edge. For example, with width 30 and three sub-texts, their centres are
                ' at 5, 15 and 25 from the label position.
                Dim subWidth As Double = Obj.Width / subCount
                lineHeight = m_Label.FontSize.Last.Value * cFontHeight
                For j = 0 To subCount - 1
                    Dim subText As New MText
                    subText.Value = Obj.Text(j + 1)
                    subText.Rotation = m_Label.Rotation
                    If m_Label.Font IsNot Nothing Then
                        subText.Style = m_Label.Font
                    End If
                    subText.Height = m_Label.FontSize.Last.Value
                    subText.AttachmentPoint = MTextAttachmentPoint.MiddleCenter
                    subText.Position = New Vector3(m_Label.StartPoint.X + Obj.Position + (Obj.Width - subWidth * subCount) / 2 + subWidth * j + subWidth / 2, m_Label.StartPoint.Y + lineHeight / 2, 0)
                    Doc.AddEntity(subText)
                Next
            End If
        Else
            ' For any rotation other than 0, lines run across the strip, so the text wraps against
            ' the strip height less 4 instead of the label width.
            Dim lines = StringExtension.BreakLineToWidth(Obj.Text.First, m_Label.StripHeight - 4, m_Typeface, m_Label.FontSize.First.Value).Split({Environment.NewLine}, StringSplitOptions.None)
            Dim lineHeight As Double = m_Label.FontSize.First.Value * cFontHeight
            Dim subCount As Integer = Obj.Text.Count - 1
            Dim offset As Double

            For i = 0 To lines.Count - 1
                Dim mText As New MText
                mText.Value = lines(i)
                mText.Rotation = m_Label.Rotation
                If m_Label.Font IsNot Nothing Then
                    mText.Style = m_Label.Font
                End If
                mText.Height = m_Label.FontSize.First.Value
                mText.AttachmentPoint = MTextAttachmentPoint.MiddleCenter
                If subCount > 0 Then
                    offset = m_Label.FontSize.Last.Value
                End If
                ' The lines are centred across the label width and shifted left by the sub font
                ' size when sub-texts exist, while each line stays at mid strip height.
                mText.Position = New Vector3(m_Label.StartPoint.X + Obj.Position + (Obj.Width - lineHeight * lines.Count) / 2 + lineHeight * i + lineHeight / 2 - offset, m_Label.StartPoint.Y + m_Label.StripHeight / 2, 0)
                Doc.AddEntity(mText)
            Next

            If subCount <> 0 Then
                ' Here the sub-texts divide the strip height evenly instead of the label width.
                Dim subHeight As Double = m_Label.StripHeight / subCount
                lineHeight = m_Label.FontSize.Last.Value * cFontHeight
                For j = 0 To subCount - 1
                    Dim subText As New MText
                    subText.Value = Obj.Text(j + 1)
                    subText.Rotation = m_Label.Rotation
                    If m_Label.Font IsNot Nothing Then
                        subText.Style = m_Label.Font
                    End If
                    subText.Height = m_Label.FontSize.Last.Value
                    subText.AttachmentPoint = MTextAttachmentPoint.MiddleCenter
                    ' Each sub-text sits half a sub line inside the label's right edge, centred in
                    ' its share of the strip height.
                    subText.Position = New Vector3(m_Label.StartPoint.X + Obj.Position + Obj.Width - lineHeight / 2, m_Label.StartPoint.Y + (m_Label.StripHeight - subHeight * subCount) / 2 + subHeight * j + subHeight / 2, 0)
                    Doc.AddEntity(subText)
                Next
            End If
        End If
    End Sub

End Class
End Namespace
