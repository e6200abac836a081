' Presents one property of many selected objects as a single value, so that property can be viewed
' and edited for all of them at once. GetProperties keeps only the objects of the most frequent
' type name. It then makes a "ToString" entry without PropertyInfo, plus one entry per
' parameterless value-type or String property. Value reads the property from every object and
' yields Nothing when they disagree; setting it converts the input and writes it to all of them.
' EnumList, IsEnum and IsEditable tell the caller whether to offer a choice list, a text box or
' nothing.
Imports System.Reflection

Public Class PropertyObjectList

    Public Property Name As String
    Public Property Info As PropertyInfo
    Public Property SourceList As List(Of Object)

    Public Property Value As Object
        Get
            ' Values are compared one by one against the first non-Nothing value, and any
            ' difference returns Nothing at once. Single and Double are held as strings, so the
            ' comparison is textual. Example: widths 2.5, 2.5 and 3 give "2.5", then "2.5", then
            ' "3", which differs, so the result is Nothing. An empty list also yields Nothing.
            If Info IsNot Nothing Then
                Dim PropValue As Object = Nothing
                For Each part As Object In SourceList
                    Dim v = Info.GetValue(part)

                    If PropValue IsNot Nothing AndAlso If(TypeOf PropValue Is String, v?.ToString, v) <> PropValue Then
                        Return Nothing
                    Else
                        If Info.PropertyType.Name = "Single" OrElse Info.PropertyType.Name = "Double" Then
                            PropValue = v.ToString
                        Else
                            PropValue = v
                        End If
                    End If

                Next
                Return PropValue
            Else
                ' Without Info, the ToString text of each object is compared instead.
                Dim PropValue As String = Nothing
                For Each part As Object In SourceList
                    Dim v = part.ToString

                    If PropValue IsNot Nothing AndAlso v <> PropValue Then Return Nothing Else PropValue = v

                Next
                Return PropValue
            End If

        End Get
        Set(value As Object)
            ' Only a writable Info is set, so the "ToString" entry ignores writes.
            If Info IsNot Nothing AndAlso Info.CanWrite Then
                ' Enums are parsed from the value by name. Listed primitives go through
                ' Convert.ChangeType, and Boolean goes through Convert.ToBoolean. Any other type
                ' uses its first public one-argument Parse; Invoke ignores the Me.Value target
                ' when that Parse is static. Any exception ends the write silently, and objects
                ' set before the failure keep the new value.
                Try
                    If Info.PropertyType.IsEnum Then
                        Dim v As Object = System.Enum.Parse(Info.PropertyType, value)
                        For Each part As Object In SourceList
                            Info.SetValue(part, v)
                        Next
                    Else
                        Select Case Info.PropertyType.Name
                            Case "Int32", "Int16", "Byte", "String", "Single", "Double"
                                For Each part As Object In SourceList
                                    Info.SetValue(part, Convert.ChangeType(value, Info.PropertyType))
                                Next
                            Case "Boolean"
                                For Each part As Object In SourceList
                                    Info.SetValue(part, Convert.ToBoolean(value))
                                Next
                            Case Else
                                Dim FoundMethod = Info.PropertyType.GetMethods.Where(Function(x) x.Name = "Parse" AndAlso x.GetParameters.Length = 1).Select(Function(x) x).FirstOrDefault
                                If FoundMethod IsNot Nothing Then
                                    For Each part As Object In SourceList
                                        Info.SetValue(part, FoundMethod.Invoke(Me.Value, {value}))
                                    Next
                                End If
                        End Select
                    End If

                Catch ex As Exception

                End Try
            End If

        End Set
    End Property

    ''' <summary>
    ''' Gives the choices for IsEnum entries: every value of an enum, or True and False for Boolean.
    ''' In all other cases it returns an empty list, never Nothing.
    ''' </summary>
    Public ReadOnly Property EnumList As List(Of Object)
        Get
            If Info IsNot Nothing Then
                If Info.PropertyType.IsEnum Then
                    Dim ret As New List(Of Object)
                    Dim v = System.Enum.GetValues(Info.PropertyType)
                    For Each i In v
                        ret.Add(i)
                    Next
                    Return ret
                Else
                    Select Case Info.PropertyType.Name
                        Case "Boolean"
                            Return New List(Of Object) From {True, False}
                    End Select
                End If

            End If
            Return New List(Of Object)
        End Get
    End Property

    Public ReadOnly Property IsEnum As Boolean
        Get
            If Info IsNot Nothing Then
                If Info.PropertyType.IsEnum Then Return True
                Select Case Info.PropertyType.Name
                    Case "Boolean"
                        Return True
                End Select
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsNotEnum As Boolean
        Get
            Return Not IsEnum
        End Get
    End Property

    ''' <summary>
    ''' Only writable listed primitives and WSPoint get a free-text editor. Enums and Boolean return
    ''' False here because IsEnum routes them to the choice list.
    ''' </summary>
    Public ReadOnly Property IsEditable As Boolean
        Get
            If Info IsNot Nothing Then
                If Info.PropertyType.IsEnum Then Return False
                Select Case Info.PropertyType.Name
                    Case "Int32", "Int16", "Byte", "String", "Single", "Double"
                        Return Info.CanWrite
                    Case "WSPoint"
                        Return Info.CanWrite
                    Case "Boolean"
                        Return False
                End Select
            End If
            Return False
        End Get
    End Property

    Public Shared Function GetProperties(ObjList As IEnumerable(Of Object)) As List(Of PropertyObjectList)

        ' A null or empty input returns Nothing rather than an empty list.
        If ObjList Is Nothing OrElse ObjList.Count = 0 Then Return Nothing

        'Get common type
        Dim CommonType = (From p In ObjList Group By Key = TypeName(p) Into Group Order By -Group.Count Select Group).First.ToList

        Dim ret As List(Of PropertyObjectList) = New List(Of PropertyObjectList)

        ' Properties come from the runtime type of the first kept object, limited to value types
        ' and String.
        Dim Properties = (From p In CommonType.First.GetType.GetProperties
                          Where p.PropertyType.IsValueType OrElse p.PropertyType.Name = "String"
                          Select p)

        ' The "ToString" entry comes first and has no Info, so it compares ToString texts and
        ' cannot be written.
        ret.Add(New PropertyObjectList With
                {
                    .Name = "ToString",
                    .SourceList = CommonType
                })

        For Each itm In Properties
            ' A getter with parameters is an indexer, which cannot be read without an index, so
            ' those properties are skipped.
            Dim count = itm.GetGetMethod.GetParameters.Length
            If count = 0 Then ret.Add(New PropertyObjectList With {.Name = itm.Name, .SourceList = CommonType, .Info = itm})
        Next

        Return ret

    End Function

End Class
