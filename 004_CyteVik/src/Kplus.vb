' Reads an order's status from the database over ODBC and returns -1 if no row is found, the value
' is not an integer, or any exception occurs.
Imports System.Data.Odbc

Public Class Kplus
    Public Const ConnectionString As String = "DSN=kplus64;Uid=kplus;Pwd=<password>;"

    Public Shared Function GetProjectState(ByVal Id As Integer) As Integer
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Kplus.ConnectionString
            Conn.Open()
            Dim CmdGetState As New OdbcCommand("SELECT AUF_STATUS FROM D_AUFTRAG WHERE AUF_BELEGNR = ?", Conn)
            ' The key is Id plus 2000000, sent as text, so Id 15 queries AUF_BELEGNR "2000015".
            CmdGetState.Parameters.AddWithValue("@AUF_BELEGNR", (Id + 2000000).ToString)
            Dim Obj As Object = CmdGetState.ExecuteScalar
            Dim Status As Integer
            If Obj IsNot Nothing AndAlso Integer.TryParse(Obj.ToString, Status) Then
                Return Status
            End If
        Catch ex As Exception

        Finally
            ' This runs on both return paths.
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
            Conn.Dispose()
        End Try
        Return -1
    End Function

End Class
