Option Strict On
Option Explicit On
Option Infer Off



''' <seealso cref="T:System.Collections.Specialized.ListDictionary"/>
Public NotInheritable Class CMDDictionary
    Inherits Collections.Specialized.ListDictionary

    ' ======================================================================================================
    '   Public Methods
    ' ------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Override Add Method so that we force all Keys to Uppercase Values.
    ''' </summary>
    ''' <param name="Key">Any object can be used for a Key, we need a String type by convention</param>
    ''' <param name="Value">Any value to store in the Dictionary</param>
    ''' <remarks>
    '''   We can let the Base Dictionary Handles duplicate keys (Throw exception)
    ''' </remarks>
    Public Overloads Sub Add(ByVal Key As String, ByVal Value As Object)
        ' Keys are uppercased before storing, so "a" and "A" collide and the second Add throws
        ' from the base dictionary. A Nothing key throws before reaching the base.
        MyBase.Add(Key.ToUpper(), Value)
    End Sub

    ' ======================================================================================================
    '   Public Indexers
    ' ------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Override Indexer so that we force all Keys to Uppercase Values. Use the existing Base Item Property
    ''' </summary>
    ''' <param name="Key">Any object can be used for a Key, we need a String type by convention</param>
    ''' <returns>String representation of the Value, Nothing if Key Not Found</returns>
    Default Public Overloads ReadOnly Property Item(ByVal Key As String) As String
        Get
            ' Contains uppercases the key itself, so lookups ignore case.
            If Contains(Key) Then
                ' Options are stored as Boolean True, so reading one through this indexer returns
                ' the string "True".
                Return CType(MyBase.Item(Key.ToUpper()), String)
            Else
                ' to avoid compiler warning
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Additional Indexer so that we can Specify a Default Integer Value.
    ''' </summary>
    ''' <param name="Key">Any object can be used for a Key, we need a String type by convention</param>
    ''' <param name="DefaultValue">Value to return if Key Not Found</param>
    ''' <returns>Integer representation of the Value.  DefaultValue if Key Not Found or Invalid Integer</returns>
    ''' <remarks>
    '''   We need to catch Non Integer Values as well on Non-Existing Keys
    '''   Leave Default Item Property as String and add a new Validating Indexer
    ''' </remarks>
    Default Public Overloads ReadOnly Property Item(ByVal Key As String, ByVal DefaultValue As Integer) As Integer
        Get
            If Contains(Key) Then
                ' IsNumeric also accepts values such as "2.5" or "1e3". CInt then rounds to even,
                ' so "2.5" gives 2. A numeric value beyond the Integer range passes this check and
                ' then throws in CInt.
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

    ''' <summary>
    ''' Additional Indexer so that we can Specify a Default String Value.
    ''' </summary>
    ''' <param name="Key">Any object can be used for a Key, we need a String type by convention</param>
    ''' <param name="DefaultValue">Value to return if Key Not Found</param>
    ''' <returns>String representation of the Value.  DefaultValue if Key Not Found</returns>
    ''' <remarks>
    '''   This is not stricly necessary but is included to mirror the interface to the Integer Indexer
    ''' </remarks>
    Default Public Overloads ReadOnly Property Item(ByVal Key As String, ByVal DefaultValue As String) _
        As String
        Get
            ' A present key whose value is Nothing returns Nothing, not DefaultValue.
            If Contains(Key) Then Return CType(MyBase.Item(Key.ToUpper()), String) Else Return DefaultValue
        End Get
    End Property

    ' ======================================================================================================
    '   Public Properties
    ' ------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Override Contains so we that Force all Keys to Uppercase Values
    ''' </summary>
    ''' <param name="Key">Any object can be used for a Key, we need a String type by convention</param>
    ''' <returns>Boolean indicating existence of key in the Dictionary</returns>
    ''' <remarks>
    '''   This is not stricly necessary but is included to mirror the interface to the Base Dictionary
    ''' </remarks>
    Public Shadows Function Contains(ByVal Key As String) As Boolean
        ' ListDictionary searches linearly, which suits the handful of keys a command line holds.
        Return MyBase.Contains(Key.ToUpper())
    End Function

    Public Sub New()
    End Sub
End Class

Public NotInheritable Class CMDParser
    ''' <summary>
    ''' Only "/" marks an option. A "-" prefix is treated as a plain parameter.
    ''' </summary>
    Const cOptionChar As Char = "/"c
    Const cAttributeChar As Char = "="c

    Private m_Options As CMDDictionary
    Private m_Attributes As CMDDictionary
    Private m_Parameters As ArrayList
    Private m_Exec As String

    Public Sub New()
        m_Options = New CMDDictionary()
        m_Attributes = New CMDDictionary()
        m_Parameters = New ArrayList()

        Dim sArg, sName As String
        Dim bGetExec As Boolean

        ' Element 0 of GetCommandLineArgs is the program itself. bGetExec starts False, so that
        ' first element is taken as the executable and never parsed as an option.
        For Each sArg In Environment.GetCommandLineArgs()
            If bGetExec Then
                If sArg.StartsWith(cOptionChar) Then
                    ' Looking like we have an Option or Attribute
                    If sArg.IndexOf(cAttributeChar) > 0 Then
                        ' The split happens at the first "=": "/out=a=b" gives name "OUT" and
                        ' value "a=b".
                        sName = sArg.Substring(1, sArg.IndexOf(cAttributeChar) - 1).ToUpper()
                        ' The first occurrence wins and later repeats are dropped silently. This
                        ' is also why the base Add never sees a duplicate key here.
                        If Not m_Attributes.Contains(sName) Then
                            m_Attributes.Add(sName, sArg.Substring(sArg.IndexOf(cAttributeChar) + 1))
                        End If
                    Else
                        sName = sArg.Substring(1).ToUpper()
                        If Not m_Options.Contains(sName) Then
                            ' A flag option has no value, so True just records its presence; test
                            ' it with Options.Contains.
                            m_Options.Add(sName, True)
                        End If
                    End If
                Else
                    ' Arguments without the "/" prefix are kept in order, duplicates included.
                    m_Parameters.Add(sArg)
                End If
            Else
                ' First Command Line Parameter is the Executeable (Must be Separate to account for Options)
                bGetExec = True
                m_Exec = sArg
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
