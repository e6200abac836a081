' Binds a license to this machine. WMI supplies the first processor ID and system product UUID,
' and their concatenation is hashed with CRC32 into a signed key. A package named lic.zip beside
' the executable counts only if its Verify result is Success and its lic.xml string equals that
' key; level.xml then gives the LicenseEnum level. StartRequest sets Config.LicenseLevel at once,
' then renews the package from the license server on a background task and sets the level again.
Imports System.Text
Imports System.Security.Cryptography

Public Class Licensing

    ''' <summary>
    ''' Flag-style levels. Full = 65535 sets the low 16 bits, and GetLicenseLevel casts any stored
    ''' integer, so levels outside the named members can occur.
    ''' </summary>
    Enum LicenseEnum
        None = 0
        Param1 = 1
        Param2 = 2 ^ 1
        Param3 = 2 ^ 2
        Param4 = 2 ^ 3
        Param5 = 2 ^ 4
        Param6 = 2 ^ 5
        Param7 = 2 ^ 6
        Param8 = 2 ^ 7
        Param9 = 2 ^ 8
        Param10 = 2 ^ 9
        Param11 = 2 ^ 10
        Param12 = 2 ^ 11
        Param13 = 2 ^ 12
        Param14 = 8128
        Param15 = 13384
        Param16 = 2 ^ 15
        Param17 = 2 ^ 16
        Param18 = 2 ^ 17
        Param19 = 2 ^ 18
        Param20 = 2 ^ 19
        Param21 = 2 ^ 20
        Param22 = 2 ^ 21
        Param23 = 2 ^ 22
        Param24 = 2 ^ 23
        Param25 = 2 ^ 24
        Param26 = 2 ^ 25
        Param27 = 2 ^ 26
        Param28 = 2 ^ 27
        Param29 = 2 ^ 28
        Param30 = 2 ^ 29
        Param31 = 2 ^ 30

        Full = 65535
    End Enum

    ''' <summary>
    ''' Resolved against the executing assembly's directory by every method that reads or writes the
    ''' package.
    ''' </summary>
    Private Const LicFile As String = "lic.zip"
    Private Const LicenseServer As String = "http://www.license-server.example"
    Private Const LicenseRequest As String = "/CyteVik/GetLicense.php"
    Private Const LicenseRegister As String = "/CyteVik/RegisterLicense.php"

    ''' <summary>
    ''' Overlays signed and unsigned views of the same four bytes, so the CRC keeps its bits when
    ''' read as Int32: 4294967295 reads as -1, where CInt would throw an OverflowException.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit)>
    Private Structure UnionInt32
        <Runtime.InteropServices.FieldOffset(0)> Public IntValue As Int32
        <Runtime.InteropServices.FieldOffset(0)> Public UIntValue As UInt32
    End Structure

    ''' <summary>
    ''' Picks the IP-enabled adapter with the lowest connection metric and returns its MAC text, or
    ''' Nothing when no adapter is enabled.
    ''' </summary>
    Public Shared Function GetMacAddress() As String
        Dim nics = New Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled=true").Get().Cast(Of Management.ManagementObject)()
        Dim orderedEnum = nics.OrderBy(Function(o) o("IPConnectionMetric"))
        Return orderedEnum.Select(Function(o) o("MACAddress").ToString()).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Only the first result of each query is used; a query with no results contributes an empty
    ''' string to the fingerprint.
    ''' </summary>
    Public Shared Function GetSystemGUID() As String

        Dim MOS_CPU As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher("Select ProcessorID From Win32_processor")
        Dim MOC_CPU As Management.ManagementObjectCollection = MOS_CPU.Get()
        Dim ProcessorID As String = String.Empty

        For Each MO In MOC_CPU
            ProcessorID = MO("ProcessorID").ToString()
            Exit For
        Next

        Dim MOS_MB As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher("SELECT UUID FROM Win32_ComputerSystemProduct")
        Dim MOC_MB As Management.ManagementObjectCollection = MOS_MB.Get()
        Dim MotherBoardID As String = String.Empty

        For Each MO In MOC_MB
            MotherBoardID = MO("UUID").ToString()
            Exit For
        Next

        Return ProcessorID & MotherBoardID

    End Function

    ''' <summary>
    ''' Uses the same input and CRC as GetHexLicense, returned as a signed number for comparison
    ''' with lic.xml and for the server calls.
    ''' </summary>
    Public Shared Function GetLicenseHash() As Int32
        Dim Value = GetSystemGUID()
        Dim Crc32 As New UnionInt32
        Crc32.UIntValue = Teldatra.CadLib.Crc32.Crc32Algorithm.Compute(Encoding.UTF8.GetBytes(Value))
        Return Crc32.IntValue
    End Function

    Public Shared Function GetHexLicense() As String
        Dim Value = GetSystemGUID()
        Dim Crc32 = Teldatra.CadLib.Crc32.Crc32Algorithm.Compute(Encoding.UTF8.GetBytes(Value))
        ' Eight uppercase hex digits split into pairs: a CRC of 0x1A2B3C becomes 001A2B3C and then
        ' 00:1A:2B:3C.
        Dim Str As String = (Crc32.ToString("X")).PadLeft(8, "0"c)
        Return String.Format("{0}:{1}:{2}:{3}", Str.Substring(0, 2), Str.Substring(2, 2), Str.Substring(4, 2), Str.Substring(6, 2))
    End Function

    ''' <summary>
    ''' Base64 of the 20-byte SHA-1 digest of the fingerprint, always 28 characters.
    ''' </summary>
    Public Shared Function GetLicenseHashSHA1() As String
        Dim Value = GetSystemGUID()
        Dim sha1 As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create
        sha1.Initialize()
        Dim ms As New IO.MemoryStream(Encoding.UTF8.GetBytes(Value))
        Dim Buffer As Byte() = sha1.ComputeHash(ms)
        ms.Close()

        Return System.Convert.ToBase64String(Buffer)

    End Function

    ''' <summary>
    ''' A missing file, a failed check or any exception yields False.
    ''' </summary>
    Public Shared Function TestLicense() As Boolean
        Try
            Dim LicenseFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), LicFile)
            If Not IO.File.Exists(LicenseFile) Then Return False
            Dim Package = SafePackage.Open(LicenseFile)
            Dim Result = TestPackage(Package)
            Package.Close()
            Return Result
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function TestLicense(Stream As IO.Stream) As Boolean
        Try
            Return TestPackage(SafePackage.Open(Stream))
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' lic.xml holds an XML-serialized string that must parse as Int32 and equal this machine's
    ''' GetLicenseHash, so a package made for another machine fails.
    ''' </summary>
    Private Shared Function TestPackage(Package As SafePackage) As Boolean
        If Not Package.Verify = IO.Packaging.VerifyResult.Success Then Return False

        Dim Serializer As New System.Xml.Serialization.XmlSerializer(GetType(String))
        Dim Stream As IO.Stream = Package.GetPart("lic.xml").GetStream
        Dim Obj = Serializer.Deserialize(Stream)
        Stream.Close()
        Dim LicKey As Int32

        If Obj Is Nothing Then Return False
        If Not Int32.TryParse(Obj.ToString, LicKey) Then Return False
        Return LicKey = GetLicenseHash()
    End Function

    ''' <summary>
    ''' Repeats the TestPackage checks inline, then reads level.xml the same way; each failed step
    ''' or exception falls through to None.
    ''' </summary>
    Public Shared Function GetLicenseLevel() As LicenseEnum
        Try

            Dim LicLevel As Integer

            Dim LicenseFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), LicFile)
            If Not IO.File.Exists(LicenseFile) Then Return LicenseEnum.None
            Dim Package = SafePackage.Open(LicenseFile)

            If Package.Verify = IO.Packaging.VerifyResult.Success Then


                Dim Serializer As New System.Xml.Serialization.XmlSerializer(GetType(String))
                Dim Stream As IO.Stream = Package.GetPart("lic.xml").GetStream
                Dim Obj = Serializer.Deserialize(Stream)
                Stream.Close()

                Dim LicKey As Int32

                If Obj IsNot Nothing Then
                    If Int32.TryParse(Obj.ToString, LicKey) Then
                        If LicKey = GetLicenseHash() Then
                            Stream = Package.GetPart("level.xml").GetStream
                            Obj = Serializer.Deserialize(Stream)
                            Stream.Close()

                            If Obj IsNot Nothing Then
                                If Int32.TryParse(Obj.ToString, LicLevel) Then
                                    Package.Close()
                                    Return CType(LicLevel, LicenseEnum)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Package.Close()
        Catch ex As Exception

        End Try

        Return LicenseEnum.None
    End Function

    Public Shared Function DownloadLicenseKey(Key As Integer) As Boolean
        Try

            Dim Root = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)

            Dim WC As Net.WebClient = New Net.WebClient
            ' Sets TLS 1.2 for the whole process, affecting every later ServicePointManager-based
            ' connection, not just this client.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim Data As Byte() = WC.DownloadData(LicenseServer & LicenseRequest & "?Key=" & Key.ToString)
            ' Responses of 1000 bytes or fewer count as no license. Larger ones are verified from
            ' memory before FileMode.Create overwrites the file, so a failing download never
            ' replaces an existing package.
            If Data.Length > 1000 Then
                Dim MemStr As New IO.MemoryStream(Data)
                Dim Result = TestLicense(MemStr)
                MemStr.Close()
                If Result Then
                    Dim stream As IO.FileStream = IO.File.Open(IO.Path.Combine(Root, LicFile), IO.FileMode.Create)
                    stream.Write(Data, 0, Data.Length)
                    stream.Close()
                End If
                Return Result
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function RequestLicenseKey(Key As Integer) As Boolean
        ' A key of 0 is never sent. The call counts as successful only when the response text
        ' exactly matches the server's confirmation message.
        If Key = 0 Then Return False
        Try

            Dim WC As Net.WebClient = New Net.WebClient
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim Data As Byte() = WC.DownloadData(LicenseServer & LicenseRegister & "?User=" & Net.WebUtility.UrlEncode(Environment.UserName) & "&h=" & Key.ToString)
            Return Encoding.ASCII.GetString(Data) = "New record created successfully"

        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' The first GetLicenseLevel runs on the caller's thread, so LicenseLevel is set before this
    ''' returns; the task assigns it again later from a worker thread.
    ''' </summary>
    Public Shared Sub StartRequest()

        Dim Root = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        Dim LicenseFile As String = IO.Path.Combine(Root, LicFile)
        Config.LicenseLevel = GetLicenseLevel()

        Threading.Tasks.Task.Run(
            Sub()
                Try
                    Dim Key = GetLicenseHash()

                    Dim FI = New IO.FileInfo(LicenseFile)
                    If FI.Exists Then
                        ' A package last written 31 days ago is deleted here, and if the download
                        ' below then fails, the level becomes None. Registration only happens when
                        ' no package existed at the start.
                        If Now.Subtract(FI.LastWriteTime).TotalDays > 30 Then
                            FI.Delete()
                        End If
                    Else
                        RequestLicenseKey(Key)
                    End If
                    ' Runs in every case; a verified download rewrites the file and restarts the
                    ' 30-day age check.
                    DownloadLicenseKey(Key)
                    Config.LicenseLevel = GetLicenseLevel()
                Catch ex As Exception
                End Try
            End Sub
            )
    End Sub
End Class
