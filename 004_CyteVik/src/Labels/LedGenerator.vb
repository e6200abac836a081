' Draws LED strip labels as DXF MText entities by handing two drawing callbacks to the base
' generator's preview and save routines, and loads texts through the base page loader. DxfLedText
' centres each label's first text in its own slot. DxfLedStripText writes a second text once
' across each run of adjacent labels that share it. Both read the shared base state (m_Label,
' m_Typeface, cFontHeight) and add nothing unless the rotation is between -45 and 45 degrees.
Imports Teldatra.CadLib
Imports System.Runtime.InteropServices

Namespace Labels
Public Class LedGenerator
    Inherits GeneratorBase

    Public Overrides Function CreatePreview() As WSPage
        Return CreatePreview(AddressOf DxfLedText, AddressOf DxfLedStripText)
    End Function

    Public Overrides Function SaveToDxf(Id As Integer) As Integer
        Return SaveToDxf(Id, AddressOf DxfLedText, AddressOf DxfLedStripText)
    End Function

    Public Overrides Sub LoadTexts(Source As IEnumerable(Of WSDataObject.ISelectable), Project As Project)
        LoadTextsFromPage(Source, Project)
    End Sub

    Protected Sub DxfLedText(ByVal Doc As netDxf.DxfDocument, ByVal Obj As Label)

        ' Rotations outside -45..45 degrees produce no text for this label.
        If m_Label.Rotation >= -45 AndAlso m_Label.Rotation <= 45 Then
            ' The wrap width adds the label spacing to the slot width, and the wrapped result is
            ' split into one MText per row.
            Dim Lines() = Obj.Text.First.BreakLineToWidth(Obj.Width + m_Label.Distance, m_Typeface, m_Label.FontSize.First.Value).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
            ' The row pitch uses the largest configured font size, so rows never overlap whichever
            ' size is drawn.
            Dim FontHeight = m_Label.FontSize.Max(Function(x) x.Value) * cFontHeight
            Dim CountOfLine = 0
            ' Rows are reserved at the top for a shared second text: one row if three rows would
            ' exceed the strip height, otherwise two. For example, a FontHeight of 4 and a
            ' StripHeight of 10 give 12 > 10, so one row is reserved.
            If Obj.Text.Count > 1 Then
                If FontHeight * 3 > m_Label.StripHeight Then
                    CountOfLine = 1
                Else
                    CountOfLine = 2
                End If
            End If

            For counter = 0 To Lines.Count - 1
                Dim value = New netDxf.Entities.MText
                value.Value = Lines(counter)
                value.Rotation = m_Label.Rotation
                If m_Label.Font IsNot Nothing Then
                    value.Style = m_Label.Font
                End If
                value.Height = m_Label.FontSize.First.Value
                value.AttachmentPoint = netDxf.Entities.MTextAttachmentPoint.MiddleCenter
                ' X is the slot centre. Y starts at the strip top, drops by half the unused
                ' height, skips the reserved and earlier rows, then drops half a row to reach the
                ' row centre. For example, StripHeight 20, FontHeight 4, 2 lines and 1 reserved
                ' row give a margin of 4, so row 0 sits at StartPoint.Y+10.
                value.Position = New netDxf.Vector3(m_Label.StartPoint.X + Obj.Position + Obj.Width / 2, m_Label.StartPoint.Y + m_Label.StripHeight - (m_Label.StripHeight - FontHeight * (Lines.Count + CountOfLine)) / 2 - FontHeight * (counter + CountOfLine) - FontHeight / 2, 0)
                Doc.AddEntity(value)
            Next
        End If
    End Sub

    Protected Sub DxfLedStripText(ByVal Doc As netDxf.DxfDocument, ByVal Strip As List(Of Label))

        If m_Label.Rotation >= -45 AndAlso m_Label.Rotation <= 45 Then
            Dim j As Integer
            Dim keys As String = String.Empty
            ' The key increments whenever the second text differs from the previous label's. Only
            ' consecutive labels with equal second text share a group, and the result depends on
            ' Strip order.
            For Each group In Strip.Where(Function(x) x.Text.Count > 1).GroupBy(Function(x)
                                                                                   If keys <> x.Text(1) Then
                                                                                       j += 1
                                                                                       keys = x.Text(1)
                                                                                   End If
                                                                                   Return j
                                                                               End Function)
                ' The wrap width spans from the first label's start to the last label's end, plus
                ' the spacing on both sides.
                Dim Lines() = group.First.Text(1).BreakLineToWidth(group.Last.Position + group.Last.Width - group.First.Position + m_Label.Distance + m_Label.Distance, m_Typeface, m_Label.FontSize.Last.Value).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                ' The tallest wrapped first text in the group sets the rows that the block is
                ' centred around. The shared text fills the top rows, since the row offset below
                ' omits CountOfLine.
                Dim CountOfLine = group.Max(Function(x) x.Text.First.BreakLineToWidth(x.Width + m_Label.Distance, m_Typeface, m_Label.FontSize.First.Value).Split(New String() {Environment.NewLine}, StringSplitOptions.None).Count)
                Dim FontHeight = m_Label.FontSize.Last.Value * cFontHeight
                For counter = 0 To Lines.Count - 1
                    Dim value = New netDxf.Entities.MText
                    value.Value = Lines(counter)
                    value.Rotation = m_Label.Rotation
                    If m_Label.Font IsNot Nothing Then
                        value.Style = m_Label.Font
                    End If
                    value.Height = m_Label.FontSize.Last.Value
                    value.AttachmentPoint = netDxf.Entities.MTextAttachmentPoint.MiddleCenter
                    value.Position = New netDxf.Vector3(m_Label.StartPoint.X + group.First.Position + (group.Last.Position + group.Last.Width - group.First.Position) / 2,
                                                        m_Label.StartPoint.Y + m_Label.StripHeight - (m_Label.StripHeight - FontHeight * (Lines.Count + CountOfLine)) / 2 - FontHeight * counter - FontHeight / 2, 0)
                    Doc.AddEntity(value)
                Next
            Next
        End If
    End Sub

End Class
End Namespace
