Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject
Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' The interpreter of the editor's command line. Each public function returning Integer is a
''' command: "Stretch 20" calls Stretch("20"). Scripts may derive their own interpreters from this
''' class; CmdLine lists and starts them by their class name.
''' </summary>
Partial Public Class InterpreterBase

    ''' <summary>
    ''' The drawing board the commands work on.
    ''' </summary>
    Public Property DataContext As Object

    Public Overridable ReadOnly Property InterpreterName As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

    ''' <summary>
    ''' The commands with their descriptions, for the help text.
    ''' </summary>
    Public Function GetCommands() As List(Of String)
        Return (From m In GetCommandMethods() Let d = m.GetCustomAttribute(Of DescriptionAttribute)()
                Select If(d IsNot Nothing, d.Description, m.Name)).ToList
    End Function

    Private Function GetCommandMethods() As IEnumerable(Of MethodInfo)
        Return From m In Me.GetType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
               Where m.ReturnType Is GetType(Integer) AndAlso m.DeclaringType IsNot GetType(Object)
               Order By m.Name
    End Function

    ''' <summary>
    ''' Runs one command line: the first word names the command, the rest is its parameter. A
    ''' parameter of an enum type is read by the member's name; a selection parameter is left
    ''' empty, so the command takes the board's selection. Returns the text for the output.
    ''' </summary>
    Public Function Execute(Line As String) As String
        If String.IsNullOrWhiteSpace(Line) Then Return String.Empty
        Line = Line.Trim
        Dim Space As Integer = Line.IndexOf(" "c)
        Dim Name As String = If(Space < 0, Line, Line.Substring(0, Space))
        Dim Param As String = If(Space < 0, String.Empty, Line.Substring(Space + 1).Trim)

        If Name = "?" OrElse String.Equals(Name, "Help", StringComparison.OrdinalIgnoreCase) Then
            Return String.Join(vbCrLf, GetCommands)
        End If

        Dim Method As MethodInfo = GetCommandMethods.FirstOrDefault(Function(m) String.Equals(m.Name, Name, StringComparison.OrdinalIgnoreCase))
        If Method Is Nothing Then Return "Unbekannter Befehl: " & Name

        Dim Params As ParameterInfo() = Method.GetParameters
        Dim Args(Params.Length - 1) As Object
        For i As Integer = 0 To Params.Length - 1
            Dim PType As Type = Params(i).ParameterType
            If i = 0 AndAlso PType Is GetType(String) Then
                Args(i) = Param
            ElseIf i = 0 AndAlso PType.IsEnum Then
                Try
                    Args(i) = [Enum].Parse(PType, Param, True)
                Catch ex As ArgumentException
                    Return Name & ": ungültiger Wert '" & Param & "' (" & String.Join(", ", [Enum].GetNames(PType)) & ")"
                End Try
            Else
                Args(i) = Nothing
            End If
        Next
        Try
            Return Name & ": " & CInt(Method.Invoke(Me, Args)).ToString
        Catch ex As TargetInvocationException
            Return Name & ": " & ex.InnerException.Message
        End Try
    End Function

    Protected Function GetDrawboard() As WSCDrawBoard
        Dim Drawboard As WSCDrawBoard = TryCast(DataContext, WSCDrawBoard)
        If Drawboard Is Nothing Then Throw New InvalidOperationException("Der Interpreter ist mit keinem Zeichenbrett verbunden.")
        Return Drawboard
    End Function

    ''' <summary>
    ''' The objects selected on the board.
    ''' </summary>
    Protected Function GetSelection() As List(Of ISelectable)
        Return GetDrawboard.ViewModel.LastSelection.ToList
    End Function

    ''' <summary>
    ''' The given objects, or the board's selection when none are given.
    ''' </summary>
    Protected Function GetSource(Source As IEnumerable(Of ISelectable)) As IEnumerable(Of ISelectable)
        If Source IsNot Nothing Then Return Source
        Return GetSelection()
    End Function

    ''' <summary>
    ''' Moves Part from Parts into Found, then every part of Parts that is connected to it: by a
    ''' pin on the same point, or by a selected wire running from one of its pins to a pin of the
    ''' other part. Pins holds the pins of all parts.
    ''' </summary>
    Private Sub FindPartConnections(SelectedObjects As List(Of ISelectable), Parts As List(Of WSPart), Pins As List(Of WSPin), Found As List(Of WSPart), Part As WSPart)
        Parts.Remove(Part)
        Found.Add(Part)

        Dim Points As New List(Of WSPoint)(Part.Pins.Select(Function(p) p.AbsolutePosition))
        ' The far ends of the wires that touch a pin of this part.
        For Each Wire In SelectedObjects.OfType(Of WSWire)()
            If Wire.Points.Any(Function(w) Points.Contains(w)) Then
                Points.AddRange(Wire.Points)
            End If
        Next

        Dim Connected As List(Of WSPart) = (From p In Pins
                                            Where Points.Contains(p.AbsolutePosition)
                                            Let Owner = TryCast(p.Parent, WSPart)
                                            Where Owner IsNot Nothing AndAlso Parts.Contains(Owner)
                                            Select Owner).Distinct.ToList
        For Each Other In Connected
            If Parts.Contains(Other) Then FindPartConnections(SelectedObjects, Parts, Pins, Found, Other)
        Next
    End Sub

End Class
