Imports Teldatra.CadLib
Namespace MultiPage
''' <summary>
''' Ein leeres Makro
''' </summary>
Public Class EmptyMacro
    Inherits MacroBase
    Public Overrides Function CreateMacro() As WSMacro
        Return WSMacro.CreateFromPage(WSPage.CreateNew)
    End Function
End Class
''' <summary>
''' Ein statischer Makroverweis auf die Datenbank
''' </summary>
Public Class DBMacro
    Inherits MacroBase
    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(CStr(Nothing))> Public Property Path As String
    Public Overrides Function CreateMacro() As WSMacro
        Return WSMacro.Create(Name, Path)
    End Function
End Class
''' <summary>
''' Ein statischer Makroverweis auf das Dateisystem
''' </summary>
Public Class FileMacro
    Inherits MacroBase
    Public Overrides Function CreateMacro() As WSMacro
        ' With an adapter the page comes from the project's drawing source. Without one, Name is
        ' read as a file path.
        If Adapter IsNot Nothing Then
            Return WSMacro.CreateFromPage(Adapter.Project.DrawingSource.Load(Name, False))
        Else
            Return WSMacro.CreateFromFile(Name)
        End If
    End Function
End Class
''' <summary>
''' Ein statischer Makroverweis auf das Dateisystem
''' </summary>
Public Class FSMacro
    Inherits MacroBase
    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(CStr(Nothing))> Public Property File As String
    Public Overrides Function CreateMacro() As WSMacro
        Dim m = WSMacro.CreateFromFile(File)
        ' Name replaces the loaded macro's name only when it is set.
        If m IsNot Nothing AndAlso Name IsNot Nothing Then m.Name = Name
        Return m
    End Function
End Class

''' <summary>
''' Ein Makro, das eine Auswahl aus einer Liste von Makros anzeigt und die Seiten des gewählten Makros erzeugt.
''' </summary>
Public Class PageSelector
    Inherits MacroBase

    Sub New()
        Name = "Einfache Seitenauswahl"
        Title = "Einfache Seitenauswahl"
    End Sub

    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(CStr(Nothing))> Public Property Title As String
    Private m_List As New List(Of MacroBase)
    Public ReadOnly Property List As List(Of MacroBase)
        Get
            Return m_List
        End Get
    End Property

    Public Overrides Function AddPages(CreatedPages As List(Of WSPage), ByRef CurrentPage As WSDataObject.PageUri, GlobalRes As System.Collections.Specialized.StringDictionary) As Integer
        Dim s As New Selector(Of MacroBase)
        Dim mb As MacroBase = Nothing
        ' Entries are listed by their Name property.
        If s.ShowDialog(Me.Title, List, mb, "Name", SelectorBase.UserInputOptions.WindowTopMost) = True Then
            If mb IsNot Nothing Then
                ' The dialog's choice gets its own copy of the shared values plus this selector's
                ' Resources, leaving GlobalRes unchanged.
                Dim gd As New System.Collections.Specialized.StringDictionary
                For Each k In GlobalRes.Keys
                    gd.Item(k) = GlobalRes.Item(k)
                Next
                For Each d In Resources
                    d.Add(gd)
                Next
                Return mb.AddPages(CreatedPages, CurrentPage, gd)
            End If
        End If
        ' Returned when the dialog is cancelled or nothing was picked.
        Return 0
    End Function

    Public Overrides Function CreateMacro() As WSMacro
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Eine Seitenauswahl, die so lange wiederholt wird, wie Seiten erzeugt werden.
''' </summary>
Public Class CyclicPageSelector
    Inherits PageSelector

    Sub New()
        Name = "Wiederholende Seitenauswahl"
        Title = "Wiederholende Seitenauswahl"
    End Sub

    Protected m_Bindings As New List(Of DataItem)
    Public ReadOnly Property Bindings As List(Of DataItem)
        Get
            Return m_Bindings
        End Get
    End Property

    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(True)> Public Property Rename As Boolean = True
    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(1)> Public Property StartIndex As Integer = 1
    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(1)> Public Property IndexIncrement As Integer = 1
    <System.Xml.Serialization.XmlIgnore> Public Property CurrentIndex As Integer

    ''' <summary>
    ''' Erzeugt die Pages und fügt alle erzeugten Pages in einer CreatedPages ein.
    ''' </summary>
    ''' <param name="CreatedPages">In dieser Liste werden die erzeugten Seite abgestellt.</param>
    ''' <param name="CurrentPage">Am Anfang die letzte bekannte Seite, nach dem Ausführen die letzte erzeugte Seite.</param>
    ''' <param name="GlobalRes">Eine Liste globaler Ressourcen.</param>
    ''' <returns>Die Anzahl hinzugefügter Zeichnungsseiten.</returns>
    ''' <remarks>Eine Klasse, welche dieses Interface implementiert, muss ausserdem eine als Benennung für den eingebauten Dialog
    ''' Eine Public Property "Name" bereitstellen.<br/>
    ''' Achtung, innerhalb der Initialisierung einer Arbeitsseite steht im Macro.CurrentPage noch die letze Seite der Arbeitsseite.</remarks>
    Public Overrides Function AddPages(CreatedPages As List(Of WSPage), ByRef CurrentPage As WSDataObject.PageUri, GlobalRes As System.Collections.Specialized.StringDictionary) As Integer
        ' CurrentPage is passed by reference and advanced by the child macros, so the starting
        ' page must be kept first.
        Dim FirstNewPage = CurrentPage
        ' The index restarts at StartIndex on every call. It is not serialized because it is only
        ' running state.
        Me.CurrentIndex = StartIndex
        ' This works on a copy, so bound values and child changes never reach the caller's
        ' GlobalRes.
        Dim gd As New System.Collections.Specialized.StringDictionary
        For Each k In GlobalRes.Keys
            gd.Item(k) = GlobalRes.Item(k)
        Next
        For Each b In Me.m_Bindings
            ' Setzt den Globaldic auf die Werte dieses Objektes
            Dim ps = Me.GetType.GetProperties.Where(Function(x) x.Name = b.Value)
            If ps.Any Then
                gd.Item(b.Key) = ps(0).GetValue(Me).ToString
            End If
        Next
        Dim lst As New List(Of WSPage)
        ' AddPages returns the page count, so the loop ends on the first round that adds nothing,
        ' including when the dialog is cancelled or the chosen macro yields no pages.
        While MyBase.AddPages(lst, CurrentPage, gd)
            If lst.Any Then
                ' Each round is renamed on its own before its pages join CreatedPages.
                If Rename Then AdapterBase.RenameIDs(lst, False)
                CreatedPages.AddRange(lst)
            End If
            lst.Clear()
            Me.CurrentIndex += Me.IndexIncrement
            ' The bindings are applied again after the index moves on, so the next round sees the
            ' new CurrentIndex and not the value from the round before.
            For Each b In Me.m_Bindings
                ' Setzt den Globaldic auf die Werte dieses Objektes
                Dim ps = Me.GetType.GetProperties.Where(Function(x) x.Name = b.Value)
                If ps.Any Then
                    gd.Item(b.Key) = ps(0).GetValue(Me).ToString
                End If
            Next
        End While
        Return CurrentPage.GetPageNumber - FirstNewPage.GetPageNumber
    End Function

