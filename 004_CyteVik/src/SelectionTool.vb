' Attaches a selection tool to a drawboard. Dock keeps the drawboard and its view model and
' subscribes five input handlers. UnDock removes the same handlers through the stored drawboard
' and drops both references, so Dock must have run first for any handler to be removed.
Imports System.Windows
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

Public Class SelectionTool
  Implements WSCDrawBoard.ITool

  Dim wsc As WSCViewModel
  Dim m_Drawboard As WSCDrawBoard
  Dim m_MoveSelection As Boolean
  Dim m_StartMovePosition As Point
  Dim m_MovingPosition As WSPoint

  Public Sub Dock(Drawboard As WSCDrawBoard.IToolDockable) Implements WSCDrawBoard.ITool.Dock
    ' A Nothing drawboard returns early and leaves any earlier drawboard and view model references
    ' in place.
    If Drawboard Is Nothing Then Return
    m_Drawboard = Drawboard
    wsc = m_Drawboard.ViewModel

    AddHandler Drawboard.OnKeyPressed, AddressOf Me_KeyPressed
    AddHandler Drawboard.OnLeftButtonDown, AddressOf Me_LeftButtonDown
    AddHandler Drawboard.OnLeftButtonUp, AddressOf Me_LeftButtonUp
    AddHandler Drawboard.OnRightButtonDown, AddressOf Me_RightButtonDown
    AddHandler Drawboard.OnMouseMoving, AddressOf Me_MouseMoving
  End Sub

  Private Sub Me_KeyPressed(sender As Object, e As Input.KeyEventArgs)

  End Sub

  Private Sub Me_LeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)

  End Sub

  Private Sub Me_LeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)

  End Sub

  Private Sub Me_RightButtonDown(sender As Object, e As Input.MouseButtonEventArgs)

  End Sub

  Private Sub Me_MouseMoving(sender As Object, e As Input.MouseEventArgs)

  End Sub


  Public Sub UnDock() Implements WSCDrawBoard.ITool.UnDock
    If m_Drawboard IsNot Nothing Then
      ' The handlers were added through the IToolDockable interface, so they are removed through
      ' the same interface view of the stored drawboard.
      With DirectCast(m_Drawboard, WSCDrawBoard.IToolDockable)
        RemoveHandler .OnKeyPressed, AddressOf Me_KeyPressed
        RemoveHandler .OnLeftButtonDown, AddressOf Me_LeftButtonDown
        RemoveHandler .OnLeftButtonUp, AddressOf Me_LeftButtonUp
        RemoveHandler .OnRightButtonDown, AddressOf Me_RightButtonDown
        RemoveHandler .OnMouseMoving, AddressOf Me_MouseMoving
      End With
    End If
    ' These references are cleared even when no drawboard was docked, so a second UnDock call has
    ' no further effect.
    m_Drawboard = Nothing
    wsc = Nothing
  End Sub

End Class
