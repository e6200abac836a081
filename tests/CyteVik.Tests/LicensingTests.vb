' Tests of Licensing's start checks by the presence and content of lic.zip in the program's
' folder. One test expects no such file there; the other writes an unsigned package to that place
' with SafePackage and deletes it in Finally. xUnit runs the tests of one class one after another,
' so neither sees the other's file.
Imports System.IO
Imports System.Xml.Serialization
Imports Xunit

''' <summary>
''' The licence read at start (Licensing.StartRequest takes its level from GetLicenseLevel): only a
''' lic.zip beside the program that is signed for this machine gives a level.
''' </summary>
Public Class LicensingTests
    ''' <summary>
    ''' The folder of the assembly that holds Licensing, where the checks look for the licence.
    ''' </summary>
    Private ReadOnly m_LicFile As String = Path.Combine(Path.GetDirectoryName(GetType(Global.CyteVik.Licensing).Assembly.Location), "lic.zip")

    <Fact>
    Public Sub WithoutLicenceFileTheProgramRunsUnlicensed()
        ' The test only holds if no lic.zip is present, so that is asserted first.
        Assert.False(File.Exists(m_LicFile))
        Assert.Equal(Global.CyteVik.Licensing.LicenseEnum.None, Global.CyteVik.Licensing.GetLicenseLevel())
        Assert.False(Global.CyteVik.Licensing.TestLicense())
    End Sub

    <Fact>
    Public Sub UnsignedLicenceFileIsRefused()
        Dim Dir = Path.Combine(Path.GetTempPath(), "lic_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        ' Both entries are plain serialized strings, and the package gets nothing besides these
        ' two.
        Dim Serializer As New XmlSerializer(GetType(String))
        Using Stream = File.Create(Path.Combine(Dir, "lic.xml"))
            Serializer.Serialize(Stream, "12345")
        End Using
        Using Stream = File.Create(Path.Combine(Dir, "level.xml"))
            Serializer.Serialize(Stream, "65535")
        End Using

        Dim Package = Global.CyteVik.SafePackage.Open(m_LicFile)
        Package.Add(Path.Combine(Dir, "lic.xml"), "lic.xml")
        Package.Add(Path.Combine(Dir, "level.xml"), "level.xml")
        Package.Close()
        Try
            ' Neither check accepts the package, so the level stays None.
            Assert.False(Global.CyteVik.Licensing.TestLicense())
            Assert.Equal(Global.CyteVik.Licensing.LicenseEnum.None, Global.CyteVik.Licensing.GetLicenseLevel())
        Finally
            File.Delete(m_LicFile)
            Directory.Delete(Dir, True)
        End Try
    End Sub
End Class
