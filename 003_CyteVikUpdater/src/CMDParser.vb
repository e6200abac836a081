''' <summary>
''' Splits the process command line into an executable path, option flags, named attributes and
''' positional parameters, all filled once in the constructor and exposed read-only. The first
''' element from Environment.GetCommandLineArgs is kept as the executable. Each later argument
''' starting with a slash becomes an attribute when an equals sign follows, otherwise a bare option
''' flag. Anything else is kept in order as a parameter. Names are stored in CMDDictionary
''' instances, which upper-case keys on both store and lookup, so callers may query them in any
''' case.
''' </summary>
Public NotInheritable Class CMDParser
    Const cOptionChar As Char = "/"
    Const cAttributeChar As Char = "="

    Dim m_Options As CMDDictionary
    Dim m_Attributes As CMDDictionary
    Dim m_Parameters As ArrayList
    Dim m_Exec As String

    Public Sub New()
        Dim cParam As String

        m_Options = New CMDDictionary
        m_Attributes = New CMDDictionary
        m_Parameters = New ArrayList

        'Get the commandline arguments
        For Each cParam In Environment.GetCommandLineArgs()
            Dim cTmp As String
            ' A Visual Basic local declared inside a loop without an initializer keeps its value
            ' between iterations, so this flag is False only on the first pass, which sends the
            ' first argument to m_Exec.
            Dim bFirstArgumentIsExec As Boolean
            If bFirstArgumentIsExec Then
                'See if it is an option
                If cParam.StartsWith(cOptionChar) Then
                    'See if it is an attribute
                    If cParam.IndexOf(cAttributeChar) > 0 Then
                        ' For "/Mode=fast" the equals sign is at index 5, so the name is
                        ' characters 1 to 4, "MODE", and the value is everything after it, "fast";
                        ' only the first equals sign splits, so a value may contain more.
                        cTmp = cParam.Substring(1, cParam.IndexOf(cAttributeChar) - 1).ToUpper
                        ' A repeated name keeps its first value; later ones are dropped instead of
                        ' raising a duplicate-key error.
                        If Not m_Attributes.Contains(cTmp) Then
                            m_Attributes.Add(cTmp, cParam.Substring(cParam.IndexOf(cAttributeChar) + 1))
                        End If
                    Else
                        cTmp = cParam.Substring(1).ToUpper
                        If Not m_Options.Contains(cTmp) Then
                            m_Options.Add(cTmp, True)
                        End If
                    End If
                Else
                    'otherwise the parameter is just added for later use
                    m_Parameters.Add(cParam)
                End If
            Else
                bFirstArgumentIsExec = True
                m_Exec = cParam
            End If
        Next
    End Sub

    Public ReadOnly Property Options() As CMDDictionary
        Get
            Return m_Options
        End Get
    End Property

    Public ReadOnly Property Attributes() As CMDDictionary
        Get
            Return m_Attributes
        End Get
    End Property

    Public ReadOnly Property Parameters() As ArrayList
        Get
            Return m_Parameters
        End Get
    End Property

    Public ReadOnly Property Executeable() As String
        Get
            Return m_Exec
        End Get
    End Property
End Class

Public NotInheritable Class CMDDictionary
    Inherits System.Collections.Specialized.ListDictionary

    Public Overloads Sub Add(ByVal Key As String, ByVal Value As Object)
        MyBase.Add(Key.ToUpper(), Value)
    End Sub

    Default Public ReadOnly Overloads Property Item(ByVal Key As String) As String
        Get
            If Contains(Key) Then
                Return CStr(MyBase.Item(Key.ToUpper()))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns DefaultValue both when the key is absent and when the stored text is not numeric, so
    ''' "/Count=abc" reads as the default.
    ''' </summary>
    Default Public ReadOnly Overloads Property Item(ByVal Key As String, ByVal DefaultValue As Integer) As Integer
        Get
            If Contains(Key) Then
                If IsNumeric(MyBase.Item(Key.ToUpper())) Then
                    Return CInt(MyBase.Item(Key.ToUpper()))
                Else
                    Return DefaultValue
                End If
            Else
                Return DefaultValue
            End If
        End Get
    End Property

    Default Public ReadOnly Overloads Property Item(ByVal Key As String, ByVal DefaultValue As String) As String
        Get
            If Contains(Key) Then
                Return CStr(MyBase.Item(Key.ToUpper()))
            Else
                Return DefaultValue
            End If
        End Get
    End Property

    Public Overloads Function Contains(ByVal Key As String) As Boolean
        Return MyBase.Contains(Key.ToUpper())
    End Function
End Class
