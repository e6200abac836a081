' Detects two separate presses of the same key within 500 ms and raises KeyDoublePressed; the
' owner must route its KeyDown events here.
Imports System.Windows
Imports System.Windows.Input

Public Class DoubleKeyHandler
   Private m_DoubleKeyStamp As Tuple(Of Input.Key, Date) = Nothing
   Public Event KeyDoublePressed(sender As Object, e As Input.Key)

   Public Sub KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
      ' Auto-repeat from a held key clears the pending stamp, so it never counts.
      If e.IsRepeat Then
         m_DoubleKeyStamp = Nothing
         Return
      End If
      Dim k = e.Key

      If m_DoubleKeyStamp IsNot Nothing AndAlso k = m_DoubleKeyStamp.Item1 AndAlso Now < m_DoubleKeyStamp.Item2 Then
         m_DoubleKeyStamp = Nothing
         RaiseEvent KeyDoublePressed(sender, k)
      Else
         m_DoubleKeyStamp = New Tuple(Of Key, Date)(k, Now.AddMilliseconds(500))
      End If
   End Sub
End Class
