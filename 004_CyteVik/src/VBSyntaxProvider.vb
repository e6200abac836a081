' Holds fixed shared lists of keywords, punctuation characters and operator characters, filled
' once by the shared constructor, and answers lookups against them. Word lookups lower-case both
' sides, so they ignore case and return entries in the list's own spelling and order. Character
' lookups are exact. The two Get properties hand out the live lists.
Imports System.IO, System.Reflection

Public Class VBSyntaxProvider

    ''' <summary>
    ''' The comment and string-start characters are kept apart from the specials and operators
    ''' lists, so IsSpecial and IsOperator return False for them.
    ''' </summary>
    Public Const CommentIndicator As Char = "'"c
    Public Const StringIndicator As Char = """"c

    Private Shared tags As New List(Of String)
    Private Shared specials As New List(Of Char)
    Private Shared operators As New List(Of Char)
    ''' <summary>
    ''' Runs once, before first use of any shared member, and replaces the empty initial lists.
    ''' </summary>
    Shared Sub New()

        Dim strTags() As String = {"Abs", "ACos", "Action", "Alert", "Align", "All", "And",
                         "AndAlso", "As", "Asc", "AscW", "ASin", "ATan", "ATan2", _
                         "Boolean", "Break", "Button", "Byte", "Call", "Case", "Cast", _
                         "Catch", "Char", "CharAt", "CharCodeAt", "CharacterSet", _
                         "Checkbox", "Checked", "ChildNodes", "Chr", "ChrW", "Class", _
                         "ClassName", "Clear", "Click", "Close", "Closed", "Const", _
                         "Constructor", "Continue", "Cos", "Date", "Debug", "Dim", _
                         "Dir", "DirectCast", "Do", "Double", "Each", "Else", "End", _
                         "Enum", "Event", "Exception", "Exit", "Explicit", "Export", _
                         "Extends", "External", "False", "Finally", "Fixed", "Float", _
                         "Focus", "For", "Friend", "From", "Function", "Get", "Global", _
                         "Goto", "If", "Image", "Images", "Implementation", "Implements", _
                         "Imports", "In", "Index", "IndexOf", "Infinity", "Inherits", _
                         "InputBox", "InstanceOf", "Integer", "Interface", "Is", "IsNot", _
                         "Join", "Keyboard", "Language", "Long", "Match", "Math", "Max", _
                         "MAX_VALUE", "Me", "Method", "MsgBox", "MessageBox", "Min", _
                         "MIN_VALUE", "Mod", "MyBase", "Namespace", "NaN", _
                         "NEGATIVE_INFINITY", "New", "Next", "Not", "Nothing", "Null", _
                         "Number", "Object", "Of", "Option", "Or", "OrElse", "Overloads", _
                         "Overrides", "Parent", "Parse", "PI", "POSITIVE_INFINITY", "Pow", _
                         "Print", "Private", "Property", "Protected", "Public", "ReadOnly", _
                         "Replace", "Return", "Select", "Selected", "Set", "Shadows", _
                         "Shared", "Short", "Sin", "Single", "Sort", "Split", "Sqrt", _
                         "Strict", "Stop", "String", "Structure", "Sub", "Then", "Throw", _
                         "To", "ToString", "True", "Try", "Type", "TypeOf", "Value", _
                         "Where", "While", "Window", "With", "Write"}
        tags = New List(Of String)(strTags)

        Dim chars() As Char = {"."c, ","c, ")"c, "("c, "{"c, "}"c, "["c, "]"c, ":"c, "#"c}
        specials = New List(Of Char)(chars)

        Dim chOperators() As Char = {"+"c, "-"c, "*"c, "/"c, "="c, ">"c, "<"c, "&"c, "?"c, "^"c}
        operators = New List(Of Char)(chOperators)

    End Sub

    ''' <summary>
    ''' Returns the shared list itself, so a caller that edits it changes what IsSpecial reports
    ''' everywhere.
    ''' </summary>
    Public Shared ReadOnly Property GetSpecials As List(Of Char)
        Get
            Return specials
        End Get
    End Property

    ''' <summary>
    ''' This is the same live list that IsKnownTag, GetKnownTag and GetVBProvider search.
    ''' </summary>
    Public Shared ReadOnly Property GetTags As List(Of String)
        Get
            Return tags
        End Get
    End Property

    Public Shared Function IsKnownTag(tag As String) As Boolean
        ' A Nothing tag raises NullReferenceException inside the lambda. For example, "ANDALSO"
        ' matches "AndAlso" and returns True.
        Return tags.Exists(Function(s As String) s.ToLower.Equals(tag.ToLower))
    End Function

    Public Shared Function IsOperator(tag As Char) As Boolean
        Return operators.Contains(tag)
    End Function

    Public Shared Function IsSpecial(tag As Char) As Boolean
        Return specials.Contains(tag)
    End Function

    ''' <summary>
    ''' Returns the first case-insensitive match in its stored casing, so "msgbox" gives "MsgBox";
    ''' returns Nothing when there is no match.
    ''' </summary>
    Public Shared Function GetKnownTag(tag As String) As String
        For Each strTag As String In tags
            If strTag.ToLower.Equals(tag.ToLower) Then Return strTag
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Prefix search in list order: "as" returns As, Asc, AscW and ASin. An empty prefix returns
    ''' every tag, and no match gives an empty list.
    ''' </summary>
    Public Shared Function GetVBProvider(tag As String) As List(Of String)
        Return tags.FindAll(Function(s As String) s.ToLower.StartsWith(tag.ToLower))
    End Function

End Class
