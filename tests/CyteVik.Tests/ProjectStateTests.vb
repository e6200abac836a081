Imports Xunit

''' <summary>
''' The ERP state of a project, as the main window's project list shows it through
''' KplusStateToImageConverter (a WPF converter, so the test calls the state lookup it runs).
''' </summary>
Public Class ProjectStateTests
    <Fact>
    Public Sub WithoutTheERPDatabaseTheStateIsMinusOne()
        Assert.Equal(-1, CyteVik.Kplus.GetProjectState(12345))
    End Sub
End Class
