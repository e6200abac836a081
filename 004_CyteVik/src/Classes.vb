' Supplies two row classes for material and part listings, and three enumerators that read pages
' from a SQLite database or a PDF instead of a plain folder. The SQLite enumerators treat
' m_Directory as the database file path and work on a table Data with the columns Name and File.
' Each of their operations opens its own connection and closes it before returning, so no
' connection is shared between calls. The PDF enumerator treats m_Directory as a PDF path. It
' pulls the embedded file "Dokumentation" out as a zip archive and lists its root entries.
Imports Teldatra.CadLib
Imports System.IO
Imports System.Data.SQLite
Imports System.IO.Compression
Imports iTextSharp.text.pdf

Public Class MaterialDataRow
    Public Property Id As IdData
    Public Property Name As String
    Public Property Article As String
    Public Property Text1 As String
    Public State As Integer
    Public [Path] As WSDataObject.PageUri
    Public Sort As String

    Private _Wires As Integer
    Public Property Wires As Integer
        Get
            Return _Wires
        End Get
        Set(value As Integer)
            _Wires = value
        End Set
    End Property

End Class

Public Class PartDataRow
    Public Property Path As String
    Public ReadOnly Property Name As String
        Get
            ' Returns only the last path segment, so "dir\sub\page.x" gives "page.x".
            Return System.IO.Path.GetFileName(Path)
        End Get
    End Property
    Public ReadOnly Property SubDirectory As String
        Get
            ' Takes the name of the folder that directly contains the file, so "dir\sub\page.x"
            ' gives "sub".
            Return System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(Path))
        End Get
    End Property
    Public Text As String
    Public Rating As Double
    Public ReadOnly Property Value As String
        Get
            ' The pattern gives at least one integer digit and exactly four decimals, so 3.14159
            ' gives "3.1416" and 0.5 gives "0.5000".
            Return Format(Rating, "###0.0000")
        End Get
    End Property
    Public Point As WSDataObject.WSPoint
End Class

