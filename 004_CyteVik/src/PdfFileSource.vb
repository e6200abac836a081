' Presents a zip package, read as an in-memory stream from PdfFileGroupEnumerator.GetStream for
' this source's directory, as a read-only page source without a database. Open keeps one archive
' in update mode in m_Archive, and Close releases it. While it is held, Load, GetStream and
' FileExists use it; otherwise Load and FileExists build a temporary archive for each call.
Imports System.IO
Imports System.IO.Compression
Imports Teldatra.CadLib

Public Class PdfFileSource
    Inherits ZipFileSource(Of IPLCDatabase)

    Public Sub New(ByVal ZipFile As String)
        MyBase.New(ZipFile)
        Me.IsReadOnly = True
        Me.HasDataBase = False
    End Sub

    Public Overrides Function GetPageEnumerator(ByVal FileGroup As String) As PageEnumerator
        Return New PdfPageEnumerator(m_Directory, FileGroup)
    End Function

    Public Overrides Function GetPageGroupEnumerator() As FileGroupEnumerator
        Return New PdfFileGroupEnumerator(Me.m_Directory)
    End Function

    ''' <summary>
    ''' Archive kept between Open and Close; when it is Nothing, each call reads a fresh copy of the
    ''' stream.
    ''' </summary>
    Private m_Archive As ZipArchive

    Public Overrides Function Load(ByVal FileName As String, Optional ByVal lockFile As Boolean = False) As WSPage
        Dim Page As WSPage = Nothing

        'se è aperto lo zip allora lo prende da lì
        If Not m_Archive Is Nothing Then
            ' FileName is expected to name an existing entry.
            Dim Entry = m_Archive.GetEntry(FileName)

            Dim s = Entry.Open
            Page = WSPage.Open(s, FileName)
            s.Close()
        Else
            Dim zf As MemoryStream = PdfFileGroupEnumerator.GetStream(Me.m_Directory)
            Dim za As New ZipArchive(zf)
            Dim Entry = za.GetEntry(FileName)

            Dim s = Entry.Open
            Page = WSPage.Open(s, FileName)
            s.Close()
            za.Dispose()
            zf.Close()
        End If

        Dim ext = Path.GetExtension(FileName)
        ' The page id comes from the extension alone; for "a.pdf" it is ".pdf".
        Page.Id = New WSDataObject.PageUri(ext)

        Return Page
    End Function

    Public Overrides Function GetStream(FileName As String) As Stream
        'se è aperto lo zip allora lo prende da lì
        If Not m_Archive Is Nothing Then
            Dim Entry = m_Archive.GetEntry(FileName)
            If Entry Is Nothing Then
                ' In update mode a missing name gets a new empty entry, so the caller still
                ' receives a writable stream.
                Return m_Archive.CreateEntry(FileName).Open
            Else
                Return Entry.Open
            End If
        End If
        ' No stream is returned unless Open has been called.
        Return Nothing
    End Function
    Public Overrides Function FileExists(ByVal FileName As String) As Boolean
        'se è aperto lo zip allora lo prende da lì
        If Not m_Archive Is Nothing Then
            Return m_Archive.GetEntry(FileName) IsNot Nothing
        Else
            Dim zf As MemoryStream = PdfFileGroupEnumerator.GetStream(Me.m_Directory)
            Dim za As New ZipArchive(zf)
            Dim retval = za.GetEntry(FileName) IsNot Nothing
            za.Dispose()
            zf.Close()
            Return retval
        End If
    End Function

    Public Overrides Sub Save(ByVal Page As WSPage)

    End Sub

    Public Overrides Sub Save(ByVal Page As WSPage, ByVal FileName As String)

    End Sub

    Public Overrides Sub Delete(ByVal FileName As String)

    End Sub

    Public Overrides Sub Open()
        ' Disposes any archive that is already open, so only one is held.
        Me.Close()
        Dim zf As MemoryStream = PdfFileGroupEnumerator.GetStream(Me.m_Directory)
        ' leaveOpen False means disposing the archive also closes the memory stream.
        m_Archive = New ZipArchive(zf, ZipArchiveMode.Update, False)
    End Sub

    Public Overrides Sub Close()
        If Not m_Archive Is Nothing Then
            m_Archive.Dispose()
        End If
        m_Archive = Nothing
    End Sub

    Public Overrides Sub SaveToZip(FileName As String)
        Dim Target = New IO.FileStream(FileName, FileMode.Create)
        Dim zf As MemoryStream = PdfFileGroupEnumerator.GetStream(Me.m_Directory)

        ' WriteTo copies the whole buffer whatever the stream position, and FileMode.Create
        ' overwrites an existing file.
        zf.WriteTo(Target)

        zf.Close()
        Target.Close()
    End Sub
End Class
