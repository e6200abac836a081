Imports Xunit

''' <summary>
''' The tests that use the program's settings. The settings are read once before the first of them:
''' making the spreadsheet stand-in through CreateObject has Mono look through every type of the
''' program, and a WPF type it cannot load there would otherwise break the settings' first read.
''' </summary>
<CollectionDefinition("DataBase")>
Public Class DataBaseCollection
    Implements ICollectionFixture(Of SettingsFixture)
End Class

Public Class SettingsFixture
    Public Sub New()
        GetType(Global.CyteVik.SQL.Provider).Assembly.GetType("CyteVik.My.MySettings").GetProperty("Default").GetValue(Nothing)
    End Sub
End Class