Public Class SQLitePageEnumerator
    Inherits PageEnumerator

    Public Sub New(Directory As String, FileGroup As String)
        MyBase.New(Directory, FileGroup)
    End Sub

    Protected Overrides Function FileSource() As IEnumerable(Of String)
        Dim Connection = GetConnection()
        Dim Command = New SQLiteCommand("SELECT Name FROM Data WHERE Name LIKE @Name;", Connection)
        ' The "*" wildcards of the file group become SQL "%" wildcards, so "AB*" matches every
        ' name that starts with AB.
        Command.Parameters.AddWithValue("@Name", Me.m_FileGroup.Replace("*", "%"))
        Dim Reader As SQLiteDataReader = Command.ExecuteReader

        Dim List As New List(Of String)

        ' Each loop step advances the reader, and the name is read from column 0 of the current
        ' row rather than from the loop variable.
        For Each row In Reader
            List.Add(Reader(0))
        Next
        Reader.Close()
        ' Results are buffered in a list so the connection can be closed before the caller
        ' enumerates them.
        Connection.Close()

        Return List
    End Function
    Public Overrides Function GetCurrentPage() As WSPage
        If Current Is Nothing Then
            Return Nothing
        End If
        Dim Connection = GetConnection()
        Dim Page As WSPage = Nothing
        Try
            Dim Stream = GetEntry(Connection, Current)
            Page = WSPage.Open(Stream, Current)
            Stream.Close()
        Finally
            Connection.Close()
        End Try

        ' GetExtension includes the dot, so "page.abc" yields ".abc" as the page id.
        Dim Extension = IO.Path.GetExtension(Current)
        Page.Id = New WSDataObject.PageUri(Extension)

        Return Page
    End Function
    Public Overrides Sub Save(Page As WSPage)
        Dim Connection = GetConnection()

        Dim Stream As New MemoryStream()
        Page.Save(Stream)
        ' The page is serialized fully into memory first and then stored as one blob under its
        ' name.
        Save(Connection, Page.Name, Stream.ToArray)

        Stream.Close()

        Connection.Close()
    End Sub
    ''' <summary>
    ''' Löscht den Eintrag aus der Datenbank
    ''' </summary>
    ''' <param name="FileName"></param>
    Public Overrides Sub Delete(FileName As String)
        Dim Connection = GetConnection()
        Dim Command = New SQLiteCommand("DELETE FROM Data WHERE Name = @Name;", Connection)
        Command.Parameters.AddWithValue("@Name", FileName)
        Command.ExecuteNonQuery()
        Connection.Close()
    End Sub

    Public Overrides Sub RenameAndOverwrite(ByVal fileName As String, ByVal newName As String)
        Dim Connection = GetConnection()
        Dim Command = New SQLiteCommand("UPDATE Data SET Name = @NewName WHERE Name = @OldName;", Connection)
        Command.Parameters.AddWithValue("@OldName", fileName)
        Command.Parameters.AddWithValue("@NewName", newName)
        Command.ExecuteNonQuery()
        Connection.Close()
    End Sub

    Public Overrides Sub DeleteFileByKey(ByVal Key As String)
        ' Keys missing from m_list are ignored; the row deleted is the one named by the value
        ' stored under the key.
        If Me.m_list.ContainsKey(Key) Then
            Dim Connection = GetConnection()
            Dim Command = New SQLiteCommand("DELETE FROM Data WHERE Name = @Name;", Connection)
            Command.Parameters.AddWithValue("@Name", Me.m_list(Key))
            Command.ExecuteNonQuery()
            Connection.Close()
        End If
    End Sub
    Private Function GetConnection() As SQLiteConnection
        ' Opens the database file named by m_Directory; the path is wrapped in quotes inside the
        ' connection string.
        Dim Connection = New SQLiteConnection("data source=""" & m_Directory & """")
        Connection.Open()
        Return Connection
    End Function

    Private Function GetEntry(Connection As SQLiteConnection, FileName As String) As Stream
        Dim Command = New SQLiteCommand("SELECT File FROM Data WHERE Name = @Name", Connection)
        Command.Parameters.AddWithValue("@Name", FileName)
        ' ExecuteScalar yields the File column of the first matching row, and Nothing when no row
        ' matches, so Data is then Nothing.
        Dim Data = CType(Command.ExecuteScalar, Byte())
        If Data IsNot Nothing Then
            Return New MemoryStream(Data)
        Else
            Return Nothing
        End If
    End Function
    Private Overloads Sub Save(Connection As SQLiteConnection, FileName As String, Data As Byte())
        ' This upsert needs Name to be unique. A new name inserts a row, and an existing name only
        ' has its File blob replaced.
        Dim Command = New SQLiteCommand("INSERT INTO Data (Name, File) VALUES (@Name, @FileData) ON CONFLICT(Name) DO UPDATE SET File = @FileData WHERE Name = @Name;", Connection)
        Command.Parameters.AddWithValue("@Name", FileName)
        Command.Parameters.AddWithValue("@FileData", Data)
        Command.ExecuteNonQuery()
    End Sub

End Class
Public Class SQLiteFileGroupEnumerator
    Inherits FileGroupEnumerator

    Public Sub New(Directory As String)
        MyBase.New(Directory)
    End Sub


    Protected Overrides Function FileSource() As System.Collections.Generic.IEnumerable(Of String)
        Dim Connection = New SQLiteConnection("data source=""" & m_Directory & """")
        Connection.Open()
        ' SQLite LIKE has no default escape character, so '%\%' matches names containing a
        ' backslash, and NOT keeps only names without one.
        Dim Command = New SQLiteCommand("SELECT Name FROM Data WHERE NOT Name LIKE '%\%';", Connection)
        Dim Reader As SQLiteDataReader = Command.ExecuteReader

        Dim List As New List(Of String)

        For Each row In Reader
            List.Add(Reader(0))
        Next
        Reader.Close()
        Connection.Close()

        Return List
    End Function
End Class

Public Class PdfFileGroupEnumerator
    Inherits ZipFileGroupEnumerator

    Public Sub New(Directory As String)
        MyBase.New(Directory)
    End Sub

    Protected Overrides Function FileSource() As IEnumerable(Of String)

        ' Nothing here means the PDF has no embedded "Dokumentation", and the group list is then
        ' empty.
        Dim Stream = GetStream(m_Directory)
        If Stream Is Nothing Then
            Return New List(Of String)
        End If
        Dim Zip = New ZipArchive(Stream)


        ' Name and FullName have equal length only for entries without a folder part, so "a.x" is
        ' kept and "sub/a.x" is dropped.
        Dim List = (From x As ZipArchiveEntry In Zip.Entries Where x.Name.Length = x.FullName.Length Select x.Name).ToList

        Zip.Dispose()
        Stream.Close()

        Return List
    End Function


    Public Overloads Shared Function GetStream(ByVal PDFFile As String) As MemoryStream
        Dim reader As New PdfReader(PDFFile)
        Try

            ' Walks the catalog from /Names to /EmbeddedFiles and then to its /Names array,
            ' returning Nothing as soon as a level is absent.
            Dim names As PdfDictionary = PdfReader.GetPdfObject(reader.Catalog.Get(PdfName.NAMES))
            If names Is Nothing Then
                reader.Close()
                Return Nothing
            End If
            Dim embeddedFiles As PdfDictionary = PdfReader.GetPdfObject(names.Get(PdfName.EMBEDDEDFILES))
            If embeddedFiles Is Nothing Then
                reader.Close()
                Return Nothing
            End If
            Dim filespecs As PdfArray = embeddedFiles.GetAsArray(PdfName.NAMES)
            ' The names array alternates a name and its file specification, hence the step of 2
            ' and the lookup at i + 1.
            For i = 0 To filespecs.Size - 1 Step 2
                If filespecs(i).ToString = "Dokumentation" Then
                    Dim filespec As PdfDictionary = filespecs.GetAsDict(i + 1)
                    Dim refs As PdfDictionary = filespec.GetAsDict(PdfName.EF)
                    ' The stream is taken from the first key of the /EF dictionary, and
                    ' GetStreamBytes decodes it into the raw embedded file bytes.
                    Dim prs As PRStream = PdfReader.GetPdfObject(refs.GetAsIndirectObject(refs.Keys.First))


                    Dim data As MemoryStream = New MemoryStream(PdfReader.GetStreamBytes(prs))


                    reader.Close()
                    Return data
                End If
            Next
            reader.Close()
            Return Nothing
        Catch
            reader.Close()
            Throw
        End Try
    End Function

End Class
