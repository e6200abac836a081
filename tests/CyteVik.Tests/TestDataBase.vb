Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Points the program's database setting at a new file in the temp folder; the program makes it
''' from its shipped schema when it first reads the setting. Tests that use it share one
''' collection, because the setting is global.
''' </summary>
Public Class TestDataBase
    Public ReadOnly File As String = Path.Combine(Path.GetTempPath(), "cytevik_" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        ' Through reflection: a Friend access makes Mono read the program's assembly attributes, and
        ' the WPF content-file attributes among them cannot load without PresentationCore.
        Dim Settings = GetType(Global.CyteVik.SQL.Provider).Assembly.GetType("CyteVik.My.MySettings").GetProperty("Default").GetValue(Nothing)
        CType(Settings, Configuration.ApplicationSettingsBase)("SQLiteConnectionString") = "data source=" & File
    End Sub

    Public Sub Execute(SQLText As String, ParamArray Values As Object())
        Using Connection = Global.CyteVik.SQL.Provider.GetConnection()
            Connection.Open()
            Dim Command As New SQLiteCommand(SQLText, Connection)
            For i = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(SQLText As String) As Object
        Using Connection = Global.CyteVik.SQL.Provider.GetConnection()
            Connection.Open()
            Return New SQLiteCommand(SQLText, Connection).ExecuteScalar()
        End Using
    End Function

    Public Sub AddComponent(BMKZ As Object, AOK As String, Name As String, Article As String, State As Integer, PathValue As Long)
        Execute("INSERT INTO Components (BMKZ, AOK, Name, Article, State, Path) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", BMKZ, AOK, Name, Article, State, PathValue)
    End Sub
End Class
