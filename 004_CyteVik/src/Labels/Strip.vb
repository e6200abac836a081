' Represents one label strip as an ordered list of labels whose width and height follow from the
' label layout and the shared LabelConfig.
Namespace Labels
Public Class Strip
    Inherits List(Of Label)

    Private m_Config As LabelConfig

    Public Sub New(Config As LabelConfig)
        m_Config = Config
    End Sub

    Public ReadOnly Property Width As Double
        Get
            If Count > 0 Then
                ' The width ends after the last label plus the configured distance, so labels are
                ' expected to be in position order. For example, a last label at 40 with width 20
                ' and distance 2 gives 62.
                Return Me.Last.Position + Me.Last.Width + m_Config.Distance
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return m_Config.StripHeight
        End Get
    End Property

End Class
End Namespace
