' Template of a new macro script: frmScriptEdit puts the macro's tag in place of RenameThisMacro
' and writes the file to the Scripting folder, where it is compiled with the other scripts (they
' hold ScriptBase). WSPage.Execute fills each tag <%Name> of the macro page with the property Name
' of this object, and hands a tag <%Name|argument> to its method Name(PropertyObject).
Imports Teldatra.CadLib

Public Class RenameThisMacro
    Inherits ScriptBase

End Class
