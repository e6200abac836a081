''' <summary>
''' The editor's command line: Return runs the typed lines in the current interpreter, one command
''' a line, and hands each result to Output. Up and Down walk through the lines run before.
''' </summary>
Public Class CmdLine
    Inherits TextBox
    Implements ComponentModel.INotifyPropertyChanged

    Private m_Interpreter As InterpreterBase
    Private m_History As New List(Of String)
    Private m_HistoryIndex As Integer

    Public Event Output(Text As String)

    ''' <summary>
    ''' Raised for Interpreter, so the editor's interpreter button shows the new name.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property Interpreter As InterpreterBase
        Get
            Return m_Interpreter
        End Get
    End Property

    ''' <summary>
    ''' The names of the interpreters: InterpreterBase and the classes of the compiled scripts
    ''' that derive from it.
    ''' </summary>
    Public Shared Function GetInterpreterNames(Compiler As Compiler) As List(Of String)
        Dim Names As New List(Of String) From {GetType(InterpreterBase).Name}
        If Compiler IsNot Nothing AndAlso Compiler.Result IsNot Nothing AndAlso Not Compiler.Result.Errors.HasErrors Then
            Names.AddRange(From t In Compiler.Result.CompiledAssembly.GetTypes
                           Where GetType(InterpreterBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract Select t.Name)
        End If
        Return Names
    End Function

    ''' <summary>
    ''' Starts the interpreter of that name; the data context of the old one is kept. An unknown
    ''' name throws an ArgumentException and leaves the old interpreter in place.
    ''' </summary>
    Public Sub SetInterpreter(Name As String, Compiler As Compiler)
        Dim NewInterpreter As InterpreterBase = Nothing
        If Name = GetType(InterpreterBase).Name Then
            NewInterpreter = New InterpreterBase
        ElseIf Compiler IsNot Nothing AndAlso Compiler.Result IsNot Nothing AndAlso Not Compiler.Result.Errors.HasErrors Then
            Dim T As Type = Compiler.Result.CompiledAssembly.GetTypes.FirstOrDefault(Function(x) x.Name = Name AndAlso GetType(InterpreterBase).IsAssignableFrom(x))
            If T IsNot Nothing Then NewInterpreter = DirectCast(Activator.CreateInstance(T), InterpreterBase)
        End If
        If NewInterpreter Is Nothing Then Throw New ArgumentException("Der Interpreter '" & Name & "' ist nicht vorhanden.")
        If m_Interpreter IsNot Nothing Then NewInterpreter.DataContext = m_Interpreter.DataContext
        m_Interpreter = NewInterpreter
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Interpreter)))
    End Sub

    ''' <summary>
    ''' Runs the lines one after the other; a failing command is reported and ends the run.
    ''' </summary>
    Public Sub Execute(Lines As String)
        If m_Interpreter Is Nothing OrElse Lines Is Nothing Then Exit Sub
        For Each Line In Lines.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Try
                RaiseEvent Output(m_Interpreter.Execute(Line))
            Catch ex As Exception
                RaiseEvent Output(Line & ": " & ex.Message)
                Exit For
            End Try
        Next
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        Select Case e.Key
            Case Key.Return
                ' Shift+Return starts a new line of a multi-line input.
                If Keyboard.Modifiers = ModifierKeys.Shift Then Exit Select
                If Text.Trim.Length > 0 Then
                    m_History.Add(Text)
                    m_HistoryIndex = m_History.Count
                    Execute(Text)
                    Clear()
                End If
                e.Handled = True
            Case Key.Up
                If m_HistoryIndex > 0 Then
                    m_HistoryIndex -= 1
                    Text = m_History(m_HistoryIndex)
                    CaretIndex = Text.Length
                End If
                e.Handled = True
            Case Key.Down
                If m_HistoryIndex < m_History.Count - 1 Then
                    m_HistoryIndex += 1
                    Text = m_History(m_HistoryIndex)
                    CaretIndex = Text.Length
                End If
                e.Handled = True
        End Select
        MyBase.OnPreviewKeyDown(e)
    End Sub

End Class
