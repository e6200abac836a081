Imports System.IO
Imports System.Data.SQLite
Imports Teldatra.CadLib

Public Class WSMacro
    Public Name As String
    Public Page As WSPage

    ''' <summary>
    ''' The constructor is private, so instances come only from the three shared factory functions
    ''' below.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a macro built from the first matching row whose column 3 holds a byte array, or
    ''' Nothing when no row qualifies.
    ''' </summary>
    Public Shared Function Create(strName As String, strPath As String) As WSMacro
        Dim cn As SQLite.SQLiteConnection = SQL.Provider.GetConnection
        Try
            cn.Open()
            Dim lcmd As SQLite.SQLiteCommand = SQL.Provider.GetFillListSelectorCommand(cn)
            ' Parameters are set by position, so their order must match the command's parameters:
            ' name first, then path.
            lcmd.Parameters(0).Value = strName
            lcmd.Parameters(1).Value = strPath

            Dim lreader = lcmd.ExecuteReader()

            Dim rv As WSMacro = Nothing

            While lreader.Read
                ' Rows whose column 3 is not a byte array, such as a database null, are skipped.
                If TypeName(lreader.Item(3)) = "Byte()" Then
                    Dim lstream As New IO.MemoryStream(DirectCast(lreader.Item(3), Byte()))

                    rv = New WSMacro
                    rv.Name = lreader.Item(1).ToString()
                    rv.Page = WSPage.Open(lstream)
                    lstream.Close()
                    Exit While
                End If
            End While
            lreader.Close()
            Return rv
        Finally
            ' The Finally block closes the connection even when reading or page parsing throws.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    Public Shared Function CreateFromFile(strFile As String) As WSMacro
        If IO.File.Exists(strFile) Then
            Dim rv As New WSMacro
            ' The name keeps the extension, so "dir\run.wsm" gives "run.wsm".
            rv.Name = Path.GetFileName(strFile)
            rv.Page = WSPage.Open(strFile, False)
            Return rv
        End If

        Return Nothing
    End Function

    Public Shared Function CreateFromPage(Page As WSPage) As WSMacro
        ' A missing page yields Nothing instead of a macro with an empty page.
        If Page IsNot Nothing Then
            Dim rv As New WSMacro
            rv.Name = Page.Name
            rv.Page = Page
            Return rv
        End If

        Return Nothing
    End Function

End Class
