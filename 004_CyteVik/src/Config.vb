' Loads application-wide settings once from the config.xml and colors.xaml content files, then
' serves them and registry-backed values through shared read-only properties. The shared
' constructor sets the application directory first, because the |APP| token in later paths is
' replaced with it, and it writes two composed connection strings into My.Settings. A palette of
' exactly 16 brushes is frozen and copied into WSDataObject.SystemColors, and an inverted
' background brush is handed to WSCViewModel. Registry-backed properties read live on each access
' through GetRegistryKey, which falls back to a default on any failure.
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml
Imports System.Xaml
Imports Teldatra.CadLib
Imports System.IO

''' <summary>
''' Shared settings holder. The shared constructor reads every value once, and the values are
''' read-only afterwards. The exception is LicenseLevel, which is set from outside; Licensed
''' follows it.
''' </summary>
Public Class Config

    Private Shared m_ApplicationPath As String
    Private Shared m_CadClipboard As String
    Private Shared m_RegKey As String
    Private Shared m_ConnString As String
    Private Shared m_MatDB As String
    Private Shared m_CadLibPath As String
    Private Shared m_WorkDB As String
    ''' <summary>
    ''' Never below 3 once config.xml has been read past maxListSize; it stays 0 if loading fails
    ''' before that point.
    ''' </summary>
    Private Shared m_MaxListSize As Integer
    Private Shared m_CadDefaultFile As String
    Private Shared m_CadDefaultCabinetFile As String
    Private Shared m_Executable As String
    Private Shared m_ProcessName As String

    ''' <summary>
    ''' Starts at None until Licensing.StartRequest assigns it, first on the calling thread and
    ''' later from a background task.
    ''' </summary>
    Public Shared Property LicenseLevel As Licensing.LicenseEnum

    ''' <summary>
    ''' Runs once before the first use of any shared member. Each Try block swallows its own
    ''' failures, so a missing or malformed file leaves later fields at Nothing or 0, while fields
    ''' assigned before the failure keep their values.
    ''' </summary>
    shared Sub New()

        m_ApplicationPath = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location )

        Dim XmlConfig As New XmlDocument
        Try
            Using ResourceStream As System.IO.Stream = Application.GetContentStream(New Uri("/config.xml", UriKind.Relative)).Stream
                XmlConfig.Load(ResourceStream)

                ' Each chained indexer returns Nothing for a missing element, so a missing section
                ' throws here and ends the whole block; a missing attribute only yields an empty
                ' string.
                m_ConnString = XmlConfig("configuration")("data").GetAttribute("connection")
                m_RegKey = XmlConfig("configuration")("registry").GetAttribute("path")

                ' The connection attribute acts as a common prefix: each database attribute is
                ' appended to it after its |APP| token is replaced.
                My.Settings("PrjverwConnectionString") = m_ConnString & Replace( XmlConfig("configuration")("wscad").GetAttribute("drawingDB"))
                My.Settings("Wscad44ConnectionString") = m_ConnString & Replace(XmlConfig("configuration")("wscad").GetAttribute("articleDB"))

                m_MatDB = XmlConfig("configuration")("wscad").GetAttribute("matDB")
                m_CadLibPath = Replace( XmlConfig("configuration")("wscad").GetAttribute("libPath"))

                ' Only the local directory gets |APP| replaced; the clipboard file name is
                ' combined beneath it as given.
                m_CadClipboard = System.IO.Path.Combine(Replace( XmlConfig("configuration")("wscad").GetAttribute("localdirectory")), XmlConfig("configuration")("wscad").GetAttribute("clipboard"))
                m_Executable = XmlConfig("configuration")("wscad").GetAttribute("executable")
                m_ProcessName = XmlConfig("configuration")("wscad").GetAttribute("process")

                m_CadDefaultFile= XmlConfig("configuration")("wscad").GetAttribute("default")
                m_CadDefaultCabinetFile = XmlConfig("configuration")("wscad").GetAttribute("defaultCabinet")

                m_WorkDB = XmlConfig("configuration")("project").GetAttribute("workDB")
                ' CInt throws for an empty or non-numeric attribute, which skips the clamp below
                ' and leaves the value at 0.
                m_MaxListSize = CInt(XmlConfig("configuration")("project").GetAttribute("maxListSize"))

                ' Clamps to a floor of 3: an attribute of 1 becomes 3, while 10 is kept.
                If m_MaxListSize < 3 Then
                    m_MaxListSize = 3
                End If
            End Using
        Catch ex As Exception

        End Try

        Try

            Dim ResourceStream As System.IO.Stream = Application.GetContentStream(New Uri("/colors.xaml", UriKind.Relative)).Stream
            ' The XAML root must be a brush array; any other root makes DirectCast throw, and the
            ' palette is left untouched.
            Dim Colors As Brush() = DirectCast(XamlServices.Load(ResourceStream), Brush())
            ResourceStream.Close()

            ' Other counts are ignored because LoadColors indexes entries 0 to 15.
            If Colors.Length = 16 Then
                LoadColors(Colors)
            End If

        Catch ex As Exception

        End Try
        
    End Sub

    ''' <summary>
    ''' With fewer than 16 brushes the loop throws midway. A non-solid background entry makes the
    ''' cast below throw after all 16 are copied. Frozen brushes can no longer change and can be
    ''' shared across threads.
    ''' </summary>
    Public Shared Sub LoadColors( Colors As Brush())
        For n = 0 To 15
            Colors(n).Freeze()
            WSDataObject.SystemColors(n) = Colors(n)
        Next

        ' RGB complement of the background entry, always fully opaque whatever its alpha. For example, (30, 60,
        ' 200) gives (225, 195, 55).
        Dim InvBG As Color = DirectCast(WSDataObject.SystemColors(WSDataObject.ColorType.Background), SolidColorBrush).Color
        Dim InvertedBrush As New SolidColorBrush(Color.FromArgb(255, 255 - InvBG.R, 255 - InvBG.G, 255 - InvBG.B))
        InvertedBrush.Freeze()

        WSCViewModel.InvertedBackgroundBrush = InvertedBrush

    End Sub


    ''' <summary>
    ''' Returns the first provider ProgID under HKLM\SOFTWARE\Classes with the expected name prefix
    ''' whose CLSID value points to an existing class key, or an empty string when none qualifies.
    ''' With several versions installed, registry enumeration order decides which one wins.
    ''' </summary>
    Public Shared Function GetOLEDBProvider() As String

        Dim RS As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes")

        If RS IsNot Nothing Then
            Using RS
                For Each Name In RS.GetSubKeyNames
                    If Name.StartsWith("Microsoft.ACE.OLEDB.") Then
                        Using ProgKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\" & Name & "\CLSID")
                            If ProgKey IsNot Nothing Then
                                ' The CLSID subkey's default value, read with a Nothing name,
                                ' holds the class ID that must be registered for the ProgID to
                                ' count.
                                Using ClsidKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\" & ProgKey.GetValue(Nothing))
                                    If ClsidKey IsNot Nothing Then
                                        Return Name
                                    End If
                                End Using
                            End If
                        End Using
                    End If
                Next
            End Using
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Follows LicenseLevel, which Licensing.StartRequest sets: licensed at any level but None.
    ''' </summary>
    Public Shared ReadOnly Property Licensed As Boolean
        Get
            Return LicenseLevel <> Licensing.LicenseEnum.None
        End Get
    End Property

    ''' <summary>
    ''' IsSQLite returns True in every case, so this is True whatever the license level.
    ''' </summary>
    Public Shared ReadOnly Property IsLicensedOrSQLite As Boolean
        Get
            Return Licensed OrElse IsSQLite
        End Get
    End Property

    Public Shared ReadOnly Property IsSQLite As Boolean
        Get
            Return True
        End Get
    End Property
 
    Public Shared ReadOnly Property ApplicationPath As String
        Get
            Return m_ApplicationPath
        End Get
    End Property
 
    Public Shared ReadOnly Property CadClipboard As String
        Get
            Return m_CadClipboard
        End Get
    End Property
 
    Public Shared ReadOnly Property RegKey As String
        Get
            Return m_RegKey
        End Get
    End Property

    Public Shared ReadOnly Property ConnString As String
        Get
            Return m_ConnString
        End Get
    End Property
 
    Public Shared ReadOnly Property MatDB As String
        Get
            Return m_MatDB
        End Get
    End Property
 
    Public Shared ReadOnly Property CadLibPath As String
        Get
            Return m_CadLibPath
        End Get
    End Property
 
    Public Shared ReadOnly Property WorkDatabase As String
        Get
            Return m_WorkDB
        End Get
    End Property
 
    Public Shared ReadOnly Property MaxListSize As Integer
        Get
            Return m_MaxListSize
        End Get
    End Property
 
    ''' <summary>
    ''' Tooltip limits are fractions of the primary screen, read fresh on each call. For example, 60
    ''' percent of a 1080-unit height is 648, and the strip width's 80 percent of 1920 is 1536.
    ''' </summary>
    Public Shared ReadOnly Property MaxToolTipHeight As Double
        Get
            Return SystemParameters.FullPrimaryScreenHeight * 0.6
        End Get
    End Property
 
    Public Shared ReadOnly Property MaxStripToolTipHeight As Double
        Get
            Return SystemParameters.FullPrimaryScreenHeight * 0.6
        End Get
    End Property
 
    Public Shared ReadOnly Property MaxToolTipWidth As Double
        Get
            Return SystemParameters.FullPrimaryScreenWidth * 0.6
        End Get
    End Property
 
    Public Shared ReadOnly Property MaxStripToolTipWidth As Double
        Get
            Return SystemParameters.FullPrimaryScreenWidth * 0.8
        End Get
    End Property
 
    Public Shared ReadOnly Property ViewerExecutable As String
        Get
            Return m_Executable
        End Get
    End Property
 
    Public Shared ReadOnly Property CadProcessName As String
        Get
            Return m_ProcessName
        End Get
    End Property

    Public Shared ReadOnly Property CadDefaultFile As String
        Get
            Return m_CadDefaultFile
        End Get
    End Property
 
    Public Shared ReadOnly Property CadDefaultCabinetFile As String
        Get
            Return m_CadDefaultCabinetFile
        End Get
    End Property
 
    ''' <summary>
    ''' Reads srcOrders on every access and places event.txt beside that file: D:\Data\orders.mdb
    ''' gives D:\Data\event.txt. An empty or missing value gives Nothing.
    ''' </summary>
    Public Shared ReadOnly Property EventFile As String
        Get
            Dim OrderDB As String = CStr(GetRegistryKey(RegKey, "srcOrders"))
            If OrderDB.Length > 0 Then
                Return IO.Path.Combine(System.IO.Path.GetDirectoryName(OrderDB), "event.txt")
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Shared ReadOnly Property MyCompany As String
        Get
            Return CStr(GetRegistryKey(RegKey, "MyCompany"))
        End Get
    End Property

    ''' <summary>
    ''' Falls back to C:\ when the value or the key is missing.
    ''' </summary>
    Public Shared ReadOnly Property ProjectMainDir As String
        Get
            Return CStr(GetRegistryKey(RegKey, "destNewLK", "C:\"))
        End Get
    End Property

    Public Shared ReadOnly Property MetalworkingMainDir As String
        Get
            Return CStr(GetRegistryKey(RegKey, "destConstruction", "C:\"))
        End Get
    End Property

    Public Shared ReadOnly Property OpenOrdersDB As String
        Get
            Return CStr(GetRegistryKey(RegKey, "srcOrders"))
        End Get
    End Property

    ''' <summary>
    ''' Swaps every |APP| token for the application directory, so m_ApplicationPath must be assigned
    ''' first; Nothing passes through.
    ''' </summary>
    Protected Shared Function Replace( Path as string ) As String
        if Path Is Nothing Then Return Nothing
        Return Path.Replace("|APP|", m_ApplicationPath)
    End Function

    ''' <summary>
    ''' Accepts only paths starting with HKEY_LOCAL_MACHINE\ or HKEY_CURRENT_USER\ (case-sensitive)
    ''' and strips that 19- or 18-character prefix before opening the key read-only. Any other path
    ''' returns DefaultValue, as does a missing key, whose Nothing handle makes GetValue throw into
    ''' the catch. An empty value name reads the key's default value.
    ''' </summary>
    Public Shared Function GetRegistryKey(ByVal strKey As String, ByVal strValue As String, Optional ByVal DefaultValue As Object = "") As Object
        Try
            Dim RK As Microsoft.Win32.RegistryKey
            If strKey.StartsWith("HKEY_LOCAL_MACHINE\") Then
                RK = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strKey.Substring(19), False)
            ElseIf strKey.StartsWith("HKEY_CURRENT_USER\") Then
                RK = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKey.Substring(18), False)
            Else : Return DefaultValue
            End If
            ' Assigning to the function name sets the return value; execution then closes the key
            ' and falls through to End Function.
            GetRegistryKey = RK.GetValue(strValue, DefaultValue)
            RK.Close()
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Uses the same hive mapping as GetRegistryKey but returns subkey names, or an empty list for
    ''' an unknown hive, a missing key or any exception.
    ''' </summary>
    Public Shared Function EnumRegistryKeys(ByVal strKey As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim RK As Microsoft.Win32.RegistryKey

        Try
            If (strKey.IndexOf("HKEY_LOCAL_MACHINE\") = 0) Then
                RK = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strKey.Substring(19), False)
            ElseIf (strKey.IndexOf("HKEY_CURRENT_USER\") = 0) Then
                RK = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKey.Substring(18), False)
            Else
                Return Result
            End If

            If RK Is Nothing Then Return Result

            Result.AddRange(RK.GetSubKeyNames)

            RK.Close()
            Return Result
        Catch ex As Exception
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Builds one Employee per subkey of Users under RegKey. The subkey's default value becomes the
    ''' name, Rights defaults to 65535 when absent, and the registry is read again on every call.
    ''' </summary>
    Public Shared Function GetUserObjects() As List(Of Employee)
        Dim Result As New List(Of Employee)
        For Each Name In EnumRegistryKeys(System.IO.Path.Combine(m_RegKey, "Users"))
            Dim Employee As New Employee
            Employee.Name = CStr(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Users", Name), ""))
            Employee.Initials = CStr(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Users", Name), "Initials", ""))
            Employee.Login = CStr(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Users", Name), "Login", ""))
            Employee.EMail = CStr(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Users", Name), "EMail", ""))
            Employee.Rights = CInt(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Users", Name), "Rights", 65535))

            Result.Add(Employee)
        Next
        Return Result

    End Function

    ''' <summary>
    ''' Same pattern for Workers: ID and Cost default to 0, and the Type value is cast to
    ''' Worker.Department, with 0 when missing.
    ''' </summary>
    Public Shared Function GetWorkerObjects() As List(Of Worker)
        Dim Result As New List(Of Worker)
        For Each Name In EnumRegistryKeys(System.IO.Path.Combine(m_RegKey, "Workers"))
            Dim Worker As New Worker
            Worker.Name = CStr(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Workers", Name), ""))
            Worker.ID = CInt(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Workers", Name), "ID", 0))
            Worker.Cost = CInt(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Workers", Name), "Cost", 0))
            Worker.Abteilung = CType(GetRegistryKey(System.IO.Path.Combine(m_RegKey, "Workers", Name), "Type", 0), Worker.Department)
            Result.Add(Worker)
        Next
        Return Result

    End Function

End Class