End Class

''' <summary>
''' Eine Gruppe von Makros, deren Seiten gemeinsam erzeugt werden.
''' </summary>
Public Class PageGroup
    Inherits MacroBase

    Sub New()
        MyBase.New()
        Name = "Seitengruppe"
    End Sub

    <System.Xml.Serialization.XmlAttribute, System.ComponentModel.DefaultValue(True)> Public Property Rename As Boolean = True

    Private m_List As New List(Of MacroBase)
    Public ReadOnly Property Pages As List(Of MacroBase)
        Get
            Return m_List
        End Get
    End Property

    ''' <summary>
    ''' Erzeugt die Pages und fügt alle erzeugten Pages in einer CreatedPages ein.
    ''' </summary>
    ''' <param name="CreatedPages">In dieser Liste werden die erzeugten Seite abgestellt.</param>
    ''' <param name="CurrentPage">Am Anfang die letzte bekannte Seite, nach dem Ausführen die letzte erzeugte Seite.</param>
    ''' <param name="GlobalRes">Eine Liste globaler Ressourcen.</param>
    ''' <returns>Die Anzahl hinzugefügter Zeichnungsseiten.</returns>
    ''' <remarks>Eine Klasse, welche dieses Interface implementiert, muss ausserdem eine als Benennung für den eingebauten Dialog
    ''' Eine Public Property "Name" bereitstellen.<br/>
    ''' Achtung, innerhalb der Initialisierung einer Arbeitsseite steht im Macro.CurrentPage noch die letze Seite der Arbeitsseite.</remarks>
    Public Overrides Function AddPages(CreatedPages As List(Of WSPage), ByRef CurrentPage As WSDataObject.PageUri, GlobalRes As System.Collections.Specialized.StringDictionary) As Integer
        Dim FirstNewPage = CurrentPage
        ' Copy GlobalRes so that this group's Resources stay within the group.
        Dim gd As New System.Collections.Specialized.StringDictionary
        For Each k In GlobalRes.Keys
            gd.Item(k) = GlobalRes.Item(k)
        Next
        For Each d In Resources
            d.Add(gd)
        Next
        Dim lst As New List(Of WSPage)
        ' All members write into one list and advance CurrentPage in turn, so their pages follow
        ' one another in list order.
        For Each p In m_List
            p.AddPages(lst, CurrentPage, gd)
        Next
        If lst.Any Then
            ' Renaming runs once over the pages of the whole group, after every member has added
            ' its pages.
            If Rename Then AdapterBase.RenameIDs(lst, False)
            CreatedPages.AddRange(lst)
        End If
        Return CurrentPage.GetPageNumber - FirstNewPage.GetPageNumber
    End Function

    Public Overrides Function CreateMacro() As WSMacro
        Throw New NotImplementedException()
    End Function
End Class

End Namespace
