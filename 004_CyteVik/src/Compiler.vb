' Compiles every .vb file in the Scripting folder under the application path into an in-memory
' assembly and uses reflection to list what scripts offer. It collects page routines from
' WSFunctions, parameterless routines from HotkeyFunctions, and the names of types assignable to
' ScriptBase. Execute, CreateObject, StartUp and the resource methods all read the single stored
' CompilerResults, so Compile has to have produced a result first. The constructor runs Compile
' once. Global string resources live in the static GlobalRes field of the compiled ScriptBase and
' are read from or written to .global XAML files, with a type check before loading. Helpers rename
' part ids and replace page texts after prompting the user.
Imports System.IO
Imports System.IO.Compression
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Collections.Specialized
Imports System.Xaml
Imports Teldatra.CadLib

Public Class Compiler
    ''' <summary>
    ''' Outcome of the last Compile. It is reset to Nothing at the start of each run and after an
    ''' exception, so it stays Nothing when the folder has no .vb files.
    ''' </summary>
    Private m_Result As CompilerResults
    Public ReadOnly Property Result As CompilerResults
        Get
            Return m_Result
        End Get
    End Property
    ''' <summary>
    ''' Names of WSFunctions methods taking one WSPage, rebuilt on each Compile and empty after a
    ''' failed one.
    ''' </summary>
    Private m_WSPageRoutines As New List(Of String)
    Public ReadOnly Property WSPageRoutines As List(Of String)
        Get
            Return m_WSPageRoutines
        End Get
    End Property
    ''' <summary>
    ''' Names of public parameterless HotkeyFunctions methods, rebuilt on each Compile.
    ''' </summary>
    Private m_HotkeyRoutines As New List(Of String)
    Public ReadOnly Property HotkeyRoutines As List(Of String)
        Get
            Return m_HotkeyRoutines
        End Get
    End Property
    ''' <summary>
    ''' Names of every compiled type assignable to ScriptBase, including ScriptBase itself.
    ''' </summary>
    Private m_ScriptRoutines As New List(Of String)
    Public ReadOnly Property ScriptRoutines As List(Of String)
        Get
            Return m_ScriptRoutines
        End Get
    End Property
    ''' <summary>
    ''' String settings exposed through Parameters; the constructor seeds TextWidth with "10".
    ''' </summary>
    Private m_Parameters As New Dictionary(Of String, String)
    Public ReadOnly Property Parameters As Dictionary(Of String, String)
        Get
            Return m_Parameters
        End Get
    End Property

    ''' <summary>
    ''' Compiles at construction so Result and the routine lists are filled at once; the Boolean
    ''' result is discarded.
    ''' </summary>
    Public Sub New()
        m_Parameters("TextWidth") = "10"

        Compile()
    End Sub

    ''' <summary>
    ''' Returns True only when compilation had no errors and the routine lists were filled. On
    ''' compiler errors it shows them all in one message box and returns False. On an exception it
    ''' clears m_Result and returns False.
    ''' </summary>
    Public Function Compile() As Boolean
        Try
            m_HotkeyRoutines.Clear()
            m_WSPageRoutines.Clear()
            m_ScriptRoutines.Clear()
            m_Result = Nothing
            Dim provider As New VBCodeProvider()
            Dim cp As New CompilerParameters()
            Dim strF() As String = GetSourceFileNames()
            ' No script files: returns False with m_Result left Nothing.
            If strF Is Nothing Then Return False
            cp.GenerateInMemory = True
            cp.WarningLevel = 3
            cp.CompilerOptions = "-optioninfer+ -optionexplicit+"
            ' References every loaded non-dynamic assembly that has a file path, so scripts can
            ' use any type the host has loaded; dynamic or in-memory assemblies have no location
            ' and are filtered out.
            cp.ReferencedAssemblies.AddRange((From a In AppDomain.CurrentDomain.GetAssemblies Where Not a.IsDynamic AndAlso a.Location.Length > 0 Select a.Location).ToArray)
            cp.ReferencedAssemblies.Add("CadLib.dll")
            m_Result = provider.CompileAssemblyFromFile(cp, strF)
            If Not m_Result.Errors.HasErrors Then
                Dim ASM As System.Reflection.Assembly = m_Result.CompiledAssembly
                ' Assembly.GetType with a bare name finds the type only when it is declared
                ' outside any namespace.
                Dim objT As Type = ASM.GetType("WSFunctions")
                If objT IsNot Nothing Then
                    ' A method counts as a page routine only when it has exactly one parameter of
                    ' type Teldatra.CadLib.WSPage, compared by full name. To be callable from
                    ' Execute it must also be Shared and a Sub.
                    For Each Mi In (From x In objT.GetMethods Where x.GetParameters.Count = 1 AndAlso x.GetParameters()(0).ParameterType.FullName = "Teldatra.CadLib.WSPage" Select x)
                        m_WSPageRoutines.Add(Mi.Name)
                    Next
                End If
                objT = ASM.GetType("HotkeyFunctions")
                If objT IsNot Nothing Then
                    ' Excluding methods declared on Object drops ToString, GetHashCode and the
                    ' like; public property getters declared on the class still pass this filter.
                    For Each Mi In (From x In objT.GetMethods Where x.GetParameters.Count = 0 AndAlso x.DeclaringType IsNot GetType(Object) Select x)
                        m_HotkeyRoutines.Add(Mi.Name)
                    Next
                End If

                ' If ScriptBase is missing, TK is Nothing and the query throws; the Catch then
                ' clears m_Result and Compile returns False.
                Dim TK As Type = ASM.GetType("ScriptBase")
                m_ScriptRoutines.AddRange((From t As Type In ASM.GetTypes Where TK.IsAssignableFrom(t) Select t.Name))

                Return True
            Else
                Dim S As New System.Text.StringBuilder
                For Each ce As CodeDom.Compiler.CompilerError In m_Result.Errors
                    S.AppendLine(ce.ErrorText)
                    S.Append("Zeile")
                    S.Append(ce.Line)
                    S.Append(", Spalte ")
                    S.Append(ce.Column)
                    S.Append(", in Datei ")
                    S.AppendLine(System.IO.Path.GetFileName(ce.FileName))
                Next
                MsgBox(S.ToString, MsgBoxStyle.Exclamation, "Compilerfehler")
            End If
        Catch ex As Exception
            m_Result = Nothing
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Calls the named WSFunctions method on Page through a typed Action(Of WSPage). CreateDelegate
    ''' throws unless the method is a Shared Sub with one WSPage parameter, and that error, like any
    ''' thrown by the script, is shown by ErrorMsg. Only the first compiler error is reported.
    ''' </summary>
    Public Sub Execute(Page As WSPage, strSub As String)
        If String.IsNullOrEmpty(strSub) Then Exit Sub
        Try
            If m_Result.Errors.HasErrors Then
                MsgBox(m_Result.Errors(0).ErrorText & ControlChars.CrLf & "Zeile" & m_Result.Errors(0).Line.ToString & ", Spalte " & m_Result.Errors(0).Column.ToString, MsgBoxStyle.Exclamation, "Compilerfehler")
            Else

                Dim ASM As System.Reflection.Assembly = m_Result.CompiledAssembly
                Dim objT As Type = ASM.GetType("WSFunctions")
                ' GetMethod returns Nothing for an unknown name, so CreateDelegate then throws and
                ' the name is reported as a runtime error; overloaded names make GetMethod throw.
                Dim oM As MethodInfo = objT.GetMethod(strSub)
                DirectCast([Delegate].CreateDelegate(GetType(Action(Of WSPage)), oM), Action(Of WSPage))(Page)
            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Laufzeitfehler")
        End Try
    End Sub

    ''' <summary>
    ''' Passes Obj to the Shared function ScriptBase.Create(String) and returns its result. Returns
    ''' Nothing for an empty name, after compiler errors, or after a reported exception.
    ''' </summary>
    Public Function CreateObject(Obj As String) As Object
        If String.IsNullOrEmpty(Obj) Then Return Nothing
        Try
            If m_Result.Errors.HasErrors Then
                MsgBox(m_Result.Errors(0).ErrorText & ControlChars.CrLf & "Zeile" & m_Result.Errors(0).Line.ToString & ", Spalte " & m_Result.Errors(0).Column.ToString, MsgBoxStyle.Exclamation, "Compilerfehler")
                Return Nothing
            Else
                Dim ASM As System.Reflection.Assembly = m_Result.CompiledAssembly
                Dim objT As Type = ASM.GetType("ScriptBase")
                Dim oM As MethodInfo = objT.GetMethod("Create")
                Return DirectCast([Delegate].CreateDelegate(GetType(Func(Of String, Object)), oM), Func(Of String, Object))(Obj)

            End If
        Catch ex As Exception
            ErrorMsg.Show(ex, "Laufzeitfehler")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Hands the hotkey list and window to HotkeyFunctions.RegisterHotKeys, which has to be a
    ''' Shared Sub taking exactly those two parameters; returns silently when compilation failed.
    ''' </summary>
    Public Sub StartUp(KeyList As List(Of HotKey), Handle As Windows.Window)
        Try
            If m_Result.Errors.HasErrors Then Exit Sub
            Dim ASM As System.Reflection.Assembly = m_Result.CompiledAssembly
            Dim objT As Type = ASM.GetType("HotkeyFunctions")
            Dim oM As MethodInfo = objT?.GetMethod("RegisterHotKeys")
            ' Scripts without HotkeyFunctions or without RegisterHotKeys are skipped quietly.
            If oM Is Nothing Then Exit Sub
            DirectCast([Delegate].CreateDelegate(GetType(Action(Of List(Of HotKey), Windows.Window)), oM), Action(Of List(Of HotKey), Windows.Window))(KeyList, Handle)
        Catch ex As Exception
            ErrorMsg.Show(ex, "Laufzeitfehler")
        End Try
    End Sub

    Public Shared Function GetDirectory() As String
        Return Path.Combine(Config.ApplicationPath, "Scripting")
    End Function

    ''' <summary>
    ''' Returns the text between the first "&lt;" and the next "&gt;". For "Pump&lt;Heat&gt;", x =
    ''' 4, Substring(4) = "&lt;Heat&gt;", y = 5, giving Substring(5, 4) = "Heat". "&lt;&gt;" gives y
    ''' = 1, and a missing "&gt;" gives y = -1; both return Nothing.
    ''' </summary>
    Public Shared Function GetScriptTag(Name As String) As String
        Const Tag As String = "<"
        If Name Is Nothing Then Return Nothing
        Dim x As Integer = Name.IndexOf(Tag)
        If x >= 0 Then
            Dim y As Integer = Name.Substring(x).IndexOf(">")
            If y > 1 Then
                Return Name.Substring(x + 1, y - 1)
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Reads each .vb file into a string and returns Nothing if any read fails. An empty folder
    ''' gives GetUpperBound = -1 and therefore an empty array.
    ''' </summary>
    Private Function GetSource() As String()
        Dim strF() As String = Directory.GetFiles(Compiler.GetDirectory, "*.vb")
        Dim ar(strF.GetUpperBound(0)) As String
        For i As Integer = 0 To ar.Length - 1
            Try
                ar(i) = File.OpenText(strF(i)).ReadToEnd
            Catch ex As Exception
                Return Nothing
            End Try
        Next
        Return ar
    End Function

    ''' <summary>
    ''' Returns Nothing instead of an empty array, which lets Compile stop before invoking the
    ''' compiler.
    ''' </summary>
    Private Function GetSourceFileNames() As String()
        Dim strF() As String = Directory.GetFiles(Compiler.GetDirectory, "*.vb")
        If strF.Count > 0 Then
            Return strF
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts only a single dropped file. The key state must equal ShiftKey exactly, with no other
    ''' key or button, for values to be merged instead of replaced.
    ''' </summary>
    Public Sub Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        If Not e.Data.GetDataPresent("FileDrop") Then Exit Sub
        Dim strF() As String = e.Data.GetData("FileDrop")
        If (strF.Length = 1) AndAlso LoadResource(strF(0), e.KeyStates = System.Windows.DragDropKeyStates.ShiftKey) Then e.Handled = True
    End Sub


    ''' <summary>
    ''' Returns the GlobalRes dictionary. If the field is Nothing, it stores a new empty one first,
    ''' so entries callers add persist in the script.
    ''' </summary>
    Public Function GetResources() As System.Collections.Specialized.StringDictionary
        ' Without a compiled script there is no ScriptBase to hold the resources.
        If Result Is Nothing OrElse Result.Errors.HasErrors Then Return Nothing
        Dim TK As Type = Result.CompiledAssembly.GetType("ScriptBase")
        Dim Res As System.Collections.Specialized.StringDictionary = DirectCast(TK.GetField("GlobalRes").GetValue(Nothing), StringDictionary)
        If Res Is Nothing Then
            Res = New StringDictionary
            TK.GetField("GlobalRes").SetValue(Nothing, Res)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Handles only files whose extension is ".global", compared case-insensitively. With
    ''' AddValues, each loaded key overwrites or extends GlobalRes. Otherwise the loaded dictionary
    ''' replaces GlobalRes, and an empty file sets the field to Nothing. Returns False for other
    ''' extensions and after a reported error.
    ''' </summary>
    Public Function LoadResource(strFile As String, Optional AddValues As Boolean = False) As Boolean
        If Path.GetExtension(strFile).ToLower = ".global" Then
            Try
                Dim oDL As StringDictionary = LoadStringDictionary(strFile)
                Dim TK As Type = Result.CompiledAssembly.GetType("ScriptBase")
                If AddValues Then
                    Dim Res As System.Collections.Specialized.StringDictionary = DirectCast(TK.GetField("GlobalRes").GetValue(Nothing), StringDictionary)
                    If Res Is Nothing Then
                        Res = New StringDictionary
                        TK.GetField("GlobalRes").SetValue(Nothing, Res)
                    End If
                    For Each k In oDL.Keys
                        ' StringDictionary stores keys in lower case, so keys differing only in
                        ' case merge into one entry.
                        Res(k) = oDL(k)
                    Next
                Else
                    If oDL.Count = 0 Then oDL = Nothing
                    TK.GetField("GlobalRes").SetValue(Nothing, oDL)
                End If
            Catch ex As Exception
                ErrorMsg.Show(ex, "Laufzeitfehler")
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only a StringDictionary holding String values may appear in the file.
    ''' </summary>
    Private Shared Function LoadStringDictionary(strFile As String) As StringDictionary
        Using reader As New XamlXmlReader(strFile)
            Return DirectCast(LoadCheckedXaml(reader, GetType(StringDictionary), GetType(String)), StringDictionary)
        End Using
    End Function

    ''' <summary>
    ''' Loads XAML that may hold only the Allowed types: the script resource files here and the
    ''' links of link images (WSImageExtension.GetXamlObject).
    ''' </summary>
    Friend Shared Function LoadCheckedXaml(reader As XamlXmlReader, ParamArray Allowed As Type()) As Object
        ' Buffers the reader's nodes once so the same content can be read twice: first to check
        ' it, then to load it.
        Dim nodes As New XamlNodeList(reader.SchemaContext)
        XamlServices.Transform(reader, nodes.Writer)
        Dim check As XamlReader = nodes.GetReader()
        ' The buffered node stream is checked before anything is created. Only objects of the
        ' Allowed types may appear, and factory methods and constructor arguments are
        ' rejected. A file that breaks these rules throws before XamlServices.Load runs.
        While check.Read()
            Select Case check.NodeType
                Case XamlNodeType.StartObject
                    Dim t As Type = check.Type.UnderlyingType
                    ' Types are matched exactly, so subclasses of an Allowed type are rejected as
                    ' well.
                    If Array.IndexOf(Allowed, t) < 0 Then
                        Throw New InvalidDataException("Unzulässiger Typ in Ressourcendatei: " & check.Type.Name)
                    End If
                Case XamlNodeType.StartMember
                    If check.Member = XamlLanguage.FactoryMethod OrElse check.Member = XamlLanguage.Arguments Then
                        Throw New InvalidDataException("Unzulässiges Element in Ressourcendatei: " & check.Member.Name)
                    End If
            End Select
        End While
        ' A fresh reader over the checked node list builds the object graph.
        Return XamlServices.Load(nodes.GetReader())
    End Function

    ''' <summary>
    ''' Writes GlobalRes as XAML, saving an empty dictionary when the field is Nothing. Loading such
    ''' a file back sets the field to Nothing again. Returns False for other extensions and after a
    ''' reported error.
    ''' </summary>
    Public Function SaveResource(strFile As String) As Boolean
        If Path.GetExtension(strFile).ToLower = ".global" Then
            Try
                Dim oDL As StringDictionary = DirectCast(Result.CompiledAssembly.GetType("ScriptBase").GetField("GlobalRes").GetValue(Nothing), StringDictionary)
                If oDL Is Nothing Then
                    oDL = New StringDictionary
                End If
                Xaml.XamlServices.Save(strFile, oDL)
            Catch ex As Exception
                ErrorMsg.Show(ex, "Laufzeitfehler")
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds placeholder tags for an object's public members. A property Length gives
    ''' "&lt;%Length&gt;", and a method with a single parameter whose type name is PropertyObject
    ''' gives "&lt;%Name|?&gt;". The type is compared by simple name only.
    ''' </summary>
    Public Function ScriptObjectTags(Res As Object) As List(Of String)
        If Res Is Nothing Then Return Nothing
        Dim L As New List(Of String)
        Dim Pi = From x In Res.GetType.GetProperties Select x
        For Each P In Pi
            L.Add("<%" & P.Name & ">")
        Next
        Dim Met = From x In Res.GetType.GetMethods Where x.GetParameters.Count = 1 AndAlso x.GetParameters()(0).ParameterType.Name = "PropertyObject" Select x
        For Each AT In Met
            L.Add("<%" & AT.Name & "|?>")
        Next
        Return L
    End Function

    ''' <summary>
    ''' Sets NewId on every WSPart child whose Id equals OldId and is not locked. Exceptions are
    ''' swallowed, so an error part-way through leaves earlier parts renamed.
    ''' </summary>
    Public Shared Sub ChangeId(Page As WSPage, OldId As String, NewId As String)
        Try
            For Each oT In (From x In Page.Children Where TypeOf x Is WSPart AndAlso Not DirectCast(x, WSPart).IsIdLocked AndAlso DirectCast(x, WSPart).Id.Value = OldId)
                DirectCast(oT, WSPart).Id.Value = NewId
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prompts once, using the first matching text as the default, then writes the answer to every
    ''' WSText with that exact value. With no match nothing happens, and a cancelled dialog changes
    ''' nothing.
    ''' </summary>
    <Obsolete()>
    Public Shared Sub Text(Page As WSPage)
        Try

            Dim strtmp As String = ""
            Dim ui As New UserInputEx(Nothing)
            Dim result As Boolean?
            Dim oT = From x In Page.Children Where TypeOf x Is WSText AndAlso DirectCast(x, WSText).Value = "UWP Heizregister"
            If oT.Any Then
                result = ui.ShowDialog("Neuer Text", "Bitte Text eingeben:", (CType(oT.First, WSText).Value), strtmp, UserInput.UserInputOptions.WindowTopMost)
                If Not result Then Exit Sub
            End If
            For Each T As WSText In oT
                T.Value = strtmp
            Next
        Catch ex As Exception
            ErrorMsg.Show(ex, "Laufzeitfehler")
        End Try
    End Sub

    ''' <summary>
    ''' Groups parts by the current value of their silent text parameter and prompts once per group
    ''' with that value as the default. The answer is written to every part in the group. Cancelling
    ''' stops the remaining groups, but groups already handled keep their new text.
    ''' </summary>
    Public Shared Sub FText(Page As WSPage)
        Try

            Dim strtmp As String = ""
            Dim ui As New UserInputEx(Nothing)
            Dim result As Boolean?
            Dim oG = (From x In Page.Children Where TypeOf x Is WSPart AndAlso DirectCast(x, WSPart).GetTextParameter(WSDataObject.TextParameters.Text Or WSDataObject.TextParameters.Silent) IsNot Nothing).GroupBy(Function(z) If(TypeOf z Is WSPart, DirectCast(z, WSPart).GetTextParameter(WSDataObject.TextParameters.Text Or WSDataObject.TextParameters.Silent).Value, ""))

            For Each aG In oG
                Dim oT As WSPart = DirectCast(aG.First, WSPart)
                If oG.Any Then
                    result = ui.ShowDialog("Neuer Text", "Bitte Text eingeben:", oT.GetTextParameter(WSDataObject.TextParameters.Text Or WSDataObject.TextParameters.Silent).Value, strtmp, UserInput.UserInputOptions.WindowTopMost)
                    If Not result Then Exit Sub
                End If
                For Each oT In aG
                    oT.GetTextParameter(WSDataObject.TextParameters.Text Or WSDataObject.TextParameters.Silent).Value = strtmp
                Next
            Next
        Catch ex As Exception
            ErrorMsg.Show(ex, "Laufzeitfehler")
        End Try
    End Sub


End Class
