Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Teldatra.CadLib

Namespace MultiPage
    ''' <summary>
    ''' One step of a multi-page definition: a macro whose page becomes one drawing page, or (in the
    ''' derived selectors and groups) a choice or a list of such steps.
    ''' </summary>
    <XmlInclude(GetType(EmptyMacro)), XmlInclude(GetType(DBMacro)), XmlInclude(GetType(FileMacro)), XmlInclude(GetType(FSMacro)),
     XmlInclude(GetType(PageSelector)), XmlInclude(GetType(CyclicPageSelector)), XmlInclude(GetType(PageGroup)),
     XmlInclude(GetType(AutoPageSelector)), XmlInclude(GetType(XMLClipboard))>
    Public MustInherit Class MacroBase

        ''' <summary>
        ''' The adapter whose pages are being built; set by AdapterBase.SaveToDrawing while the macros
        ''' run, else Nothing.
        ''' </summary>
        Public Shared Property Adapter As AdapterBase

        <XmlAttribute, DefaultValue(CStr(Nothing))> Public Property Name As String

        ''' <summary>
        ''' True keeps the macro's own page with its frame. False puts the macro's content on a
        ''' copy of the adapter's start page, so every new page gets the frame of the drawing.
        ''' </summary>
        <XmlAttribute, DefaultValue(False)> Public Property PreferMacroPageFormat As Boolean

        Private m_Resources As New List(Of DataItem)
        ''' <summary>
        ''' Values added to the shared resources before this macro's pages are built.
        ''' </summary>
        Public ReadOnly Property Resources As List(Of DataItem)
            Get
                Return m_Resources
            End Get
        End Property

        Public MustOverride Function CreateMacro() As WSMacro

        ''' <summary>
        ''' Builds the macro's page as the page after CurrentPage and adds it to CreatedPages. A
        ''' script tag in the macro name ("Name &lt;Tag&gt;") runs the script object on the page,
        ''' with ScriptBase.GlobalRes set to GlobalRes plus this macro's Resources.
        ''' </summary>
        ''' <returns>The number of pages added: 1, or 0 when the macro has no page.</returns>
        Public Overridable Function AddPages(CreatedPages As List(Of WSPage), ByRef CurrentPage As WSDataObject.PageUri, GlobalRes As StringDictionary) As Integer
            Dim Macro = CreateMacro()
            If Macro Is Nothing OrElse Macro.Page Is Nothing Then Return 0

            Dim LocalRes As New StringDictionary
            For Each k As String In GlobalRes.Keys
                LocalRes(k) = GlobalRes(k)
            Next
            For Each d In Resources
                d.Add(LocalRes)
            Next

            Dim Page As WSPage = Macro.Page
            If Not PreferMacroPageFormat AndAlso Adapter IsNot Nothing AndAlso Adapter.StartPage IsNot Nothing AndAlso Adapter.StartPage IsNot Me Then
                Dim Frame = Adapter.StartPage.CreateMacro
                If Frame IsNot Nothing AndAlso Frame.Page IsNot Nothing Then
                    Frame.Page.Children.AddRange(Page.Children)
                    Page = Frame.Page
                End If
            End If

            CurrentPage = CurrentPage.GetNextPage
            Page.Id = CurrentPage

            Dim Tag = Compiler.GetScriptTag(If(Name, Macro.Name))
            If Tag IsNot Nothing Then
                Dim ResField = m_Compiler.Result.CompiledAssembly.GetType("ScriptBase").GetField("GlobalRes")
                Dim OldRes = ResField.GetValue(Nothing)
                ResField.SetValue(Nothing, LocalRes)
                Try
                    Page.Execute(m_Compiler.CreateObject(Tag))
                Finally
                    ResField.SetValue(Nothing, OldRes)
                End Try
            End If

            CreatedPages.Add(Page)
            Return 1
        End Function

    End Class
End Namespace
