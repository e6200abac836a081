' Turns a list of page macros into drawing pages of a project and saves them under one common
' file-group name. SaveToDrawing builds a resource dictionary, runs each macro in Pages to append
' pages to one output list, and may append an empty page built from StartPage. It then renumbers
' part ids across all produced pages with RenameIDs and saves them once a preview dialog confirms.
' XamlAdapter is read from an .xml or .xaml file and starts at the page of the active window,
' while FileAdapter wraps a set of page files in FileMacro entries. Both Create methods set the
' project and a valid current page, which SaveToDrawing needs.
Imports Teldatra.CadLib

Namespace MultiPage
    Public MustInherit Class AdapterBase

        ''' <summary>
        ''' Project whose drawing path and drawing source receive the generated pages; only the
        ''' Create methods set it.
        ''' </summary>
        Protected m_Project As Project
        ''' <summary>
        ''' Page uri handed to every macro and moved on by GetNextPage when the empty page is
        ''' appended.
        ''' </summary>
        Protected m_CurrentPage As WSDataObject.PageUri
        Protected m_StartPage As WSDataObject.PageUri
        ''' <summary>
        ''' Resource dictionary that is rebuilt on each SaveToDrawing and passed to every macro.
        ''' </summary>
        Protected m_Res As New Specialized.StringDictionary
        Protected m_Pages As New List(Of MacroBase)
        ''' <summary>
        ''' Base name for saved pages; each page is named this plus the extension of its page id.
        ''' </summary>
        Protected m_FileGroup As String = IO.Path.GetFileNameWithoutExtension(Config.CadDefaultFile)
        <System.Xml.Serialization.XmlIgnore> <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Friend ReadOnly Property Project As Project
            Get
                Return m_Project
            End Get
        End Property

        Friend Property FileGroup As String
            Get
                Return m_FileGroup
            End Get
            Set(value As String)
                ' Only the name part is kept, so "Plan.cad" is stored as "Plan".
                m_FileGroup = IO.Path.GetFileNameWithoutExtension(value)
            End Set
        End Property

        ''' <summary>
        ''' When true, SaveToDrawing appends one page built from StartPage after all macro pages.
        ''' </summary>
        Friend Property AddEmptyPage As Boolean = True

        ''' <summary>
        ''' Es wird die Deckblattseite verwendet welche die erste Seite des Datenträgers wird
        ''' </summary>
        Public Property StartPage As MacroBase = New FileMacro

        ReadOnly Property Pages As List(Of MacroBase)
            Get
                Return m_Pages
            End Get
        End Property

        ''' <summary>
        ''' Nothing is produced when StartPage is Nothing or Pages is empty; otherwise pages are
        ''' generated, renumbered and saved, and all of this happens inside the one call.
        ''' </summary>
        Sub SaveToDrawing()
            If StartPage IsNot Nothing Then
                StartPage.Name = IO.Path.Combine(m_Project.DrawingPath, GetStartPageName())
                ' Clearing first stops values from an earlier run from carrying over. The global
                ' script resources are copied in, and then each start-page resource item adds to
                ' the same dictionary, which may prompt the user.
                m_Res.Clear()
                ' Reads the shared GlobalRes field of the ScriptBase type by reflection; a Nothing
                ' result leaves only the start-page resources.
                Dim DrawingRes = CType(m_Compiler.Result.CompiledAssembly.GetType("ScriptBase").GetField("GlobalRes").GetValue(Nothing), Specialized.StringDictionary)
                If DrawingRes IsNot Nothing Then
                    For Each Key In DrawingRes.Keys
                        m_Res(Key) = DrawingRes(Key)
                    Next
                End If
                For Each Itm In StartPage.Resources
                    Itm.Add(m_Res)
                Next
                ' The enumerator is moved by hand. After the last element, Current returns
                ' Nothing, which ends the loop, and a Nothing entry in the list also ends it
                ' early.
                Dim MacroEnumerator As List(Of MacroBase).Enumerator = Pages.GetEnumerator()
                Dim ColOut As New List(Of WSPage)
                MacroEnumerator.MoveNext()
                If MacroEnumerator.Current IsNot Nothing Then
                    ' Shared, so that macros can reach this adapter while they add pages; it is
                    ' set back to Nothing after saving.
                    MacroBase.Adapter = Me
                    Dim Cnt As Integer
                    Do Until MacroEnumerator.Current Is Nothing
                        Cnt += 1
                        Try
                            ' At most 200 macros run; the 201st and later ones are skipped.
                            If Cnt > 200 Then Exit Do
                            ' A failing macro is reported and the loop goes on with the next one,
                            ' so its pages may be only partly added or missing.
                            MacroEnumerator.Current.AddPages(ColOut, m_CurrentPage, m_Res)
                        Catch ex As Exception
                            ErrorMsg.Show(ex, "Scriptfehler")
                        End Try
                        MacroEnumerator.MoveNext()
                    Loop

                    If AddEmptyPage Then
                        m_CurrentPage = m_CurrentPage.GetNextPage
                        ' The empty page comes from StartPage's macro and gets the uri after the
                        ' current page.
                        Dim Page = StartPage.CreateMacro.Page
                        Page.ID = m_CurrentPage
                        ColOut.Add(Page)
                    End If

                    ' Passing True also strips lock tags from ids in the second pass.
                    RenameIDs(ColOut, True)

                    ' Nothing is written unless the preview dialog confirms.
                    SavePages(ColOut)

                    MacroBase.Adapter = Nothing
                End If


            End If
        End Sub

        Private Sub SavePage(Page As WSPage)
            Dim Name As String = GetPageName()
            If Page IsNot Nothing Then
                Page.Name = Name
                m_Project.DrawingSource.Save(Page)
            End If
        End Sub

        ''' <summary>
        ''' Shows every page in a preview. Only on confirmation does it open the drawing source and
        ''' save each page as file group plus id extension, and the Finally closes the source even
        ''' if a save throws.
        ''' </summary>
        Private Sub SavePages(Pages As List(Of WSPage))
            Dim Prev As New PagePreview(Me.Project)
            If Prev.ShowDialog(Pages) Then
                Dim Src = m_Project.DrawingSource
                Try
                    Src.Open()
                    For Each Page In Pages
                        Dim Name As String = m_FileGroup + Page.ID.GetExtension
                        If Page IsNot Nothing Then
                            Page.Name = Name
                            Src.Save(Page)
                        End If
                    Next
                Finally
                    Src.Close()
                End Try
            End If
        End Sub

        Private Function GetPageName() As String
            Return m_FileGroup + m_CurrentPage.GetExtension()
        End Function

        Private Function GetStartPageName() As String
            Return m_FileGroup + m_StartPage.GetExtension()
        End Function

        ''' <summary>
        ''' Renumbers the ids of value-carrying parts in two passes over all pages. The first pass
        ''' moves each unlocked id to a "-00" form numbered from 1. The second pass renames them
        ''' again, using each page's id, into their final form. Ids of groups that hold a locked
        ''' part keep their value in both passes and are reserved, so no new id can take them.
        ''' </summary>
        Shared Sub RenameIDs(Pages As List(Of WSPage), Optional RemoveLockTags As Boolean = False)
            Try
                Dim UsedList As New List(Of String)
                Dim LockedList As New List(Of String)
                For Each Page In Pages
                    Dim CurEx As WSDataObject.PageUri = Page.Id
                    Dim BaseID As String = CurEx.GetPageId

                    ' Takes parts whose mode carries an id, whose id is not empty and that have no
                    ' "<%" tag. Sorting by linear position before grouping makes the numbering
                    ' follow where the parts are placed, and each group holds all parts that share
                    ' one id.
                    For Each IdGroup In Page.Children.Where(Function(x) TypeOf x Is WSPart AndAlso
                                                               (CType(x, WSPart).Mode = WSDataObject.PartMode.Value OrElse
                                                                CType(x, WSPart).Mode = WSDataObject.PartMode.ValueKey OrElse
                                                                CType(x, WSPart).Mode = WSDataObject.PartMode.ValueKeyInvKey OrElse
                                                                CType(x, WSPart).Mode = WSDataObject.PartMode.ProjectID) AndAlso
                                                               CType(x, WSPart).Id.Value.Length > 0 AndAlso
                                                               Not CType(x, WSPart).Id.Value.Contains("<%")).OrderBy(Function(y As WSPart) y.Position.ToLinear).GroupBy(Function(z As WSPart) z.Id.Value)

                        Dim Prt1 As WSPart = CType(IdGroup.First, WSPart)
                        ' If any part of the group is locked, the id is left as it is and
                        ' recorded, so the second pass treats it as already used.
                        If CheckIDLock(IdGroup) Then
                            LockedList.Add(Prt1.Id.Value)
                        Else
                            ' For "K-12A3" the prefix is "K" and removing digits and lowercase
                            ' letters from "12A3" leaves "A". Segments after the second one are
                            ' dropped, and an id without "-" gets an empty prefix.
                            Dim M = Prt1.Id.Value.Split("-"c)
                            Dim ID As String
                            Dim Extensions As String
                            If M.Length = 1 Then
                                ID = ""
                                Extensions = Text.RegularExpressions.Regex.Replace(M(0), "[\da-z]", "")
                            Else
                                ID = M(0)
                                Extensions = Text.RegularExpressions.Regex.Replace(M(1), "[\da-z]", "")
                            End If
                            ' Takes the first unused candidate, so the example becomes "K-00A1"
                            ' and the next id of that kind becomes "K-00A2". If all 100 are taken,
                            ' the id stays unchanged.
                            For Idx As Integer = 1 To 100
                                Dim NewID As String = ID + "-00" + Extensions + Idx.ToString
                                If Not UsedList.Contains(NewID) Then
                                    UsedList.Add(NewID)
                                    Dim CurID As String = Prt1.Id.Value
                                    ' ProjectID ids are renamed only on the current page; other
                                    ' modes are renamed on every page in the list.
                                    If Prt1.Mode = WSDataObject.PartMode.ProjectID Then
                                        Page.ChangeId(CurID, NewID)
                                    Else
                                        For Each Page2 In Pages
                                            Page2.ChangeId(CurID, NewID)
                                        Next
                                    End If
                                    Exit For
                                End If

                            Next
                        End If
                    Next
                Next


                ' The second pass reserves only locked ids, so the temporary "-00" names from the
                ' first pass can be reused.
                UsedList = LockedList

                For Each Page In Pages
                    Dim CurEx As WSDataObject.PageUri = Page.Id
                    Dim BaseID As String = CurEx.GetPageId

                    For Each IdGroup In Page.Children.Where(Function(x) TypeOf x Is WSPart AndAlso
                                                               (CType(x, WSPart).Mode = WSDataObject.PartMode.Value OrElse
                                                                CType(x, WSPart).Mode = WSDataObject.PartMode.ValueKey OrElse
                                                                CType(x, WSPart).Mode = WSDataObject.PartMode.ValueKeyInvKey OrElse
                                                                CType(x, WSPart).Mode = WSDataObject.PartMode.ProjectID) AndAlso
                                                               CType(x, WSPart).Id.Value.Length > 0).OrderBy(Function(y As WSPart) y.Position.ToLinear).GroupBy(Function(z As WSPart) z.Id.Value)

                        Dim Prt1 As WSPart = CType(IdGroup.First, WSPart)
                        ' A tagged id is never renumbered. With RemoveLockTags, the text up to and
                        ' including the first ">" is dropped, so "<%a%>K-1" becomes "K-1", and
                        ' only the group's first part is changed.
                        If Prt1.Id.Value.Contains("<%") Then
                            If RemoveLockTags Then
                                Prt1.Id.Value = Prt1.Id.Value.Substring(Prt1.Id.Value.IndexOf(">"c) + 1)
                            End If
                        Else
                            If Not CheckIDLock(IdGroup) Then
                                Dim M = Prt1.Id.Value.Split("-"c)
                                Dim ID As String
                                Dim Extensions As String
                                If M.Length = 1 Then
                                    ID = ""
                                    Extensions = Text.RegularExpressions.Regex.Replace(M(0), "[\da-z]", "")
                                Else
                                    ID = M(0)
                                    Extensions = Text.RegularExpressions.Regex.Replace(M(1), "[\da-z]", "")
                                End If
                                For Idx As Integer = 1 To 100
                                    ' With a page id of "7", "K-00A1" splits into "K" and "00A1",
                                    ' the extension is "A" and the first candidate is "K-7A1".
                                    ' Here ProjectID ids are also renamed on all pages.
                                    Dim NewID As String = ID + "-" + BaseID + Extensions + Idx.ToString
                                    If Not UsedList.Contains(NewID) Then
                                        UsedList.Add(NewID)
                                        Dim CurID As String = Prt1.Id.Value
                                        For Each Page2 In Pages
                                            Page2.ChangeId(CurID, NewID)
                                        Next
                                        Exit For
                                    End If

                                Next
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                ' Any exception stops the renaming part way, leaving the ids changed so far in
                ' place, and is then shown to the user.
                ErrorMsg.Show(ex, "Scriptfehler")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True as soon as any part in the group has IsIdLocked set. The cast to WSPart
        ''' holds because both callers filter for WSPart.
        ''' </summary>
        Private Shared Function CheckIDLock(List As IGrouping(Of String, WSDataObject)) As Boolean
            For Each Itm In List
                If CType(Itm, WSPart).IsIdLocked Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

    Public Class XamlAdapter
        Inherits AdapterBase

        ''' <summary>
        ''' Chooses the loader by the lower-cased file extension and returns Nothing for any other
        ''' extension. A missing project throws, while a page that cannot be found gives Nothing.
        ''' </summary>
        Public Shared Function Create(strFile As String, prj As Project) As XamlAdapter
            Dim Adapter As XamlAdapter = Nothing
            Select Case IO.Path.GetExtension(strFile).ToLower
                Case ".xml"
                    Dim XmlDoc As New Xml.XmlDocument
                    ' Without a resolver, external references in the document are not fetched
                    ' while it loads.
                    XmlDoc.XmlResolver = Nothing

                    Dim stream = IO.File.Open(strFile, IO.FileMode.Open, IO.FileAccess.Read)
                    ' On a parse failure the stream is closed before the exception is rethrown.
                    Try
                        XmlDoc.Load(stream)
                    Catch
                        stream.Close()
                        Throw
                    End Try
                    ' The stream is rewound because XmlDoc.Load read it to the end and the same
                    ' stream is read again for deserialization.
                    stream.Seek(0, IO.SeekOrigin.Begin)

                    ' Only element nodes count, so the declaration and top-level comments are
                    ' skipped and Nodes(0) is the root element.
                    Dim Nodes = From x As Object In XmlDoc.ChildNodes Where TypeOf x Is Xml.XmlElement Select x.Name
                    If Nodes.Any Then
                        ' The root element name selects the type under the CyteVik namespace.
                        Adapter = SerializerExtension.Load("CyteVik." & Nodes(0), stream)
                        stream.Close()
                    Else
                        stream.Close()
                        Return Nothing
                    End If
                Case ".xaml"
                    Adapter = System.Xaml.XamlServices.Load(strFile)
            End Select
            If Adapter IsNot Nothing Then
                If prj IsNot Nothing Then
                    Adapter.m_Project = prj
                    ' The current page is taken from the active window; if it is invalid, no
                    ' adapter is returned. Otherwise the start page is set to the same uri.
                    Adapter.m_CurrentPage = WSTitle.GetPageUriFromActiveWindow
                    If Adapter.m_CurrentPage.IsInvalid Then Return Nothing
                    Adapter.m_StartPage = Adapter.m_CurrentPage
                Else
                    Throw New Exception("Projekt nicht gefunden")
                End If
                Return Adapter
            End If
            Return Nothing
        End Function
    End Class


    Public Class FileAdapter
        Inherits AdapterBase
        ''' <summary>
        ''' Needs a project, otherwise it returns Nothing; List.First throws if the file list is
        ''' empty.
        ''' </summary>
        Public Shared Function Create(List As IEnumerable(Of PageFile), StartPage As Teldatra.CadLib.WSDataObject.PageUri, prj As Project) As FileAdapter
            Dim Adapter As New FileAdapter
            If prj IsNot Nothing Then
                Adapter.m_Project = prj
                ' The current page is the given start page moved back by a fixed offset; if the
                ' result is invalid, no adapter is returned.
                Adapter.m_CurrentPage = New Teldatra.CadLib.WSDataObject.PageUri(StartPage.ToInt64 - &H10000)
                If Adapter.m_CurrentPage.IsInvalid Then Return Nothing
                Adapter.m_StartPage = Nothing
                ' An EmptyMacro start page and AddEmptyPage False mean no trailing empty page is
                ' added.
                Adapter.StartPage = New EmptyMacro
                Adapter.AddEmptyPage = False
                ' The file group is the name of the first file without its extension.
                Adapter.m_FileGroup = IO.Path.GetFileNameWithoutExtension(List.First.Name)
            Else
                Return Nothing
            End If
            For Each File In List
                ' One FileMacro per file, in list order, and each one uses its own page format.
                Adapter.Pages.Add(New FileMacro() With {.Name = File.Path, .PreferMacroPageFormat = True})

            Next
            Return Adapter
        End Function

    End Class
    ''' <summary>
    ''' Adds no members; with no Create method, its project and current page are not set.
    ''' </summary>
    Public Class TestAdapter
        Inherits AdapterBase
    End Class

End Namespace
