''' <summary>
''' A worker whose hours are booked on projects, one per subkey of &lt;RegKey&gt;\Workers
''' (Config.GetWorkerObjects, frmConfig).
''' </summary>
Public Class Worker

    ''' <summary>
    ''' Stored as the DWORD "Type". The two kinds of work the project workbook books (Arbeit
    ''' Verdrahtung, Arbeit Schlosserei).
    ''' </summary>
    Public Enum Department
        Verdrahtung = 0
        Schlosserei = 1
    End Enum

    Public Property Name As String
    Public Property ID As Integer
    ''' <summary>
    ''' Hourly cost.
    ''' </summary>
    Public Property Cost As Integer
    Public Property Abteilung As Department
End Class
