' Reads a data point list named "Data" from the clipboard when constructed and, only if that list
' exists, takes its enumerator as the inherited m_Enumerator.
Imports ClipboardHelper
Imports System.Data.SQLite
Imports LkSimpleDbLib
Imports Teldatra.CadLib

Namespace MultiPage
Public Class XMLClipboard
  Inherits EnumBase
#Region "Constructor"
  Protected m_Adapter As XMLDataPointList

  Public Sub New()
    MyBase.New()
    Name = "Excel Zwischenablage"
    ' A Nothing result leaves m_Enumerator unassigned by this constructor.
    m_Adapter = XMLDataPointList.CreateFromClipboard("Data")
    If Not m_Adapter Is Nothing Then
      m_Enumerator = m_Adapter.GetEnumerator()
    End If
  End Sub

#End Region
End Class
End Namespace
