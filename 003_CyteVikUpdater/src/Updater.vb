Imports System.IO
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports CyteVikUpdater.CMDParser
Imports System.IO.Packaging
Imports Microsoft.Win32
Imports System.Text
Imports System.Net
Imports System.Windows.Controls
Imports CyteVikUpdater.TextBoxExtension

''' <summary>
''' Performs the update in a fixed order: wait until the main program has exited, apply files from a
''' downloaded signed package or from a removable drive, then restart the program; with the CREATE
''' option it builds such a package instead.
''' </summary>
Class Updater
    ''' <summary>
    ''' Progress and error messages go to this text box through the WriteLine extension.
    ''' </summary>
    Private m_Output As TextBox

    Public Sub New(Output As TextBox)
        Me.m_Output = Output
    End Sub

    Public Sub Update()
        m_Output.WriteLine("CyteVik Updater     -     by TELDATRA Productions")
        m_Output.WriteLine("Version: " & Assembly.GetExecutingAssembly().GetName().Version.ToString())
        m_Output.WriteLine()
        m_Output.WriteLine("Prepare for Update...")
        Dim p As New CMDParser

        ' CREATE is checked before URL, so when both are given only a package is built and nothing
        ' is updated.
        If p.Options.Contains("CREATE") Then
            CreatePackage()
            Return
        End If

        ' A URL attribute that is present but empty falls through to the removable-drive update
        ' below.
        If p.Attributes.Contains("URL") Then
            Dim url As String = p.Attributes("URL")
            If url IsNot Nothing AndAlso url.Length > 0 Then
                If WaitForExit() Then
                    OnlineUpdate(url)
                    Startup()
                Else
                    MsgBox("Update aborted.", MsgBoxStyle.Exclamation, "Error")
                End If
                Return
            End If
        End If

        If WaitForExit() Then
            ' Item targets in the config are resolved under the folder that holds the updater's
            ' own executable.
            Dim Target As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim config = GetConfig()
            If config IsNot Nothing Then
                CopyTo(config, Target)
            Else
                MsgBox("No Files copied.", MsgBoxStyle.Critical, "No Update found")
            End If
            ' The program is restarted even when no config was found and nothing was copied.
            Startup()
        Else
            MsgBox("Update aborted.", MsgBoxStyle.Exclamation, "Error")
        End If
    End Sub

    ''' <summary>
    ''' Reads config.xml next to the updater and adds each item with a Source, taken from a fixed
    ''' source folder under the same relative name; items with an empty Source get no file but stay
    ''' in the config; the config itself is then added and the package signed before closing.
    ''' </summary>
    Private Sub CreatePackage()
        m_Output.WriteLine("Creating Package from Disk...")
        m_Output.WriteLine()

        ' Any existing output archive is removed first, so Open never starts from a previous
        ' build.
        If File.Exists("C:\Users\Mimevan\Desktop\CyteVik.zip") Then File.Delete("C:\Users\Mimevan\Desktop\CyteVik.zip")
        Dim package = SafePackage.Open("C:\Users\Mimevan\Desktop\CyteVik.zip")

        Dim conf = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "config.xml")
        Dim serializer = New XmlSerializer(GetType(List(Of UpdateItem)))
        Dim stream = File.Open(conf, FileMode.Open)
        Dim list = DirectCast(serializer.Deserialize(stream), List(Of UpdateItem))
        stream.Close()

        Dim source = "C:\Users\Mimevan\Documents\Visual Studio 2013\Projects\CyteVik\CyteVik"


        For Each item As UpdateItem In list
            If Not String.IsNullOrEmpty(item.Source) Then
                package.Add(System.IO.Path.Combine(source, item.Source), item.Source)
            End If
        Next

        ' The config is packed as a part so OnlineUpdate can read the item list from "config.xml"
        ' inside the package.
        package.Add(conf, "/config.xml")

        package.Sign()
        package.Close()
        MsgBox("Finished.", vbInformation, "Package created")

    End Sub

    ''' <summary>
    ''' Deletes lic.zip next to the executable and writes lic.xml holding the serialized string "0";
    ''' every failure is swallowed.
    ''' </summary>
    Private Sub LockLicense()
        'lic.zip

        Try
            Dim p = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            If File.Exists(System.IO.Path.Combine(p, "lic.zip")) Then File.Delete(System.IO.Path.Combine(p, "lic.zip"))

            Dim conf = System.IO.Path.Combine(p, "lic.xml")
            Dim fstream = File.Open(conf, FileMode.Create)
            Dim serializer = New XmlSerializer(GetType(String))
            serializer.Serialize(fstream, "0")
            fstream.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Downloads the package to a temp file, verifies its signature, then extracts or deletes each
    ''' listed item under the install folder; any failure before or during verification is only
    ''' written to the output, so no files change and the log and handshake steps are skipped.
    ''' </summary>
    Public Sub OnlineUpdate(Url As String)
        m_Output.WriteLine("Initializing Online-Update...")
        m_Output.WriteLine()
        Dim tempFile = System.IO.Path.GetTempFileName()

        Try
            Dim target = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

            Dim web = New WebClient
            ' Sets the protocol for the whole process, not only this client, before the first
            ' request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            m_Output.WriteLine("Downloading " & url & " ...")
            web.DownloadFile(url, tempFile)

            m_Output.WriteLine("Decompress Package...")
            Dim Package = SafePackage.Open(tempFile)
            Try

                m_Output.WriteLine("Verify Cryptographic Signing...")
                If Package.Verify = VerifyResult.Success Then
                    m_Output.WriteLine("Success!")
                    Dim serializer = New XmlSerializer(GetType(List(Of UpdateItem)))
                    Dim stream = Package.GetPart("config.xml").GetStream
                    Dim list = DirectCast(serializer.Deserialize(stream), List(Of UpdateItem))
                    stream.Close()

                    For Each item As UpdateItem In list
                        Try
                            ' ResolveInside throws for a target outside the install folder; the
                            ' catch below logs it and continues with the next item.
                            Dim realtarget = ResolveInside(target, item.Target)
                            If Not String.IsNullOrEmpty(item.Source) Then
                                m_Output.WriteLine("Copy To: " & item.Target)
                                Package.Extract(item.Source, realtarget)
                            Else
                                m_Output.WriteLine("Delete: " & item.Target)
                                If File.Exists(realtarget) Then File.Delete(realtarget)
                            End If
                        Catch ex As Exception
                            m_Output.WriteLine(ex.Message)
                        End Try
                    Next
                Else
                    ' The Finally closes the package first; the outer catch then writes this
                    ' message.
                    Throw New IOException("Package signature could not be verified.")
                End If
            Finally
                Package.Close()
            End Try

            ' Log.txt is sent only after a verified package has been applied.
            SendLog(System.IO.Path.Combine(target, "Log.txt"))

            ' Handshake errors are ignored so they cannot turn a finished update into a failure;
            ' the response is closed unread because only the request matters.
            Try
                m_Output.WriteLine("Handshake...")
                web.OpenRead("http://www.teldatra.example/CyteVik/Register.php?User=" & WebUtility.UrlEncode(System.Environment.UserName) & "&v=" & WebUtility.UrlEncode(url) & "&upd=" & Assembly.GetExecutingAssembly().GetName().Version.ToString()).Close()
            Catch ex As Exception
            End Try
            m_Output.WriteLine("Success!")
        Catch ex As Exception
            m_Output.WriteLine(ex.Message)
        End Try

        ' Runs after both success and failure; a temp file that cannot be deleted is left behind
        ' without an error.
        If File.Exists(tempFile) Then
            Try
                File.Delete(tempFile)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Polls once per second until no process named CyteVik remains, so it blocks for as long as
    ''' one runs and waits at least one second even when none does; it returns True once the loop
    ''' ends.
    ''' </summary>
    Public Function WaitForExit() As Boolean
        Dim processes As Process()
        Do
            Thread.Sleep(1000)
            processes = Process.GetProcessesByName("CyteVik")
        Loop While processes.Count > 0
        Return True
    End Function

    ''' <summary>
    ''' Overwrites each target; Source is already a full drive path from GetConfig, and a failing
    ''' item is logged by file name and skipped.
    ''' </summary>
    Public Sub CopyTo(list As List(Of UpdateItem), Target As String)
        m_Output.WriteLine("Copy To: " & Target)
        For Each item In list
            Try
                System.IO.File.Copy(item.Source, ResolveInside(Target, item.Target), True)
                m_Output.WriteLine(System.IO.Path.GetFileName(item.Target) + " copied.")
            Catch ex As Exception
                m_Output.WriteLine("File copy Error on: " & System.IO.Path.GetFileName(item.Target))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Turns a relative target into a full path and rejects any result outside baseDir. The
    ''' trailing separator makes the prefix check exact: for baseDir "C:\App", "..\App2\x.dll"
    ''' resolves to "C:\App2\x.dll", which does not start with "C:\App\" and throws. A rooted
    ''' relative value replaces root in Combine and is rejected the same way. The comparison ignores
    ''' case.
    ''' </summary>
    Private Function ResolveInside(baseDir As String, relative As String) As String
        Dim root = System.IO.Path.GetFullPath(baseDir)
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then root &= System.IO.Path.DirectorySeparatorChar
        Dim full = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, relative))
        If Not full.StartsWith(root, System.StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Target outside of installation folder: " & relative)
        End If
        Return full
    End Function

    ''' <summary>
    ''' Loads the item list from bin\config.xml on the removable drive and prefixes each Source with
    ''' the drive root, e.g. "E:\" and "bin\a.dll" give "E:\bin\a.dll". Returns Nothing after the
    ''' failure message when no drive or file is found or any step throws.
    ''' </summary>
    Public Function GetConfig() As List(Of UpdateItem)
        m_Output.WriteLine("Read Configuration...")
        Try
            Dim drive = GetStickDrive()
            If drive IsNot Nothing Then
                Dim conf = System.IO.Path.Combine(drive, "bin\config.xml")
                If File.Exists(conf) Then
                    Dim serializer = New XmlSerializer(GetType(List(Of UpdateItem)))
                    Dim stream = File.Open(conf, FileMode.Open)
                    Dim list = DirectCast(serializer.Deserialize(stream), List(Of UpdateItem))
                    stream.Close()
                    For Each item As UpdateItem In list
                        item.Source = System.IO.Path.Combine(drive, item.Source)
                    Next
                    Return list
                End If
            End If
        Catch ex As Exception

        End Try
        m_Output.WriteLine("Reading Configuration failed")
        Return Nothing
    End Function

    Public Function GetStickDrive() As String
        ' Only ready removable drives are checked, and the first one holding bin\config.xml wins;
        ' Name already ends with a separator, as in "E:\", so plain concatenation gives
        ' "E:\bin\config.xml".
        For Each oDrive As System.IO.DriveInfo In (From x In System.IO.DriveInfo.GetDrives() Where x.DriveType = System.IO.DriveType.Removable AndAlso x.IsReady)
            Dim dirConf As String = oDrive.Name & "bin\config.xml"
            If File.Exists(dirConf) Then Return oDrive.Name
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the executable matching this process's bitness. If an ACE OLEDB name resolves to a
    ''' registered class id in this process's registry view, that executable starts; if a name
    ''' exists but does not resolve, it starts the other bitness instead; with no name at all it
    ''' warns and starts the matching one anyway.
    ''' </summary>
    Private Sub Startup()
        Dim p = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        Dim target As String

        If Is32Bit() Then
            target = System.IO.Path.Combine(p, "CyteVikX86.exe")
        Else
            target = System.IO.Path.Combine(p, "CyteVik.exe")
        End If

        Try
            If TestOLEDB() Then
                DoStart(target)
            Else

                If TestAnyOLEDB() Then
                    If Not Is32Bit() Then
                        target = System.IO.Path.Combine(p, "CyteVikX86.exe")
                    Else
                        target = System.IO.Path.Combine(p, "CyteVik.exe")
                    End If
                    DoStart(target)
                Else
                    ' The German message warns that the ADO database drivers are missing and the
                    ' editor will be limited.
                    MsgBox("Die Ado Datenbanktreiber sind nicht installiert." & vbNewLine & "Der Editor funktioniert ohne diese Komponenten nur eingeschränkt.", MsgBoxStyle.Question, "Installation erforderlich")
                    DoStart(target)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Der Editor konnte nicht gestartet werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the program with "/noupdate" from its own folder and returns without waiting for it.
    ''' </summary>
    Private Sub DoStart(target As String)
        Dim p As New Process
        p.StartInfo.FileName = target
        p.StartInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(target)
        p.StartInfo.Arguments = "/noupdate"
        p.Start()
    End Sub

    ''' <summary>
    ''' IntPtr is 4 bytes in a 32-bit process and 8 in a 64-bit one, so this reflects the process,
    ''' not the operating system.
    ''' </summary>
    Private Function Is32Bit() As Boolean
        Return 4 = IntPtr.Size
    End Function

    ''' <summary>
    ''' Returns at the first ACE OLEDB name that has a CLSID subkey, reporting whether that class id
    ''' key exists; later names are not checked.
    ''' </summary>
    Private Function TestOLEDB() As Boolean
        Using basekey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")
            If basekey IsNot Nothing Then
                Dim value = basekey.GetSubKeyNames()
                For Each item As String In value
                    If item.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Using clsid = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\" & item & "\CLSID")
                            If clsid IsNot Nothing Then
                                Using ident = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & clsid.GetValue(Nothing))
                                    Return ident IsNot Nothing
                                End Using
                            End If
                        End Using
                    End If
                Next
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' True as soon as any subkey name starts with the ACE OLEDB prefix, without checking for a
    ''' class id.
    ''' </summary>
    Private Function TestAnyOLEDB() As Boolean
        Using basekey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")
            If basekey IsNot Nothing Then
                Dim value = basekey.GetSubKeyNames()
                For Each item As String In value
                    If item.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Return True
                    End If
                Next
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Uploads Log.txt and then deletes it. A file of 10,000,000 bytes or more is deleted without
    ''' uploading. If the upload throws, the delete is skipped and the file remains for the next
    ''' run.
    ''' </summary>
    Private Sub SendLog(LogFile As String)
        Try
            If File.Exists(LogFile) Then

                If New FileInfo(LogFile).Length < 10000000 Then
                    Dim web = New WebClient
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim fstream = File.OpenText(LogFile)
                    Dim contents = fstream.ReadToEnd()
                    fstream.Close()

                    ' Keeps the last 48000 characters, then cuts at the first "TimeStamp:" so the
                    ' text starts at an entry; without that marker IndexOf gives -1, Max turns it
                    ' into 0 and the whole tail is kept.
                    If contents.Length > 48000 Then
                        contents = contents.Substring(contents.Length - 48000)
                        contents = contents.Substring(Math.Max(contents.IndexOf("TimeStamp:"), 0))
                    End If

                    m_Output.WriteLine("Send CrashLog...")
                    web.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    ' The body is the raw UTF-8 log text, not form-encoded pairs, despite the
                    ' content type set above.
                    Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(contents)
                    web.UploadData("http://www.teldatra.example/CyteVik/SendLog.php?User=" & WebUtility.UrlEncode(System.Environment.UserName), "POST", data)
                End If

                File.Delete(LogFile)
            End If
        Catch ex As Exception
            m_Output.WriteLine("Error in retrieving CrashLog.")
        End Try
    End Sub

    Private Function CalculateKeyHash() As Integer
        Return 0
    End Function
End Class
