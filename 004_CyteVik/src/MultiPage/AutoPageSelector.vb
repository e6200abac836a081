Imports System.Collections.Specialized
Imports Teldatra.CadLib

Namespace MultiPage
''' <summary>
''' Erzeugt mehrere Seiten mit einer Funktion oder einem Template
''' </summary>
Public Class AutoPageSelector
  Inherits EnumBase

  Protected m_DefaultTemplate As New List(Of MacroBase)

#Region "Constructor"
  Public Sub New()
    MyBase.New()
    Name = "Automatische Seitenauswahl"
    Rename = False
  End Sub

#End Region

#Region "public Properties"
  ''' <summary>
  ''' List of macros to build if no binding var is set
  ''' </summary>
  Public ReadOnly Property DefaultTemplate() As List(Of MacroBase)
    Get
      Return m_DefaultTemplate
    End Get
  End Property

#End Region

#Region "public Functions"
  ''' <summary>
  ''' Builds the pages of the templates whose binding matches
  ''' </summary>
  Public Overrides Function AddPages(CreatedPages As List(Of WSPage), ByRef CurrentPage As WSDataObject.PageUri, GlobalRes As StringDictionary) As Integer
    Dim StartPage As WSDataObject.PageUri = CurrentPage
    ' Local copy, so resources and templates never write into the caller's GlobalRes.
    Dim LocalRes As New StringDictionary
    ' First all globals
    For Each l In GlobalRes.Keys
      LocalRes(CStr(l)) = GlobalRes(CStr(l))
    Next

    ' Resources are added after the globals, so bindings are tested against the merged set.
    For Each Item In Resources
      Item.Add(LocalRes)
    Next
    ' Collect new pages separately so renaming touches only these, not pages already in
    ' CreatedPages.
    Dim allResult As New List(Of WSPage)
    ' Set by any key match, even when no template has that Target; defaults are then skipped.
    Dim IsTemplateFound As Boolean = False
    For Each binding In m_Bindings
      'test which binding is valid
      If LocalRes(binding.Key) = binding.Value Then
        IsTemplateFound = True
        For Each Template In m_Template
          If binding.Target = Template.Name Then
            'Build template if bindings are valid
            Template.AddPages(allResult, CurrentPage, LocalRes)
          End If
        Next
      End If
    Next

    'Wenn kein template gefunden wurde dann default benutzen
    If Not IsTemplateFound Then
      For Each Template In m_DefaultTemplate
        Template.AddPages(allResult, CurrentPage, LocalRes)
      Next
    End If

    If allResult.Any Then
      If Rename Then AdapterBase.RenameIDs(allResult, False)
      CreatedPages.AddRange(allResult)
    End If

    Return CurrentPage.GetPageNumber - StartPage.GetPageNumber
  End Function

#End Region

End Class
End Namespace
