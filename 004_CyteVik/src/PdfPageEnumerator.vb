' Lists and loads pages stored as entries of a zip archive whose stream comes from
' PdfFileGroupEnumerator.GetStream for the directory. FileSource picks the entry names, and
' GetCurrentPage reopens the archive on each call to read the current entry. The save, delete and
' rename overrides do nothing.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports Teldatra.CadLib
Imports System.Text.RegularExpressions
Imports System.IO.Compression
Public Class PdfPageEnumerator
    Inherits ZipPageEnumerator


    Public Sub New(Directory As String, FileGroup As String)
        MyBase.New(Directory, FileGroup)
    End Sub

    Protected Overrides Function FileSource() As IEnumerable(Of String)
        Dim w As New Wildcard(m_FileGroup, RegexOptions.IgnoreCase)
        Dim MS = PdfFileGroupEnumerator.GetStream(m_Directory)
        ' With no stream, the enumeration is empty instead of failing.
        If MS Is Nothing Then Return New List(Of String)
        Dim Zip As New ZipArchive(MS)
        ' Name and FullName differ in length only for entries inside folders. For example,
        ' "a/p1.pdf" gives 6 against 8, so only top-level entries matching the wildcard are kept.
        Dim Files = (From m In Zip.Entries Where (m.Name.Length = m.FullName.Length) AndAlso w.IsMatch(m.Name) Select m.Name).ToList
        Zip.Dispose()
        MS.Close()
        Return Files
    End Function

    Public Overrides Function GetCurrentPage() As WSPage
        If Current Is Nothing Then Return Nothing
        Dim MS = PdfFileGroupEnumerator.GetStream(m_Directory)
        Dim Zip As New ZipArchive(MS)
        Dim Str As Stream = Zip.GetEntry(Current).Open
        Dim Res = WSPage.Open(Str, Current)
        Str.Close()
        Zip.Dispose()
        MS.Close()
        Dim ext As String = IO.Path.GetExtension(Current)
        ' The Id is built from the extension alone, such as ".pdf".
        Res.Id = New WSDataObject.PageUri(ext)
        Return Res

    End Function

    Public Overrides Sub Save(Page As WSPage)
        'Nothing
    End Sub

    Public Overrides Sub Delete(FileName As String)
        'Nothing
    End Sub

    Public Overrides Sub RenameAndOverwrite(fileName As String, newName As String)

    End Sub

    Public Overrides Sub DeleteFileByKey(Key As String)

    End Sub
End Class
