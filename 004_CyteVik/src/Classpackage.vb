' Supplies two pieces of UI support: a one-way WPF binding converter that turns a drawing board
' coordinate unit into its short label, and an undo/redo history for a WSPage kept as in-memory
' serialized snapshots. UndoList holds UndoData streams written by WSPage.Save and reads them back
' with WSPage.Open. It copies the current page's name and Id onto each restored page so the result
' can replace it. Index marks the snapshot the next Undo restores. AddUndoPoint records a snapshot
' and drops any redo tail, while Undo appends the live page once so Redo can return to it.
Imports System.Globalization
Imports System.Windows.Data
Imports Teldatra.CadLib
Imports Teldatra.DrawBoard


Public Class CoordinateUnitToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf value Is WSCDrawBoard.CoordinateEnum Then
            Select Case DirectCast(value, WSCDrawBoard.CoordinateEnum)
                Case WSCDrawBoard.CoordinateEnum.Pixel
                    Return "Px"
                Case WSCDrawBoard.CoordinateEnum.Millimeter
                    Return "mm"
                Case WSCDrawBoard.CoordinateEnum.Inch
                    ' A single double-quote character, used as the inch mark.
                    Return """"
            End Select
        End If

        ' Any other input, including Nothing or an enum value not listed above, falls through to
        ' Nothing.
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Friend Class UndoData
    Inherits IO.MemoryStream

    ''' <summary>
    ''' Set when the snapshot object is created; Time shows it in the current culture's short time
    ''' format.
    ''' </summary>
    Public TimeStamp As DateTime = Now

    Public ReadOnly Property Time As String
        Get
            Return TimeStamp.ToShortTimeString
        End Get

    End Property
End Class

Friend Class UndoList
    Inherits List(Of UndoData)

    ''' <summary>
    ''' -1 means there is nothing to undo; otherwise it is the list position Undo restores next.
    ''' After an Undo, the page on screen matches the entry at Index + 1.
    ''' </summary>
    Private Index As Integer = -1

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Shadows hides List.Clear instead of overriding it, so Index is reset only when Clear is
    ''' called through a reference typed as UndoList.
    ''' </summary>
    Public Shadows Sub Clear()
        MyBase.Clear()
        Index = -1
    End Sub

    Public Sub AddUndoPoint(Page As WSPage)
        If Page Is Nothing Then Exit Sub

        Dim data As New UndoData
        Page.Save(data)

        Dim listCount = Count
        ' A redo tail exists, so everything after Index is discarded: with Count 5 and Index 2,
        ' RemoveRange(3, 2) drops entries 3 and 4.
        If Index + 1 < listCount Then
            RemoveRange(Index + 1, listCount - Index - 1)

        Else

            ' With no redo tail, the oldest entry is dropped once more than 50 are stored: at 51
            ' entries one is removed before adding, giving 51 again.
            If listCount > 50 Then
                RemoveAt(0)

            End If

        End If

        Add(data)
        Index = Count - 1

    End Sub

    Public Function Undo(CurrentPage As WSPage) As WSPage

        If CanExecuteUndo Then

            Dim data As UndoData

            ' At the newest entry the live page has no snapshot yet, so it is appended: with Count
            ' 3 and Index 2 it becomes entry 3, entry 2 is loaded, Index drops to 1, and Redo can
            ' reload entry 3.
            If Index + 1 = Count Then
                data = New UndoData
                CurrentPage.Save(data)
                Add(data)
            End If

            data = Me(Index)
            ' The streams are reused after Save or an earlier Open, so each one is rewound before
            ' reading.
            data.Seek(0, IO.SeekOrigin.Begin)
            Dim result = WSPage.Open(data, CurrentPage.Name)
            result.Id = CurrentPage.Id
            Index -= 1
            Return result

        End If

        Return Nothing

    End Function

    Public Function Redo(CurrentPage As WSPage) As WSPage
        If CanExecuteRedo Then

            Index += 1
            ' Index is advanced first and then the entry after it is loaded; continuing the Undo
            ' trace, Index 1 becomes 2 and entry 3 is opened.
            Dim data As UndoData = Me(Index + 1)
            data.Seek(0, IO.SeekOrigin.Begin)
            Dim Result = WSPage.Open(data, CurrentPage.Name)
            Result.Id = CurrentPage.Id
            Return Result

        End If

        Return Nothing

    End Function

    Public Function Current(CurrentPage As WSPage) As WSPage
        ' Reloads the entry at Index without moving Index.
        If CanExecuteUndo Then
            Dim data = Me(Index)
            data.Seek(0, IO.SeekOrigin.Begin)
            Dim Result = WSPage.Open(data, CurrentPage.Name)
            Result.Id = CurrentPage.Id
            Return Result
        End If
        Return Nothing
    End Function

    Public ReadOnly Property CanExecuteUndo() As Boolean
        Get
            Return Index > -1
        End Get
    End Property

    Public ReadOnly Property CanExecuteRedo() As Boolean
        Get
            ' Redo loads the entry two past Index, so one must exist; after an Undo, the entry at
            ' Index + 1 is the page on screen.
            Return Index < Count - 2
        End Get
    End Property
End Class
