Imports System.Reflection

''' <summary>
''' Ordenadamente um objeto ou um membro do mesmo
''' </summary>
Public Class PropertyObject
    ''' <summary>
    ''' Nome da propriedade
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    ''' Descrição do membro
    ''' </summary>
    Public Property Info As PropertyInfo
    ''' <summary>
    ''' Objetivo onde se encontra o membro
    ''' </summary>
    Public Property Source As Object
        Set(value As Object)
            _Source = value
        End Set
        Get
            Return _Source
        End Get
    End Property
    Private _Source As Object

    ''' <summary>
    ''' Valor do membro
    ''' </summary>
    Public Property Value As Object
        Set(value As Object)
            If Not IsNothing(Info) AndAlso Info.CanWrite Then
                Try
                    If Info.PropertyType.IsEnum Then
                        Dim x As Object = System.Enum.Parse(Info.PropertyType, CStr(value))
                        Info.SetValue(Source, x)
                    Else
                        ' Types are matched by short name only, so a type named Boolean from any
                        ' namespace also matches.
                        Select Case Info.PropertyType.Name
                            Case "Boolean"
                                Info.SetValue(Source, Convert.ToBoolean(value))
                            ' Convert.ChangeType uses the current culture to read numbers.
                            Case "String", "Int32", "Int16", "Byte"
                                Info.SetValue(Source, Convert.ChangeType(value, Info.PropertyType))
                            Case Else
                                ' Parse is static, so the target given to Invoke is ignored and
                                ' the raw value is the only argument. This is the path WSPoint
                                ' takes, because it has no case of its own below.
                                Dim method = Info.PropertyType.GetMethods().Where(Function(x) x.Name = "Parse" AndAlso x.GetParameters.Length = 1).Select(Function(x) x)
                                If method.Any Then
                                    Info.SetValue(Source, method(0).Invoke(Me.Value, New Object() {value}))
                                End If
                        End Select
                    End If
                Catch ex As Exception

                End Try
            End If
        End Set
        Get
            If Not IsNothing(Info) Then
                Return Info.GetValue(Source)
            Else
                ' This branch serves the "ToString" entry, which has no Info. Its value is
                ' read-only text, and the setter ignores writes to it.
                Return Source.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' Etiquetas de substituição em TAG
    ''' </summary>
    Public Function GetVarTag() As String
        ' Value must be non-null text. Only the first "<%" and the first ">" after it are
        ' examined.
        Dim str As String = Value
        Dim p1 As Integer = str.IndexOf("<%")
        If p1 >= 0 Then
            ' p2 counts from the "<%", not from the start of str. For "ab<%x|y>" p1 = 2 and p2 =
            ' 5, which gives Tag = "x|y".
            Dim p2 As Integer = str.Substring(p1).IndexOf(">")
            If p2 > 2 Then
                Dim Tag As String = str.Substring(p1 + 2, p2 - 2)
                ' With nesting, only the innermost tag counts. "<%a<%b>" gives Tag "a<%b" and
                ' returns "b".
                p2 = Tag.LastIndexOf("<%")
                If p2 > -1 Then
                    Return Tag.Substring(p2 + 2)
                Else
                    Return Tag
                End If
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Substitui a etiqueta de substituição em TAG pelo valor descrito
    ''' </summary>
    ''' <param name="NewValue">Valor a substituir</param>
    ''' <returns>Nova string gravada</returns>
    Public Function ReplaceVarTag(ByVal NewValue As String) As String
        Dim str As String = Value
        Dim p1 As Integer = str.IndexOf("<%")
        If p1 >= 0 Then
            Dim p2 As Integer = str.Substring(p1).IndexOf(">")
            ' This test also accepts the empty tag "<%>" (p2 = 2), which GetVarTag returns as
            ' Nothing.
            If p2 > 1 Then
                'Verificar se existe alguma tag aninhada
                Dim Tag As String = str.Substring(p1 + 2, p2 - 2)
                Dim p3 As Integer = Tag.LastIndexOf("<%")
                Dim NewStr As String
                If p3 > -1 Then
                    ' Only the innermost tag is replaced and the outer opener stays. "<%a<%b>"
                    ' with "X" becomes "<%aX".
                    NewStr = str.Substring(0, p1 + 2 + p3) + NewValue + str.Substring(p1 + p2 + 1)
                Else
                    NewStr = str.Substring(0, p1) + NewValue + str.Substring(p1 + p2 + 1)
                End If
                ' The write goes through the Value setter, so NewStr is returned even when the
                ' property could not store it.
                Value = NewStr
                Return NewStr
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Lista dos parâmetros existentes em TAG
    ''' </summary>
    ''' <param name="ParamID">Nº de parâmetro a obter (começa em 0)</param>
    ''' <returns>String com o Parâmetro descrito</returns>
    Public Function GetVarTagParam(ByVal ParamID As Integer) As String
        Dim ptr1 = GetVarTag()
        If IsNothing(ptr1) Then Return Nothing
        Dim lista As String() = ptr1.Split({"|"c})
        ' ParamID is zero-based. For "a|b", 0 gives "a", 1 gives "b", and 2 gives Nothing.
        If lista.Count > ParamID Then
            Return lista(ParamID)
        Else
            Return Nothing
        End If
    End Function
    Public Function GetVarTagParams() As String()
        Dim ptr1 = GetVarTag()
        If IsNothing(ptr1) Then Return Nothing
        Return ptr1.Split({"|"c})
    End Function


    ''' <summary>
    ''' Obtem uma lista com todas as propriedades publicas de um objeto
    ''' </summary>
    ''' <param name="Obj">Objeto a analisar</param>
    ''' <returns>Lista com as propriedades</returns>
    Public Shared Function GetProperties(ByRef Obj As Object) As List(Of PropertyObject)
        If IsNothing(Obj) Then Return Nothing
        Dim Result = New List(Of PropertyObject)
        ' Only value-type and String properties are listed. Indexed properties are dropped below.
        Dim Members = (From x In Obj.GetType().GetProperties Where x.PropertyType.IsValueType OrElse x.PropertyType.Name = "String" Select x)
        ' This entry always comes first and shows the object's own text.
        Result.Add(New PropertyObject With {.Name = "ToString", .Source = Obj})
        For Each member In Members
            Dim c = member.GetGetMethod.GetParameters.Length
            If c = 0 Then
                Result.Add(New PropertyObject With {.Name = member.Name, .Source = Obj, .Info = member})
            End If
        Next
        Return Result
    End Function


    ''' <summary>
    ''' Retorna uma lista com todas as propriedades do objeto de forma hierárquica
    ''' </summary>
    ''' <param name="Root">Objeto a analisar</param>
    ''' <returns>Lista de Propriedades</returns>
    Public Shared Function GetPropertyTree(ByVal Root As Object) As List(Of PropertyObject)
        If Root Is Nothing Then
            Return Nothing
        End If
        Dim Result = New List(Of PropertyObject)
        ' Class-typed properties are expanded first. The root's own strings are appended after
        ' them.
        Dim Members = (From x In Root.GetType().GetProperties Where x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String" Select x)
        For Each it In Members
            WalkProperties(Result, Root, it, New List(Of Object))
        Next
        'Cópia das propriedades que são do tipo String para Editabilidade
        Members = (From x In Root.GetType().GetProperties Where x.PropertyType.Name = "String" Select x)
        For Each it In Members
            If it.CanWrite AndAlso it.GetGetMethod.GetParameters.Length = 0 Then
                ' Entries keep the object itself as Source, so edits write straight back into the
                ' tree.
                Result.Add(New PropertyObject With {.Name = it.Name, .Source = Root, .Info = it})
            End If
        Next
        Return Result
    End Function
    ' Walking holds the objects whose properties are being walked, so a back-reference to one of
    ' them ends the walk.
    Private Shared Sub WalkProperties(ByRef list As List(Of PropertyObject), ByRef Obj As Object, ByRef Info As PropertyInfo, Walking As List(Of Object))
        If Obj Is Nothing Then Return
        Dim c = Info.GetGetMethod.GetParameters.Length
        If c = 0 Then
            Dim Child = Info.GetValue(Obj)
            If Child Is Nothing OrElse Walking.Exists(Function(x) x Is Child) Then Return
            Walking.Add(Child)
            Try
                ' Each child is given the current value of this property as its parent, so the value
                ' is read again for every child.
                Dim members = (From x In Info.PropertyType.GetProperties Where x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String" Select x)
                For Each it In members
                    WalkProperties(list, Info.GetValue(Obj), it, Walking)
                Next
                'Cópia das propriedades que são do tipo String para Editabilidade
                members = (From x In Info.PropertyType.GetProperties Where x.PropertyType.Name = "String" Select x)
                For Each it In members
                    If it.CanWrite AndAlso it.GetGetMethod.GetParameters.Length = 0 Then
                        ' Source is the object held at listing time. Replacing that object later
                        ' leaves this entry pointing at the old one.
                        list.Add(New PropertyObject With {.Name = it.Name, .Source = Info.GetValue(Obj), .Info = it})
                    End If
                Next
            Finally
                Walking.RemoveAt(Walking.Count - 1)
            End Try
        ElseIf c = 1 Then
            ' A one-argument getter is treated as an indexer. In that case the parent itself is
            ' enumerated and each element is walked.
            For Each Element In DirectCast(Obj, IEnumerable)
                Dim members = (From x In Element.GetType().GetProperties Where x.PropertyType.IsClass AndAlso x.PropertyType.Name <> "String" Select x)
                For Each it In members
                    WalkProperties(list, Element, it, Walking)
                Next
                'Cópia das propriedades que são do tipo String para Editabilidade
                members = (From x In Element.GetType().GetProperties Where x.PropertyType.Name = "String" Select x)
                For Each it In members
                    list.Add(New PropertyObject With {.Name = it.Name, .Source = Element, .Info = it})
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Obtem uma lista com os possiveis valores de um Enum
    ''' </summary>
    Public ReadOnly Property EnumList As List(Of Object)
        Get
            If Not IsNothing(Info) Then
                If Info.PropertyType.IsEnum Then
                    Dim result As New List(Of Object)
                    Dim ar = [Enum].GetValues(Info.PropertyType)
                    For Each it In ar
                        result.Add(it)
                    Next
                    Return result
                Else
                    Select Case Info.PropertyType.Name
                        Case "Boolean"
                            ' Yes/no choices are offered in the order True, False.
                            Return New List(Of Object) From {True, False}
                    End Select
                End If
            End If
            Return New List(Of Object)
        End Get
    End Property
    ''' <summary>
    ''' Retorna verdadeiro se o tipo de propriedade é alternativo
    ''' </summary>
    Public ReadOnly Property IsEnum As Boolean
        Get
            If Not IsNothing(Info) Then
                If Info.PropertyType.IsEnum Then Return True
                Select Case Info.PropertyType.Name
                    Case "Boolean"
                        Return True
                End Select
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Retorna verdadeiro se o tipo de propriedade não é alternativo
    ''' </summary>
    Public ReadOnly Property IsNotEnum As Boolean
        Get
            Return Not IsEnum
        End Get
    End Property
    ''' <summary>
    ''' Retorna verdadeiro se a propriedade pode ser editada como texto
    ''' </summary>
    Public ReadOnly Property IsEditable As Boolean
        Get
            If Not IsNothing(Info) Then
                If Info.PropertyType.IsEnum Then Return False
                Select Case Info.PropertyType.Name
                    Case "Boolean"
                        Return False
                    Case "String", "Int32", "Int16", "Byte"
                        Return Info.CanWrite
                    Case "WSPoint"
                        Return Info.CanWrite
                End Select
            End If
            Return False
        End Get
    End Property


End Class
