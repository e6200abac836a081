' Loads the available PLC systems from the /SPS/config.xml content resource and creates each
' system's import adapters by reflection. Because the constructor is private, CreateList is the
' only way to build an instance. The adapters' file filters are used in two places: they are
' joined into one OpenFileDialog filter, and Import matches a file's extension against them, loads
' the file into the first matching adapter and returns that adapter.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Xml

Public Class PLCSystem

    ''' <summary>
    ''' Name des PLCSystems, das dem Benutzer angezeigt wird
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    '''  Datei, in der das PLCSystem abgespeichert ist.
    ''' </summary>
    Public Property File As String

    ''' <summary>
    ''' liste der Adapters, die in einem PLCSYstem verwendet werden
    ''' </summary>
    Public Property Adapters As New List(Of BaseAdapter)

    Private Sub New()

    End Sub
    Public Shared Function CreateList() As List(Of PLCSystem)
        Dim myxml = New System.Xml.XmlDocument
        Dim str = Application.GetContentStream(New Uri("/SPS/config.xml", UriKind.Relative)).Stream

        Dim mylist As New List(Of PLCSystem)

        myxml.Load(str)
        str.Close()
        ' Returns Nothing when the configuration or plcsystems element is missing, but an empty
        ' list when plcsystems has no system children.
        Dim myNode As XmlElement = myxml("configuration")
        If myNode IsNot Nothing Then
            myNode = myNode("plcsystems")
            If myNode IsNot Nothing Then
                For Each node As XmlElement In From item In myNode.ChildNodes Where TypeOf item Is XmlElement AndAlso DirectCast(item, XmlElement).Name = "system"

                    Dim sys As New PLCSystem

                    mylist.Add(sys)

                    ' These attribute reads are outside the Try, so a system element without a
                    ' name or file attribute makes CreateList throw.
                    sys.Name = node.Attributes("name").InnerText
                    sys.File = IO.Path.Combine(Config.ApplicationPath, "SPS\" & node.Attributes("file").InnerText)

                    Dim nodeAdapters As XmlElement = node("adapters")

                    If nodeAdapters IsNot Nothing Then
                        For Each adapternode As XmlElement In From item In nodeAdapters.ChildNodes Where TypeOf item Is XmlElement AndAlso DirectCast(item, XmlElement).Name = "adapter"
                            Try
                                ' The type is resolved from the namespace and class attributes and
                                ' must have a constructor taking the adapter's XmlElement and the
                                ' system file path; an unresolved type makes CreateInstance throw
                                ' into the Catch.
                                Dim newadapter = Activator.CreateInstance(Type.GetType(adapternode.Attributes("namespace").InnerText & "." & adapternode.Attributes("class").InnerText), adapternode, sys.File)
                                sys.Adapters.Add(DirectCast(newadapter, BaseAdapter))

                            Catch ex As Exception
                                ' A failing adapter is reported and skipped; the system stays in
                                ' the list with its other adapters.
                                ErrorMsg.Show(ex, "Der SPS-Adapter konnte nicht geladen werden.")
                                If Debugger.IsAttached Then Debugger.Break()
                            End Try

                        Next
                    End If
                Next
                Return mylist
            End If
        End If

        Return Nothing

    End Function

    Public Function GetOpenFileDialog() As OpenFileDialog
        Dim strFilter As String = ""
        For Each item In Adapters
            For Each itemfilter In item.FileFilterList
                ' Each entry already holds a description|pattern pair, so joining the entries with
                ' "|" and then dropping the trailing one gives a valid Filter string.
                strFilter = strFilter & itemfilter & "|"
            Next
        Next
        If strFilter.Length > 0 Then
            GetOpenFileDialog = New OpenFileDialog With {.Filter = strFilter.Substring(0, strFilter.Length - 1)}

        Else
            GetOpenFileDialog = Nothing
        End If
    End Function
    ''' <summary>
    ''' Adapter zum Import der übergebenen Datei. Falls kein Adapter gefunden wird, wird NOTHING geliefert.
    ''' </summary>
    ''' <param name="strFile">Name der Datei</param>
    ''' <returns>Adapter zum Import der Datei, NOTHNG bei nicht gefundenem Adapter.</returns>
    ''' <remarks>Es wird jeweils nur der Dateiname ausgewertet, nicht aber der Pfad.</remarks>
    Public Function Import(strFile As String) As BaseAdapter
        ' From "Plan.XML" this builds "*.xml"; the comparison below is case-sensitive, so filter
        ' patterns must be lower case to match.
        Dim strExt = "*" & IO.Path.GetExtension(strFile).ToLower
        For Each item In Adapters
            For Each itemfilter In item.FileFilterList
                ' For an entry like "Plans|*.xml;*.txt", takes the part after the first "|" and
                ' tests each pattern separated by ";".
                For Each splitfilter In itemfilter.Split("|"c)(1).Split(";"c)
                    If splitfilter = strExt Then
                        ' The returned adapter is the same instance held in Adapters, not a new
                        ' one.
                        item.Load(strFile)
                        Return item
                    End If
                Next
            Next
        Next
        Return Nothing
    End Function
End Class
