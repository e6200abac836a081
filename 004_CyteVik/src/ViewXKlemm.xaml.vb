' Draws terminal strips from database rows onto a single DrawingVisual hosted by a
' FrameworkElement, and can print that element scaled to one page. Generate reads each row as
' strip name (column 0), terminal type (1), width key (2), cable (3) and page number (4). It lays
' terminals left to right on one row per strip, each row 250 units below the last, with a black
' block at both ends and the total length as text. DrawText, DrawTerminal and DrawBlock draw into
' the context that Open creates, so they only work between Open and Close. DrawTerminal keeps the
' last cable and page between calls so that it labels only changes.
Imports System.ComponentModel
Imports Teldatra.CadLib
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Linq
Imports System.Net.Mail
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports CyteVik.CyteVikDataSet
Imports Printing = System.Printing

Public Class VisualHost
    Inherits FrameworkElement

    ''' <summary>
    ''' The only visual child, created once; RenderOpen replaces its content on each Generate.
    ''' </summary>
    Private m_Visual As New DrawingVisual()


    Public Sub New()
        MyBase.New()
        AddVisualChild(m_Visual)
    End Sub
    ''' <summary>
    ''' Reports exactly one child, so GetVisualChild returns the same visual for any index.
    ''' </summary>
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return m_Visual
    End Function

    Public ReadOnly Property DrawVisual() As DrawingVisual
        Get
            Return m_Visual
        End Get
    End Property

    ''' <summary>
    ''' Set only between Open and Close; it is Nothing otherwise, and the Draw methods need it set.
    ''' </summary>
    Dim m_Context As DrawingContext
    ''' <summary>
    ''' Rows must arrive grouped by strip name, because a change in column 0 starts a new row.
    ''' Widths needs "Block" and "" entries; a missing key throws, and the error is shown in the
    ''' message box below.
    ''' </summary>
    Public Sub Generate(Widths As Dictionary(Of String, Double), RS As IDataReader)
        Try
            If Widths IsNot Nothing AndAlso RS IsNot Nothing Then

                Dim Width As Double
                Dim P As Point = New Point(10, 100)

                Dim lastKlemmenleiste As String = Nothing
                Dim Brush As Brush
                Open()


                ' The brush depends on the terminal type in column 1. PE terminals get a
                ' horizontal green-to-yellow gradient, and unknown types are gray.
                Do While RS.Read
                    Select Case RS(1)
                        Case "XKlemme"
                            Brush = Brushes.LightGray
                        Case "XKlemme_N"
                            Brush = Brushes.Blue
                        Case "XKlemme_PE"
                            Brush = New LinearGradientBrush(Colors.Green, Colors.Yellow, New Point(0, 0.5), New Point(1, 0.5))

                        Case Else
                            Brush = Brushes.Gray
                    End Select

                    ' The first row only writes the strip title and the opening block; it does not
                    ' close a previous strip.
                    If lastKlemmenleiste Is Nothing Then
                        lastKlemmenleiste = RS(0)
                        DrawText(P, lastKlemmenleiste, 30)
                        P.X += 100

                        Width = Widths("Block")
                        DrawBlock(P, Width, Brushes.Black)
                        P.X += Width
                    ElseIf lastKlemmenleiste <> RS(0) Then
                        lastKlemmenleiste = RS(0)
                        Width = Widths("Block")
                        DrawBlock(P, Width, Brushes.Black)
                        P.X += Width

                        ' The strip starts at X 110, which is 10 plus the 100 reserved for the
                        ' title. So P.X - 110 is the strip's length: a 10 block, three terminals
                        ' of 5 and a 10 block end at 145, which prints "35 mm".
                        Width = P.X - 110
                        P.X += 20
                        DrawText(P, Width.ToString & " mm", 15)

                        P.X = 10
                        P.Y += 250
                        DrawText(P, lastKlemmenleiste, 30)
                        P.X += 100

                        Width = Widths("Block")
                        DrawBlock(P, Width, Brushes.Black)
                        P.X += Width
                    End If

                    ' Width keys without an entry fall back to the "" default.
                    If Widths.ContainsKey(RS(2).ToString) Then
                        Width = Widths(RS(2).ToString)
                    Else
                        Width = Widths("")
                    End If

                    Dim pUri As New WSDataObject.PageUri(CLng(RS(4)))
                    ' A cable that is not a String, such as a database null, is drawn as an empty
                    ' cable name.
                    If TypeOf RS(3) Is String Then
                        DrawTerminal(P, Width, CStr(RS(3)), "Bl." + pUri.GetPageId, Brush)
                    Else
                        DrawTerminal(P, Width, "", "Bl." + pUri.GetPageId, Brush)
                    End If

                    P.X += Width
                Loop

                ' Closes the last strip the same way a strip change does. This also runs when the
                ' reader returned no rows, but then no title is drawn.
                Width = Widths("Block")
                DrawBlock(P, Width, Brushes.Black)
                P.X += Width

                Width = P.X - 110
                P.X += 20
                DrawText(P, Width.ToString & " mm", 15)


            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
        ' Runs after the Try block, so the context is closed even when drawing failed.
        Close()


    End Sub

    Public Sub Open()
        m_Context = m_Visual.RenderOpen
    End Sub

    Public Sub Close()
        m_Context?.Close()
        m_Context = Nothing
    End Sub

    Public Sub DrawText(P As Point, Text As String, Size As Integer)

        Dim formattedTextHeader As New FormattedText(Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Arial"), Size, Brushes.Black)
        m_Context.DrawText(formattedTextHeader, P)

    End Sub

    Dim m_lastCable As String = ""
    Dim m_cableOffset As Integer = 0

    Dim m_lastPage As String = ""
    Dim m_PageOffset As Integer = 0

    ''' <summary>
    ''' Draws the body centred on P.Y, from P.Y-20-1.5W down to P.Y+20+1.5W, with a black square and
    ''' a white circle near each end. A red cable line is drawn at P.Y+60 and a green page line at
    ''' P.Y-60.
    ''' </summary>
    Public Sub DrawTerminal(P As Point, Width As Double, Cable As String, Page As String, Color As Brush)
        m_Context.DrawRectangle(Color, New Pen(Brushes.Black, 0.1), New Rect(P.X, P.Y - 20 - Width * 1.5, Width, 40 + 3 * Width))

        m_Context.DrawRectangle(Brushes.Black, Nothing, New Rect(P.X + Width * 0.2, P.Y - 15 - Width * 0.4, Width * 0.6, Width * 0.6))
        m_Context.DrawRectangle(Brushes.Black, Nothing, New Rect(P.X + Width * 0.2, P.Y + 15 + Width * 0.4 - Width * 0.6, Width * 0.6, Width * 0.6))

        m_Context.DrawEllipse(Brushes.White, Nothing, New Point(P.X + Width / 2, P.Y - 20 - Width), Width * 0.3, Width * 0.3)
        m_Context.DrawEllipse(Brushes.White, Nothing, New Point(P.X + Width / 2, P.Y + 20 + Width), Width * 0.3, Width * 0.3)

        ' A label is drawn only when the cable differs from the previous terminal's cable. The
        ' offset switches between 0 and 10 on each change, so neighbouring labels are staggered
        ' instead of overlapping.
        If Cable <> m_lastCable Then
            m_lastCable = Cable
            If m_cableOffset = 0 Then
                m_cableOffset = 10
            Else
                m_cableOffset = 0
            End If

            ' A rotation of -90 about the start of the line turns the text so it reads bottom to
            ' top. Text placed its own width plus 5 to the left of the pivot therefore ends up
            ' just below the red line.
            Dim R As New RotateTransform(-90)
            R.CenterX = P.X
            R.CenterY = P.Y + 60 + m_cableOffset
            m_Context.PushTransform(R)

            Dim formattedTextHeader As New FormattedText(Cable, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Arial"), 10, Brushes.Black)
            Dim PP As New Point(P.X - formattedTextHeader.Width - 5, P.Y + 60 + m_cableOffset)


            m_Context.DrawText(formattedTextHeader, PP)

            m_Context.Pop()

            ' The minimum size grows with the label's unrotated anchor plus a margin, so the
            ' layout gives the drawing room and a surrounding ScrollViewer can scroll to it.
            If Me.MinHeight < (PP.Y + 100) Then
                Me.MinHeight = PP.Y + 100
            End If
            If Me.MinWidth < (PP.X + 150) Then
                Me.MinWidth = PP.X + 150
            End If
        End If
        m_Context.DrawLine(New Pen(Brushes.Red, 1), New Point(P.X, P.Y + 60 + m_cableOffset), New Point(P.X + Width, P.Y + 60 + m_cableOffset))

        ' Same scheme as for cables. The anchor is 5 right of the pivot, so the rotated page label
        ' rises just above the green line.
        If Page <> m_lastPage Then
            m_lastPage = Page
            If m_PageOffset = 0 Then
                m_PageOffset = 10
            Else
                m_PageOffset = 0
            End If

            Dim R As New RotateTransform(-90)
            R.CenterX = P.X
            R.CenterY = P.Y - 60 - m_PageOffset
            m_Context.PushTransform(R)

            Dim formattedTextHeader As New FormattedText(Page, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Arial"), 10, Brushes.Black)
            Dim PP As New Point(P.X + 5, P.Y - 60 - m_PageOffset)

            m_Context.DrawText(formattedTextHeader, PP)
            m_Context.Pop()

            If Me.MinHeight < (PP.Y + 100) Then
                Me.MinHeight = PP.Y + 100
            End If
            If Me.MinWidth < (PP.X + 150) Then
                Me.MinWidth = PP.X + 150
            End If
        End If
        m_Context.DrawLine(New Pen(Brushes.Green, 1), New Point(P.X, P.Y - 60 - m_PageOffset), New Point(P.X + Width, P.Y - 60 - m_PageOffset))

    End Sub

    ''' <summary>
    ''' The block is 40 high and centred on P.Y, the same height as the terminal body without its
    ''' width-dependent part.
    ''' </summary>
    Public Sub DrawBlock(P As Point, Width As Double, Color As Brush)
        m_Context.DrawRectangle(Color, Nothing, New Rect(P.X, P.Y - 20, Width, 40))
    End Sub

    Public Sub Print()
        ' Allow the user to select a printer.
        Dim pd As PrintDialog = New PrintDialog
        If Not pd.ShowDialog().GetValueOrDefault() Then
            Return
        End If

        ' Get the selected printer's capabilities.
        Dim capabilities As Printing.PrintCapabilities =
            pd.PrintQueue.GetPrintCapabilities(pd.PrintTicket)

        ' Get the scale of the print wrt to screen of WPF visual.
        Dim scale As Double =
            Math.Min(
                capabilities.PageImageableArea.ExtentWidth / Me.ActualWidth,
                capabilities.PageImageableArea.ExtentHeight / Me.ActualHeight)

        ' Transform the Visual to scale; the screen transform is put back after printing.
        Dim ScreenTransform = Me.LayoutTransform
        ' Taking the smaller ratio keeps the aspect ratio. For example, a 700x1000 imageable area
        ' and a 1400x500 element give min(0.5, 2) = 0.5.
        Me.LayoutTransform = New ScaleTransform(scale, scale)

        ' Get the size of the printer page
        Dim sz As New Size(
            capabilities.PageImageableArea.ExtentWidth,
            capabilities.PageImageableArea.ExtentHeight)

        ' Update the layout of the visual to the printer page size.
        Me.Measure(sz)
        ' The element is placed at the imageable origin so that the printer's margins are not cut
        ' off.
        Me.Arrange(New Rect(
            New System.Windows.Point(capabilities.PageImageableArea.OriginWidth, capabilities.PageImageableArea.OriginHeight),
            sz))

        ' Now print the visual to printer to fit on the one page.
        pd.PrintVisual(Me, "First Fit to Page WPF Print")
        ' Setting the transform back makes the layout measure and arrange the view for the screen
        ' again.
        Me.LayoutTransform = ScreenTransform
    End Sub
End Class
