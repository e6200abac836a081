Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.Serialization
Imports Teldatra.CadLib

Partial Public Class CadEditor

    ''' <summary>
    ''' The user toolbars: command lines for the interpreter, macros of the macro library and parts
    ''' taken from a page. They are kept in editortoolbars.xml in the application folder.
    ''' </summary>
    Partial Public Class Bars

        ''' <summary>
        ''' A button that runs its command lines in the interpreter. The button shows CommandName,
        ''' or the command itself while it has no name of its own.
        ''' </summary>
        Partial Public Class Command

            <XmlAttribute("Name")>
            Public Property CommandName As String
                Get
                    If String.IsNullOrEmpty(m_Name) Then Return m_Text
                    Return m_Name
                End Get
                Set(value As String)
                    m_Name = value
                    RaisePropertyChanged()
                End Set
            End Property

            Public Property CommandText As String
                Get
                    Return m_Text
                End Get
                Set(value As String)
                    m_Text = value
                    RaisePropertyChanged()
                    RaisePropertyChanged("CommandName")
                End Set
            End Property
        End Class

        ''' <summary>
        ''' A button that inserts a part, kept as the bytes of a page holding only that part.
        ''' </summary>
        <Serializable>
        Public Class Part
            Inherits ToolbarItemBase(Of Part)

            Private m_PartName As String

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The part is stored on an empty page with the format of the page it comes from; the
            ''' button is named after the part's id.
            ''' </summary>
            Public Sub New(ViewModel As WSCViewModel, Part As WSPart)
                Data = WSPage.CreateNew(ViewModel.Page).ToArray(New WSDataObject() {Part})
                If Part.Id IsNot Nothing Then m_PartName = Part.Id.Value
                If String.IsNullOrEmpty(m_PartName) Then m_PartName = "Bauteil"
            End Sub

            <XmlAttribute("Name")>
            Public Property PartName As String
                Get
                    Return m_PartName
                End Get
                Set(value As String)
                    m_PartName = value
                    RaisePropertyChanged()
                End Set
            End Property

            Public Property Data As Byte()

            ''' <summary>
            ''' A new page holding the part, as the board's Insert command takes it.
            ''' </summary>
            <XmlIgnore>
            Public ReadOnly Property Page As WSPage
                Get
                    If Data Is Nothing Then Return Nothing
                    Using M As New MemoryStream(Data)
                        Return WSPage.Open(M)
                    End Using
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A missing or unreadable file gives empty toolbars.
        ''' </summary>
        Public Shared Function Load(Path As String) As Task(Of Bars)
            Return Task.Run(Function() As Bars
                                If File.Exists(Path) Then
                                    Try
                                        Using Reader As New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.Read)
                                            Return DirectCast(New XmlSerializer(GetType(Bars)).Deserialize(Reader), Bars)
                                        End Using
                                    Catch ex As InvalidOperationException
                                    End Try
                                End If
                                Return New Bars
                            End Function)
        End Function

        Public Sub Save()
            Save(IO.Path.Combine(Config.ApplicationPath, "editortoolbars.xml"))
        End Sub

        Public Sub Save(Path As String)
            Using Writer As New FileStream(Path, FileMode.Create)
                Dim Serializer As New XmlSerializer(GetType(Bars))
                Serializer.Serialize(Writer, Me)
            End Using
        End Sub
    End Class

End Class
