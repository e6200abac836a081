' Base class of the user scripts, shipped in the Scripting folder beside the program: Compiler
' compiles it with the scripts there (it is no part of the program's code) and reads its members
' by reflection. Each script class (see the template Macro.vb) inherits it.
Public Class ScriptBase

    ' The resources the scripts share; Compiler loads and saves them as .global files, and page
    ' macros set them while their script runs.
    Public Shared GlobalRes As System.Collections.Specialized.StringDictionary

    ' The rows of a circuit list while CircuitAdapter runs a script on them; the script moves it on.
    Public Shared Enumerator As System.Collections.IEnumerator

    ' Makes the script class of the given name (a macro's script tag).
    Public Shared Function Create(Name As String) As Object
        Return System.Activator.CreateInstance(System.Reflection.Assembly.GetExecutingAssembly.GetType(Name))
    End Function

End Class
