' Tests the reflection-based property rows built by PropertyObject and PropertyObjectList. Text
' written to Value is converted to the property's type, and a failed conversion or a read-only
' property leaves the object unchanged. A row over several objects shows a value only while all of
' them agree. The var-tag helpers parse and replace "<%...>" tags inside a text property.
Imports CyteVik
Imports Xunit

Public Class PropertyObjectTests

    Public Enum Mode
        Off
        Auto
        Manual
    End Enum

    Public Class Sample
        Public Property Count As Integer
        Public Property Text As String
        Public Property Active As Boolean
        Public Property Kind As Mode
        Public Property Factor As Double
        Public Property Scale As Single
        ''' <summary>
        ''' Read-only with a start value of 7, so the test can check that a write through its row is
        ''' ignored and the row is not editable.
        ''' </summary>
        Public ReadOnly Property Fixed As Integer = 7
        ''' <summary>
        ''' The rows include an entry named "ToString" whose Value is this text; the first test
        ''' checks it.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Sample " & Count
        End Function
    End Class

    ''' <summary>
    ''' Single throws when the name is missing or occurs twice, so every lookup also asserts that
    ''' exactly one row has that name.
    ''' </summary>
    Private Shared Function Row(obj As Object, name As String) As PropertyObject
        Return PropertyObject.GetProperties(obj).Single(Function(p) p.Name = name)
    End Function

    <Fact>
    Public Sub ValueTextIsConvertedToThePropertyType()
        Dim s As New Sample
        Row(s, "Count").Value = "42"
        Row(s, "Active").Value = "True"
        Row(s, "Kind").Value = "Manual"
        ' Formatted with the current culture, so the text carries the same decimal separator as
        ' the machine running the test.
        Row(s, "Factor").Value = 2.5.ToString()
        Assert.Equal(42, s.Count)
        Assert.True(s.Active)
        Assert.Equal(Mode.Manual, s.Kind)
        Assert.Equal(2.5, s.Factor)
        Assert.Equal("Sample 42", Row(s, "ToString").Value)
    End Sub

    <Fact>
    Public Sub AListShowsASingleValueOnlyWhileAllItsObjectsShareIt()
        Dim a As New Sample With {.Scale = 1.1F}, b As New Sample With {.Scale = 1.1F}
        ' Built by hand from Info and SourceList; Value is read again on each access, so the
        ' change to b below shows without rebuilding the row.
        Dim Row As New PropertyObjectList With {.Info = GetType(Sample).GetProperty("Scale"), .SourceList = New List(Of Object) From {a, b}}
        Assert.Equal(1.1F.ToString, Row.Value)
        b.Scale = 2
        ' 1.1 and 2 differ, so the row shows no single value.
        Assert.Null(Row.Value)
    End Sub

    <Fact>
    Public Sub UnconvertibleOrReadOnlyValuesLeaveTheObjectUnchanged()
        Dim s As New Sample With {.Count = 3, .Kind = Mode.Auto}
        ' Neither "drei" nor "Unknown" converts, to Integer or to a Mode name.
        Row(s, "Count").Value = "drei"
        Row(s, "Kind").Value = "Unknown"
        Row(s, "Fixed").Value = "9"
        Assert.Equal(3, s.Count)
        Assert.Equal(Mode.Auto, s.Kind)
        Assert.Equal(7, s.Fixed)
        Assert.False(Row(s, "Fixed").IsEditable)
        Assert.True(Row(s, "Kind").IsEnum)
        ' Three entries, one for each of Off, Auto and Manual.
        Assert.Equal(3, Row(s, "Kind").EnumList.Count)
    End Sub

    <Fact>
    Public Sub VarTagHelpersReadAndReplaceTheInnermostTag()
        ' Parameters are split on "|": index 1 is "3", and index 3 lies past the last index, 2, so
        ' it gives Nothing.
        Dim s As New Sample With {.Text = "Motor <%pump|3|left> end"}
        Dim p = Row(s, "Text")
        Assert.Equal("pump|3|left", p.GetVarTag())
        Assert.Equal("3", p.GetVarTagParam(1))
        Assert.Null(p.GetVarTagParam(3))
        Assert.Equal({"pump", "3", "left"}, p.GetVarTagParams())
        ' The whole tag, markers included, is replaced, and the result is written back into the
        ' property.
        Assert.Equal("Motor M1 end", p.ReplaceVarTag("M1"))
        Assert.Equal("Motor M1 end", s.Text)

        ' With two openers the tag starts at the last "<%" before ">", so the outer "<%a" stays as
        ' plain text.
        s.Text = "<%a<%b>"
        Assert.Equal("b", p.GetVarTag())
        Assert.Equal("<%aX", p.ReplaceVarTag("X"))
    End Sub

    <Fact>
    Public Sub TextWithoutTagGivesNothing()
        ' An opener without a closing ">" is no tag, so every helper returns Nothing and the text
        ' is not touched.
        Dim s As New Sample With {.Text = "no tag <% here"}
        Dim p = Row(s, "Text")
        Assert.Null(p.GetVarTag())
        Assert.Null(p.GetVarTagParams())
        Assert.Null(p.ReplaceVarTag("X"))
        Assert.Equal("no tag <% here", s.Text)
    End Sub

    Public Class Node
        Public Property Name As String
        Public Property Parent As Node
        Public Property Child As Node
    End Class

    <Fact>
    Public Sub PropertyTreeSkipsUnsetChildrenAndBackReferences()
        ' A part holding a text whose Parent is that part again.
        Dim part As New Node With {.Name = "part"}
        part.Child = New Node With {.Name = "text", .Parent = part}
        ' root.Child is part, part.Child is text, and text.Parent points back to part; the unset
        ' Parent and Child values and that back reference add no rows.
        Dim tree = PropertyObject.GetPropertyTree(New Node With {.Name = "root", .Child = part})
        ' Only the three name values remain, innermost object first.
        Assert.Equal({"text", "part", "root"}, tree.Select(Function(p) CStr(p.Value)))
    End Sub

End Class

Public Class PropertyObjectListTests

    Private Shared Function Row(objs As IEnumerable(Of Object), name As String) As PropertyObjectList
        Return PropertyObjectList.GetProperties(objs).Single(Function(p) p.Name = name)
    End Function

    <Fact>
    Public Sub SharedValueIsShownOnlyWhenAllAgreeAndWritesGoToAll()
        Dim a As New PropertyObjectTests.Sample With {.Count = 1, .Factor = 1.5}
        Dim b As New PropertyObjectTests.Sample With {.Count = 2, .Factor = 1.5}
        ' The string has none of Sample's properties, yet rows are still found for the two
        ' Samples.
        Dim objs As New List(Of Object) From {a, b, "other type"}
        ' Count is 1 and 2, so the row shows Nothing; Factor is 1.5 in both.
        Assert.Null(Row(objs, "Count").Value)
        Assert.Equal(1.5.ToString(), Row(objs, "Factor").Value)

        Row(objs, "Count").Value = "5"
        Row(objs, "Kind").Value = "Auto"
        Assert.Equal({5, 5}, {a.Count, b.Count})
        Assert.Equal({PropertyObjectTests.Mode.Auto, PropertyObjectTests.Mode.Auto}, {a.Kind, b.Kind})
        Assert.Equal(5, Row(objs, "Count").Value)
    End Sub

    <Fact>
    Public Sub BadTextWritesNothingAndAnEmptyListHasNoRows()
        Dim a As New PropertyObjectTests.Sample With {.Count = 1}
        Dim objs As New List(Of Object) From {a}
        Row(objs, "Count").Value = "x"
        Assert.Equal(1, a.Count)
        ' An empty list gives Nothing rather than an empty sequence.
        Assert.Null(PropertyObjectList.GetProperties(New List(Of Object)))
    End Sub

End Class
