' A modal WPF dialog edits the properties of one or more objects in a grid, and a shared helper
' reads typed data from XML files. Both ShowDialog overloads store the target objects in m_Object
' before opening the window, and the Loaded handler passes them to
' PropertyObjectList.GetProperties to fill the grid. OK and Cancel set DialogResult, which
' ShowDialog returns. DataLoader.Load deserializes a file from the application's Scripting\Data
' folder.
Imports System.Collections.Generic
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows

Partial Public Class PropertyEditor
    Inherits WindowBase

    ''' <summary>
    ''' Objects being edited; must be set by a ShowDialog overload before Loaded fires, since the
    ''' handler reads it.
    ''' </summary>
    Dim m_Object As IEnumerable(Of Object)

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub
    Public Sub New(MyOwner As Window)
        Me.New()
        Me.Owner = MyOwner
    End Sub

    ''' <summary>
    ''' Wraps a single object in a one-element list so it follows the same path as the sequence
    ''' overload.
    ''' </summary>
    Public Overloads Function ShowDialog(Obj As Object) As Boolean?
        Dim list As New List(Of Object)
        list.Add(Obj)
        m_Object = list
        MyBase.ShowDialog()
        Return DialogResult
    End Function

    Public Overloads Function ShowDialog(Obj As IEnumerable(Of Object)) As Boolean?
        m_Object = Obj
        MyBase.ShowDialog()
        Return DialogResult
    End Function

    Private Sub PropertyEditor_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Activate()
        Me.PropertyGrid.ItemsSource = PropertyObjectList.GetProperties(m_Object)

    End Sub

    Private Sub PropertyEditor_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed

    End Sub

    Protected Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class

Public Class DataLoader

    Public Shared Function Load(Of T)(ByVal strFile As String) As T
        ' For example, strFile "Motors.xml" resolves to ApplicationPath\Scripting\Data\Motors.xml.
        Dim FullFile As String = IO.Path.Combine(IO.Path.Combine(Config.ApplicationPath, "Scripting\Data"), strFile)
        If IO.File.Exists(FullFile) Then
            Dim fs As IO.FileStream = Nothing

            Try
                fs = New IO.FileStream(FullFile, IO.FileMode.Open, IO.FileAccess.Read)
                Dim sr As New System.Xml.Serialization.XmlSerializer(GetType(T))
                Dim settings As New System.Xml.XmlReaderSettings()
                ' With DTDs ignored and no resolver set, the reader does not fetch external
                ' entities.
                settings.DtdProcessing = System.Xml.DtdProcessing.Ignore
                settings.XmlResolver = Nothing
                Return sr.Deserialize(System.Xml.XmlReader.Create(fs, settings))
            Catch ex As Exception

                ' A read or parse failure returns Nothing (T's default) instead of throwing, the
                ' same as a missing file.
                Return Nothing
            Finally

                If (fs IsNot Nothing) Then
                    fs.Close()
                    fs.Dispose()
                End If

            End Try

        Else
            Return Nothing
        End If

    End Function

End Class
