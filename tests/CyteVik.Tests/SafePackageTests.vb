' Tests SafePackage: files added as parts are listed by URI and come back byte for byte after the
' package is reopened. Verify returns CertificateRequired when no certificate sits beside the
' assembly. Each test writes into its own temp folder.
Imports System.IO
Imports System.IO.Packaging
Imports CyteVikUpdater
Imports Xunit

Public Class SafePackageTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh folder with a unique
    ''' name.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "safepkg_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
    End Sub

    <Fact>
    Public Sub AddedFilesAreListedAndExtractedByteForByte()
        ' Ten thousand bytes cycling from 0 to 250, so a truncated or shifted extract would not
        ' match.
        Dim data = Enumerable.Range(0, 10000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim source = Path.Combine(m_Dir, "data.bin")
        File.WriteAllBytes(source, data)
        Dim zip = Path.Combine(m_Dir, "p.zip")

        Dim pkg = SafePackage.Open(zip)
        pkg.Add(source, "/bin/data.bin")
        ' Without a part name the file goes in under "/" plus its file name, as the sorted list
        ' below shows.
        pkg.Add(source)
        pkg.Close()

        pkg = SafePackage.Open(zip)
        ' Sorted so that the check does not depend on the order in which parts are returned.
        Dim names = pkg.GetParts().Select(Function(p) p.Uri.ToString()).OrderBy(Function(s) s).ToList()
        Assert.Equal({"/bin/data.bin", "/data.bin"}, names)
        Dim target = Path.Combine(m_Dir, "out.bin")
        pkg.Extract("/bin/data.bin", target)
        pkg.Close()
        Assert.Equal(data, File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub VerifyWithoutCertificateBesideTheProgramAsksForIt()
        Dim cer = Path.Combine(Path.GetDirectoryName(GetType(SafePackage).Assembly.Location), "CyteVik.cer")
        Assert.False(File.Exists(cer))
        ' A package that was never written, since only the missing certificate matters here.
        Dim pkg = SafePackage.Open(Path.Combine(m_Dir, "v.zip"))
        Assert.Equal(VerifyResult.CertificateRequired, pkg.Verify())
        pkg.Close()
    End Sub
End Class
