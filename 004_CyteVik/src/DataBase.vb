' Holds the SQL text for the program's SQLite database, plus a scalar SQL function GetDate. Each
' Provider method returns a new, unexecuted SQLiteCommand bound to the caller's connection, with
' its parameters added in a fixed order. Callers set those parameters by ordinal, so that order is
' part of each method's contract. Many queries share two conventions: State is tested as a bit set
' against an integer mask, and Path is a 64-bit integer whose quotient by 281474976710656 forms a
' four-digit AOK group. Opening, executing and closing connections is left to the caller.
Imports System.Data.Common
Imports System.Data.SQLite

''' <summary>
''' The attribute registers this class as a zero-argument scalar SQL function, so SQL text can call
''' GetDate(). It returns the current local time as DateTime.ToBinary's 64-bit integer, which
''' DateTime.FromBinary turns back into a date.
''' </summary>
<SQLiteFunction(Name:="GetDate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDate
    Inherits SQLiteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        Return Now.ToBinary
    End Function
End Class

Namespace SQL
Public Class Provider

    '# Updates
    Public Shared Function GetUpdatePath() As String
        Return "http://updates.example/CyteVik/CyteVikSQLite.zip"
    End Function

    Public Shared Function GetRollbackPath() As String
        Return "http://updates.example/CyteVik/PreviousSQLite.zip"
    End Function

    '# Basics
    Public Shared Function GetDBSystem() As String
        Return "SQLite"
    End Function

    ''' <summary>
    ''' Returns an unopened connection built from the SQLiteConnectionString setting. Each DB method
    ''' opens and closes its own connection, so none is shared between calls.
    ''' </summary>
    Public Shared Function GetConnection() As SQLiteConnection
        Dim SQLConn As New SQLiteConnection
        SQLConn.ConnectionString = My.Settings.SQLiteConnectionString
        Return SQLConn
    End Function

    ''' <summary>
    ''' Runs the schema shipped beside the program (SQL\schema.sql) on the database of the
    ''' connection string. SQLite makes a missing file, and the schema adds only missing tables.
    ''' </summary>
    Public Shared Sub ApplySchema(ConnectionString As String)
        Using SQLConn As New SQLiteConnection(ConnectionString)
            SQLConn.Open()
            ' The schema path is resolved against the executing assembly's folder, not the working
            ' directory, so it is found wherever the program is started from.
            Dim Schema As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "SQL", "schema.sql")
            ' The whole file is passed as one command text, and ExecuteNonQuery runs its
            ' statements in order.
            Call New SQLiteCommand(IO.File.ReadAllText(Schema), SQLConn).ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function GetConnection(Source As String) As SQLiteConnection
        ' Builds a connection straight from a file path, with the path quoted in the connection
        ' string. ImportDB uses it to open the source database.
        Return New SQLiteConnection("data source=""" & Source & """")
    End Function

    '# Path
    Public Shared Function GetSplitCommand(SQL As IDbConnection) As SQLiteCommand
        ' Dividing Path by 281474976710656 keeps the whole quotient, which is zero-padded and cut
        ' to its last four characters. Example: Path = 5 × 281474976710656 + 123 gives 5, then
        ' '00005', then AOK '0005'. A quotient of 12345 would become '2345'. Rows with a negative
        ' Path keep their AOK.
        Return New SQLiteCommand("UPDATE Components SET AOK = SUBSTR('0000' || CAST(CAST(([Path]/281474976710656) AS INT) AS TEXT), -4) WHERE ([Path] >= 0)", SQL)
    End Function

    Public Shared Function GetRenameTreePathCommand1(SQL As IDbConnection) As SQLiteCommand
        ' Renames only the row whose Path equals the old path exactly. Descendant paths are
        ' handled by GetRenameTreePathCommand2.
        Dim SQLCmd As New SQLiteCommand("", SQL) With {.CommandText = "UPDATE Circuits SET [Path] = @NewPath WHERE [Path] = @OldPath"}
        SQLCmd.Parameters.Add("@OldPath", DbType.String)
        SQLCmd.Parameters.Add("@NewPath", DbType.String)
        Return SQLCmd
    End Function

    Public Shared Function GetRenameTreePathCommand2(SQL As IDbConnection) As SQLiteCommand
        ' Swaps the @OldPath prefix for @NewPath on every Path that starts with it. Example with
        ' 'A\B\' and 'A\C\': 'A\B\X' becomes 'A\C\' plus SUBSTR from position 5, giving 'A\C\X'.
        ' INSTR = 1 requires the match at the very start, so 'Z\A\B\X' is left alone.
        Dim SQLCmd As New SQLiteCommand("", SQL) With {.CommandText = "UPDATE Circuits SET [Path] = @NewPath || SUBSTR([Path], LENGTH(@OldPath) + 1) WHERE INSTR([Path], @OldPath) = 1"}
        SQLCmd.Parameters.Add("@OldPath", DbType.String)
        SQLCmd.Parameters.Add("@NewPath", DbType.String)
        Return SQLCmd
    End Function

    '# Circuitbrowser
    Public Shared Function GetFillMacroBrowserCommand(SQL As IDbConnection) As SQLiteCommand
        ' DB.FillMacroBrowser reads Name, Path and File by ordinal as columns 1, 2 and 3, so this
        ' column order must stay. Size is the blob's byte length.
        Return New SQLiteCommand("SELECT Id, Name, Path, [File], LENGTH([File]) AS Size FROM Circuits ORDER BY Name", SQL)
    End Function

    '# Listbox
    Public Shared Function GetFillListSelectorCommand(SQL As IDbConnection) As SQLiteCommand
        ' Both filters go through LIKE, so callers supply their own % and _ wildcards.
        Dim SQLCmd As New SQLiteCommand("SELECT Id, Name, Path, [File], LENGTH([File]) AS Size FROM Circuits WHERE Name LIKE @Name AND Path LIKE @Path ORDER BY Name", SQL)
        SQLCmd.Parameters.Add("@Name", DbType.String)
        SQLCmd.Parameters.Add("@Path", DbType.String)
        Return SQLCmd
    End Function

    '# Splitting
    Public Shared Function GetFillSplitListCommand(SQL As IDbConnection) As SQLiteCommand
        ' Returns only the largest Path. DB.FillSplitList divides it by 281474976710656 to get the
        ' highest group number.
        Return New SQLiteCommand("SELECT MAX([Path]) FROM Components", SQL)
    End Function

    '# Terminal generator
    Public Shared Function GetLoadTerminalsCommand(SQL As IDbConnection) As SQLiteCommand
        ' Keeps rows whose State is nonzero and has no bit outside @Filter. With @Filter 6, State
        ' 2 passes (2 AND 6 = 2) but State 3 fails (3 AND 6 = 2). @AOKFilter acts as a prefix, and
        ' GROUP BY yields each AOK/BMKZ pair once.
        Dim SQLCmd As New SQLiteCommand("SELECT [AOK],[BMKZ] FROM Components WHERE (([State]<>0) AND ([State] & @Filter)=[State]) AND (AOK LIKE @AOKFilter || '%') GROUP BY [AOK],[BMKZ] ORDER BY [AOK] ASC, [BMKZ] ASC", SQL)
        SQLCmd.Parameters.Add("@Filter", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        Return SQLCmd
    End Function

    Public Shared Function GetUpdateTerminalsCommand(SQL As IDbConnection) As SQLiteCommand
        ' Pairs each matching row A with every row B whose masked Path equals A's masked Path and
        ' whose State passes @FilterB, then counts A rows per B.Name. Name is cut before its first
        ' 'm', and becomes '1' when there is no partner: '2,5mm' gives '2,5'. The sort turns the
        ' comma into a point, so '2,5' ranks as 2.5, largest first, with the NULL group last. An A
        ' row with several partners is counted once per partner.
        Dim SQLCmd As New SQLiteCommand("SELECT COUNT(A.Id) AS Stk, IIF(B.Name IS NULL,'1',IIF(INSTR(B.Name, 'm')>0,SUBSTR(B.Name,1,INSTR(B.Name, 'm')-1),B.Name)) AS Name FROM Components A LEFT JOIN Components B ON ((A.[Path] & 9223372032559874047)=(B.[Path] & 9223372032559874047) AND ((B.[State]<>0) AND (B.[State] & @FilterB)=B.[State])) WHERE ((A.[State]<>0) AND (A.[State] & @FilterA)=A.[State]) AND (A.AOK LIKE @AOKFilter || '%') AND (A.[BMKZ] LIKE @BMKZFilter) GROUP BY B.Name ORDER BY CAST(REPLACE(IIF(INSTR(B.Name, 'm')>0,SUBSTR(B.Name,1,INSTR(B.Name, 'm')-1),B.Name),',','.') AS REAL) DESC", SQL)
        SQLCmd.Parameters.Add("@FilterA", DbType.Int32)
        SQLCmd.Parameters.Add("@FilterB", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        SQLCmd.Parameters.Add("@BMKZFilter", DbType.String)
        Return SQLCmd
    End Function

    Public Shared Function GetCreateTerminalsCommand(SQL As IDbConnection) As SQLiteCommand
        ' Uses the same join, filters and grouping as GetUpdateTerminalsCommand, and adds one
        ' Article per group: MAX picks the largest, and a missing partner gives an empty string.
        Dim SQLCmd As New SQLiteCommand("SELECT COUNT(A.Id) AS Stk, IIF(B.Name IS NULL,'1',IIF(INSTR(B.Name, 'm')>0,SUBSTR(B.Name,1,INSTR(B.Name, 'm')-1),B.Name)) AS Name, MAX(IIF(B.Article IS NULL,'',B.Article)) AS Article FROM Components A LEFT JOIN Components B ON ((A.[Path] & 9223372032559874047)=(B.[Path] & 9223372032559874047) AND ((B.[State]<>0) AND (B.[State] & @FilterB)=B.[State])) WHERE ((A.[State]<>0) AND (A.[State] & @FilterA)=A.[State]) AND (A.AOK LIKE @AOKFilter || '%') AND (A.[BMKZ] LIKE @BMKZFilter) GROUP BY B.Name ORDER BY CAST(REPLACE(IIF(INSTR(B.Name, 'm')>0,SUBSTR(B.Name,1,INSTR(B.Name, 'm')-1),B.Name),',','.') AS REAL) DESC", SQL)
        SQLCmd.Parameters.Add("@FilterA", DbType.Int32)
        SQLCmd.Parameters.Add("@FilterB", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        SQLCmd.Parameters.Add("@BMKZFilter", DbType.String)
        Return SQLCmd
    End Function

    Public Shared Sub SetTerminalLengthCommand(SQLCmd As SQLiteCommand)
        ' Replaces the text of a command built by GetUpdateTerminalsCommand but keeps its
        ' parameter values, so it must run after those are set. The result is the number of
        ' distinct BMKZ values among the matching rows; @FilterB is no longer referenced.
        SQLCmd.CommandText = "SELECT COUNT(t1.BMKZ) FROM (SELECT COUNT(BMKZ) AS BMKZ FROM Components WHERE (([State]<>0) AND ([State] & @FilterA)=[State]) AND (AOK LIKE @AOKFilter || '%') AND ([BMKZ] LIKE @BMKZFilter) GROUP BY BMKZ) AS t1"
    End Sub

    Public Shared Function GetGenerateTerminalsCommand(SQL As IDbConnection) As SQLiteCommand
        ' Unlike the grouped queries, yields one row per A/B pair, or per A with NULL partner
        ' columns. Rows are ordered by AOK, BMKZ and Path, so the rows of one terminal stay
        ' together.
        Dim SQLCmd As New SQLiteCommand("SELECT A.BMKZ AS Term, A.Name AS Name, IIF(INSTR(B.Name, 'm')>0,SUBSTR(B.Name,1,INSTR(B.Name, 'm')-1),B.Name) AS [Size], B.[BMKZ] AS Cable, A.[Path] AS Path FROM Components A LEFT JOIN Components B ON ((A.[Path] & 9223372032559874047)=(B.[Path] & 9223372032559874047) AND ((B.[State]<>0) AND (B.[State] & @FilterB)=B.[State])) WHERE ((A.[State]<>0) AND (A.[State] & @FilterA)=A.[State]) AND (A.AOK LIKE @AOKFilter || '%') AND (A.[BMKZ] LIKE @BMKZFilter) ORDER BY A.AOK ASC, A.[BMKZ] ASC, A.[Path] ASC", SQL)
        SQLCmd.Parameters.Add("@FilterA", DbType.Int32)
        SQLCmd.Parameters.Add("@FilterB", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        SQLCmd.Parameters.Add("@BMKZFilter", DbType.String)
        Return SQLCmd
    End Function

    '# Import/Export
    Public Shared Function GetImport1Command(SQL As IDbConnection) As SQLiteCommand
        Dim SQLCmd As New SQLiteCommand("INSERT INTO Circuits ([Name],[Path],[File]) VALUES (@Name,@Path,@File)", SQL)
        SQLCmd.Parameters.Add("@Name", DbType.String)
        SQLCmd.Parameters.Add("@Path", DbType.String)
        SQLCmd.Parameters.Add("@File", DbType.Binary)
        Return SQLCmd
    End Function

    Public Shared Function GetExport1Command(SQL As IDbConnection) As SQLiteCommand
        ' SELECT * takes its column order from the table schema. ImportDB reads columns 1 to 3 as
        ' Name, Path and File and skips column 0.
        Return New SQLiteCommand("SELECT * FROM Circuits", SQL)
    End Function

    Public Shared Function GetImport2Command(SQL As IDbConnection) As SQLiteCommand
        ' Does for Drawings what GetImport1Command does for Circuits. ImportDB feeds it columns 1
        ' to 3 of GetExport2Command's rows.
        Dim SQLCmd As New SQLiteCommand("INSERT INTO Drawings ([Name],[Article],[File]) VALUES (@Name,@Article,@File)", SQL)
        SQLCmd.Parameters.Add("@Name", DbType.String)
        SQLCmd.Parameters.Add("@Article", DbType.String)
        SQLCmd.Parameters.Add("@File", DbType.Binary)
        Return SQLCmd
    End Function

    Public Shared Function GetExport2Command(SQL As IDbConnection) As SQLiteCommand
        Return New SQLiteCommand("SELECT * FROM Drawings", SQL)
    End Function

    Public Shared Function GetMaterialImport1Command(SQL As IDbConnection) As SQLiteCommand
        Return New SQLiteCommand("DELETE FROM Components", SQL)
    End Function

    Public Shared Function GetMaterialImport2Command(SQL As IDbConnection) As SQLiteCommand
        ' Path is bound as Int64 because paths reach multiples of 281474976710656, far beyond the
        ' Int32 range.
        Dim SQLCmd As New SQLiteCommand("INSERT INTO Components ([BMKZ],[AOK],[Name],[Article],[State],[Path]) VALUES (@BMKZ,@AOK,@Name,@Article,@State,@Path)", SQL)
        SQLCmd.Parameters.Add("@BMKZ", DbType.String)
        SQLCmd.Parameters.Add("@AOK", DbType.String)
        SQLCmd.Parameters.Add("@Name", DbType.String)
        SQLCmd.Parameters.Add("@Article", DbType.String)
        SQLCmd.Parameters.Add("@State", DbType.Int32)
        SQLCmd.Parameters.Add("@Path", DbType.Int64)
        Return SQLCmd
    End Function

    '# MaterialImportEx
    Public Shared Function GetMaterialImportEx1Command(SQL As IDbConnection) As SQLiteCommand
        Return New SQLiteCommand("DELETE FROM Components", SQL)
    End Function

    '# Splitting
    Public Shared Function GetSplitWriteCommand(SQL As IDbConnection) As SQLiteCommand
        ' The range is half-open, including @Path1 and excluding @Path2, so ranges built from
        ' consecutive group numbers never overlap.
        Dim SQLCmd As New SQLiteCommand("UPDATE Components SET AOK = @AOK WHERE ([Path] >= @Path1) AND ([Path] < @Path2)", SQL)
        SQLCmd.Parameters.Add("@AOK", DbType.String)
        SQLCmd.Parameters.Add("@Path1", DbType.Int64)
        SQLCmd.Parameters.Add("@Path2", DbType.Int64)
        Return SQLCmd
    End Function

    '# Delete List
    Public Shared Function GetDeleteCommand(SQL As IDbConnection) As SQLiteCommand
        ' Both columns must match exactly; there is no LIKE, so wildcards in the values are not
        ' expanded.
        Dim SQLCmd As New SQLiteCommand("DELETE FROM Components WHERE [BMKZ]=@BMKZ AND [AOK]=@AOK", SQL)
        SQLCmd.Parameters.Add("@BMKZ", DbType.String)
        SQLCmd.Parameters.Add("@AOK", DbType.String)
        Return SQLCmd
    End Function

    '# Inlet List
    Public Shared Function GetInlets1Command(SQL As IDbConnection) As SQLiteCommand
        ' Counts matching components per first three characters of Name, using the same State and
        ' AOK-prefix filters as the terminal queries.
        Dim SQLCmd As New SQLiteCommand("SELECT COUNT(Id) AS Stk, SUBSTR(Name,1,3) AS Name FROM Components WHERE (([State]<>0) AND ([State] & @Filter)=[State]) AND (AOK LIKE @AOKFilter || '%') GROUP BY SUBSTR(Name,1,3) ORDER BY Name DESC", SQL)
        SQLCmd.Parameters.Add("@Filter", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        Return SQLCmd
    End Function

    Public Shared Function GetInlets2Command(SQL As IDbConnection) As SQLiteCommand
        ' Drops components whose BMKZ contains @BMKZFilter anywhere. An empty filter gives the
        ' pattern '%%', which every non-NULL BMKZ matches, so the result is then empty.
        Dim SQLCmd As New SQLiteCommand("SELECT COUNT(Id) AS Stk, SUBSTR(Name,1,3) AS Name FROM Components WHERE (([State]<>0) AND ([State] & @Filter)=[State]) AND (AOK LIKE @AOKFilter || '%') AND (BMKZ NOT LIKE '%' || @BMKZFilter || '%') GROUP BY SUBSTR(Name,1,3) ORDER BY Name DESC", SQL)
        SQLCmd.Parameters.Add("@Filter", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        SQLCmd.Parameters.Add("@BMKZFilter", DbType.String)
        Return SQLCmd
    End Function

    '# Parts List
    Public Shared Function GetParts1Command(SQL As IDbConnection) As SQLiteCommand

        ' Groups components by Name, Article and State and joins Drawings on Name and Article,
        ' taking MAX of File and MIN of Id among the matches. @AOKFilter and @Filter come back as
        ' the columns AOKF and Filt. Rows sort by the two lowest State bits descending, then by
        ' BMKZ, then by first Id.
        Dim SQLCmd As New SQLiteCommand("SELECT COUNT([Components].Id) AS Stk ,[Components].Name ,[Components].Article ,MAX([Drawings].[File]) AS [File], MIN([Drawings].Id) as Id, LENGTH(MAX([Drawings].[File])) AS Size, [Components].[State] AS [State], MIN(RemoveNumbers([Components].BMKZ)) AS BMKZ, @AOKFilter AS AOKF, @Filter AS Filt FROM ([Components] LEFT JOIN [Drawings] ON [Components].Name=[Drawings].Name AND [Components].Article=[Drawings].Article) WHERE (([State] <> 0) AND ([State] & @Filter) = [State]) AND ([Components].AOK LIKE @AOKFilter || '%') GROUP BY [Components].Name, [Components].Article, [Components].[State] ORDER BY ([State] & 3) DESC, BMKZ ASC, MIN([Components].Id) ASC", SQL)
        SQLCmd.Parameters.Add("@Filter", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        Return SQLCmd
    End Function

    '# Connection List
    Public Shared Function GetParts2Command(SQL As IDbConnection) As SQLiteCommand
        ' For one part, given by exact Name and Article, returns one row per BMKZ/AOK pair with
        ' its count and its lowest Path.
        Dim SQLCmd As New SQLiteCommand("SELECT COUNT(Id) AS Stk, BMKZ, AOK, MIN([Path]) AS [Path] FROM Components WHERE (Name = @Name) AND (Article = @Article) AND (([State] <> 0) AND ([State] & @Filter) = [State]) AND (AOK LIKE @AOKFilter || '%') GROUP BY BMKZ, AOK", SQL)
        SQLCmd.Parameters.Add("@Name", DbType.String)
        SQLCmd.Parameters.Add("@Article", DbType.String)
        SQLCmd.Parameters.Add("@Filter", DbType.Int32)
        SQLCmd.Parameters.Add("@AOKFilter", DbType.String)
        Return SQLCmd
    End Function

    '# Updates
    Public Shared Sub UpdateSQLDB()

    End Sub

End Class
End Namespace
