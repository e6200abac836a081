' Declares, in one part of the drawing board class, the mouse tool values and the handler delegate
' types for target clicks, target changes and text boxes being shown or closed. Two event argument
' classes carry the data those handlers receive: a WSText target, or a text box with a submit
' flag.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Teldatra.CadLib

Partial Public Class WSCDrawBoard
    Inherits Canvas
    Implements INotifyPropertyChanged
    Implements IToolDockable

#Region "Event Delegates"

#Region "MouseEvent"
    Public Enum MouseTool
        Drag
        Mark
        [Text]
        Pin
        DrawLine
        DrawWire
        DrawDot
        DrawRectangle
        DrawCable
        DrawRoll
        TextCursor
        DrawMeasure
        DrawShield
        DrawFilledRectangle
        DrawBus
        DrawAOKRectangle
        ''' <summary>
        ''' DrawArc is pinned to 18, so values 16 and 17 are skipped after DrawAOKRectangle (15),
        ''' and the members after it continue from 19 to 23.
        ''' </summary>
        DrawArc = 18
        DrawEllipsis
        DrawCircle
        DrawHalfCircle
        DrawQuarterCircle
        DrawTerminal

        ''' <summary>
        ''' SelectPoint and Paste hold fixed values 127 and 128, so adding tools after DrawTerminal
        ''' does not shift them.
        ''' </summary>
        SelectPoint = 127

        Paste = 128
    End Enum

    Public Delegate Sub TargetClickedEventHandler(ByVal sender As Object,
                                                  ByVal e As TargetClickedEventArgs)
    Public Delegate Sub TargetChangedEventHandler(ByVal sender As Object,
                                                  ByVal e As EventArgs)
#End Region

#Region "TextBox"

    Public Delegate Sub TextBoxShownEventHandler(ByVal sender As Object,
                                                 ByVal e As TextBoxEventArgs)

    Public Delegate Sub TextBoxClosedEventHandler(ByVal sender As Object,
                                                  ByVal e As TextBoxEventArgs)

#End Region

#End Region

#Region "Properties"

#Region "CornerRadiusProperty"
#End Region

#Region "ControlsForeground"
#End Region

#Region "DrawingsColor"
#End Region

#Region "DrawingWidth"
#End Region

#Region "DrawingFont"
#End Region

#Region "CurrentTool"

#End Region

#End Region

#Region "Methods"

#Region "New Functions"
#End Region

#End Region

End Class

Public Class TargetClickedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Holds exactly the object passed to the constructor, with no check for Nothing.
    ''' </summary>
    Public Target As WSText
    Public Sub New(ByVal Target As WSText)
        Me.Target = Target
    End Sub
End Class

Public Class TextBoxEventArgs
    Inherits EventArgs
    Public TextBox As TextBox
    ''' <summary>
    ''' The constructor only stores this flag next to the text box; it is not interpreted here.
    ''' </summary>
    Public Submit As Boolean
    Public Sub New(ByVal Obj As TextBox, ByVal bSubmit As Boolean)
        TextBox = Obj
        Submit = bSubmit
    End Sub
End Class
