' Tests the PLC data point store of a project folder across closing and reopening. A point saved
' as connected, with ISTDA set and a sheet in BLATT, drops out of GetFreeDataPoints in a later
' session, and DeletePLCDatabase leaves a store that lists no points.
Imports System.IO
Imports CyteVik
Imports Xunit

Public Class PLCDatabaseTests
    <Fact>
    Public Sub ConnectedDataPointsLeaveTheFreeListAlsoAfterReopening()
        Dim Folder = Path.Combine(Path.GetTempPath(), "cytevik_plc_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim Source As New ProjectFileSource(Folder)
        Dim DB = Source.GetPLCDatabase
        DB.UpdateDataPoints(New List(Of PLCDataPoint) From {
            New PLCDataPoint With {.BEZUG = "=A1-K1", .PNAME = "E1.0", .KOMTEXT = "Start"},
            New PLCDataPoint With {.BEZUG = "=A1-K1", .PNAME = "E1.1", .KOMTEXT = "Stop"}})
        ' Closing ends each session, so the next GetPLCDatabase reads what this one wrote.
        DB.Close()

        DB = Source.GetPLCDatabase
        Dim Connected = DB.GetFreeDataPoints.First(Function(x) x.PNAME = "E1.0")
        Connected.ISTDA = True : Connected.BLATT = "3"
        DB.UpdateDataPoints(New List(Of PLCDataPoint) From {Connected})
        DB.Close()

        ' Of the two points, only the unconnected E1.1 is still free.
        Assert.Equal({"E1.1"}, Source.GetPLCDatabase.GetFreeDataPoints.Select(Function(x) x.PNAME))
        Assert.True(Source.DeletePLCDatabase())
        Assert.Empty(Source.GetPLCDatabase.GetFreeDataPoints)
    End Sub
End Class
