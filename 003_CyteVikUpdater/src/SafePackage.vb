' Wraps a System.IO.Packaging package so files can be stored as compressed octet-stream parts,
' signed with a certificate from the current user's personal store, checked against a certificate
' file beside the running assembly, and extracted back to disk. Instances come only from the
' shared Open overloads, since the constructor is private. Work on a package runs Open, then Add,
' Extract, Sign or Verify, then Close, which flushes pending writes. All byte copying goes through
' CopyStream.
Imports System.IO
Imports System.IO.Packaging
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Provides Methods for safely adding and grabbing from zip files
''' </summary>
Public Class SafePackage
    Private m_Package As Package

    Private Sub New()

    End Sub

    Public Shared Function Open(Path As String) As SafePackage
        Dim Results As New SafePackage
        ' OpenOrCreate starts a new empty package when the path does not exist instead of failing.
        Results.m_Package = Package.Open(Path, FileMode.OpenOrCreate)

        Return Results
    End Function

    Public Shared Function Open(Stream As Stream) As SafePackage
        Dim Results As New SafePackage
        Results.m_Package = Package.Open(Stream)

        Return Results
    End Function

    Public Shared Function Open(Path As String, PackageMode As FileMode) As SafePackage
        Dim Results As New SafePackage
        Results.m_Package = Package.Open(Path, PackageMode)

        Return Results
    End Function

    Public Function Add(Path As String) As PackagePart
        ' Stores the file at the package root under its own name, so "C:\tmp\app.exe" becomes part
        ' "/app.exe".
        Return Add(Path, IO.Path.GetFileName(Path))
    End Function

    Public Function Add(Path As String, Target As String) As PackagePart
        Dim Part As PackagePart
        Dim FS As FileStream
        Dim PS As Stream

        ' CreatePartUri needs a relative URI; the octet content type set here is what GetParts
        ' filters on, which keeps parts with any other content type out of that listing.
        Part = m_Package.CreatePart(PackUriHelper.CreatePartUri(New Uri(Target, UriKind.Relative)), System.Net.Mime.MediaTypeNames.Application.Octet, CompressionOption.Maximum)
        FS = File.Open(Path, FileMode.Open)
        PS = Part.GetStream()
        CopyStream(FS, PS)
        PS.Flush()
        PS.Close()
        FS.Close()

        Return Part
    End Function

    Public Sub Sign()
        Dim SigMan As PackageDigitalSignatureManager
        Dim UriList As List(Of Uri)
        Dim Store As X509Store
        Dim Cert As X509Certificate2

        SigMan = New PackageDigitalSignatureManager(m_Package)

        'Grab the cert
        Store = New X509Store(StoreName.My)
        Store.Open(OpenFlags.ReadOnly)
        Try
            ' With validOnly True, Find returns only certificates that pass validation; indexing
            ' the first result throws when none match.
            Cert = Store.Certificates.Find(X509FindType.FindByIssuerName, "Example Signer", True)(0)
        Finally
            Store.Close()
        End Try

        'set the sig manager to embed the certs in the signature piece
        SigMan.CertificateOption = CertificateEmbeddingOption.InSignaturePart

        'Add everything to the sign list
        UriList = New List(Of Uri)
        For Each pp In m_Package.GetParts()
            UriList.Add(pp.Uri)
        Next
        ' Besides every current part, the signature origin, its relationships part and the package
        ' root relationships part are listed so these structural pieces are covered by the
        ' signature too.
        UriList.Add(PackUriHelper.GetRelationshipPartUri(SigMan.SignatureOrigin))
        UriList.Add(SigMan.SignatureOrigin)
        UriList.Add(PackUriHelper.GetRelationshipPartUri(New System.Uri("/", System.UriKind.RelativeOrAbsolute)))

        SigMan.Sign(UriList, Cert)

    End Sub

    Public Function Verify() As VerifyResult
        Dim SigMan As PackageDigitalSignatureManager
        Dim Cert As X509Certificate
        Dim CertFile As String

        'load our public certificate
        CertFile = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "CyteVik.cer")
        ' A missing certificate file is reported as its own result instead of letting
        ' CreateFromCertFile throw.
        If Not File.Exists(CertFile) Then Return VerifyResult.CertificateRequired
        Cert = X509Certificate.CreateFromCertFile(CertFile)

        SigMan = New PackageDigitalSignatureManager(m_Package)

        'make sure it has a sig
        If Not SigMan.IsSigned Then Return VerifyResult.InvalidSignature

        'verify it
        If SigMan.Signatures(0).Verify(Cert) <> VerifyResult.Success Then Return VerifyResult.InvalidSignature

        'now verify all the parts
        Dim LogClasses = SigMan.Signatures(0).SignedParts
        ' Every part outside the xml-signature path must appear among the first signature's signed
        ' parts; a single unlisted part, such as a file added after signing, yields NotSigned.
        For Each Part In m_Package.GetParts()
            Dim PackageUri = Part.Uri
            'if the package uri isn't a sig, then make sure we find it in the logclasses
            If Not PackageUri.ToString().StartsWith("/package/services/digital-signature/xml-signature/") Then
                If Not LogClasses.Contains(PackageUri) Then Return VerifyResult.NotSigned
            End If
        Next

        'return the success
        Return VerifyResult.Success
    End Function

    Public Function GetPart(File As String) As PackagePart
        Return m_Package.GetPart(PackUriHelper.CreatePartUri(New Uri(File, UriKind.Relative)))
    End Function

    Public Function GetParts() As IEnumerable(Of PackagePart)
        Dim AllParts As PackagePartCollection
        AllParts = m_Package.GetParts()

        ' Only parts stored with the octet-stream type, as Add creates them, are returned.
        Return AllParts.Where(Function(x) x.ContentType = Net.Mime.MediaTypeNames.Application.Octet)
    End Function

    Public Sub Extract(File As String, ExtractPath As String)
        Dim part As PackagePart
        Dim FS As FileStream
        Dim PS As Stream

        part = GetPart(File)
        PS = part.GetStream()
        Try
            FS = IO.File.Open(ExtractPath, FileMode.Create)
            Try
                CopyStream(PS, FS)

                FS.Flush()
            Finally
                FS.Close()
            End Try
        Finally
            PS.Close()
        End Try
    End Sub

    Public Sub Close()
        ' Flush commits parts and signatures written since opening before Close releases the
        ' underlying file or stream.
        m_Package.Flush()
        m_Package.Close()
    End Sub

    Private Sub CopyStream(source As Stream, target As Stream)
        Const bufSize As Integer = 4096
        Dim buf As Byte() = New Byte(bufSize - 1) {}
        Dim bytesRead As Integer = 0
        ' Reads in 4 KB chunks until Read returns zero, writing only the bytes actually read,
        ' since the last chunk is usually partial.
        bytesRead = source.Read(buf, 0, bufSize)
        While bytesRead > 0
            target.Write(buf, 0, bytesRead)
            bytesRead = source.Read(buf, 0, bufSize)
        End While
    End Sub
End Class
