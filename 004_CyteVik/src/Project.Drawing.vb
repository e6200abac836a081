Imports System.Data.SQLite
Imports Teldatra.CadLib

''' <summary>
''' The project's drawing pages as a source for the editors and its parts in the material
''' database.
''' </summary>
Partial Public Class Project

    Private m_DrawingSource As FileSystemSource(Of IPLCDatabase)

    ''' <summary>
    ''' The drawing folder, or the drawing PDF, as page source; made again when Refresh has moved it.
    ''' </summary>
    Public ReadOnly Property DrawingSource As FileSystemSource(Of IPLCDatabase)
        Get
            If m_DrawingSource Is Nothing OrElse m_DrawingSource.Directory <> DrawingPath Then
                If DrawingPath.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then m_DrawingSource = New PdfFileSource(DrawingPath) Else m_DrawingSource = New ProjectFileSource(DrawingPath)
            End If
            Return m_DrawingSource
        End Get
    End Property

    ''' <summary>
    ''' Replaces the Components of the material database with this project's row and the parts of
    ''' its drawing, in one transaction. False when the drawing cannot be read or the database not
    ''' written; the old list then stays.
    ''' </summary>
    Public Function ImportMaterialEx() As Boolean
        Dim Conn As SQLiteConnection = Nothing
        Try
            Dim Parts As List(Of MaterialDataRow) = CadAutomatics.GetComponentsFromDrawing(Me, Config.CadDefaultFile)
            Conn = SQL.Provider.GetConnection
            Conn.Open()
            Dim Transaction As SQLiteTransaction = Conn.BeginTransaction
            Dim Cmd As SQLiteCommand = SQL.Provider.GetMaterialImportEx1Command(Conn) : Cmd.Transaction = Transaction
            Cmd.ExecuteNonQuery()
            Cmd = SQL.Provider.GetMaterialImport2Command(Conn) : Cmd.Transaction = Transaction
            ' The project row (Path -1) that ProjectTableAdapter reads for frmDB's title; State 0 keeps it out of the lists.
            Cmd.Parameters(0).Value = "" : Cmd.Parameters(1).Value = "" : Cmd.Parameters(2).Value = Name
            Cmd.Parameters(3).Value = "" : Cmd.Parameters(4).Value = 0 : Cmd.Parameters(5).Value = -1
            Cmd.ExecuteNonQuery()
            For Each Part As MaterialDataRow In Parts
                ' BMKZ is the part's Id and AOK its AK and OK joined, as DB.DeleteComponents reads them.
                Cmd.Parameters(0).Value = Part.Id.Id
                Cmd.Parameters(1).Value = Part.Id.AK & Part.Id.OK
                Cmd.Parameters(2).Value = Part.Name
                Cmd.Parameters(3).Value = Part.Article
                Cmd.Parameters(4).Value = Part.State
                Cmd.Parameters(5).Value = Part.Path.ToInt64
                Cmd.ExecuteNonQuery()
            Next
            Transaction.Commit()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Conn IsNot Nothing Then Conn.Close()
        End Try
    End Function

End Class
