' Keeps row view models in an observable collection and re-raises each row's property changes as
' the collection's own PropertyChanged, so bindings to Dirty can refresh. Add, AddRange, Remove
' and Clear attach or detach that forwarding handler; because they shadow rather than override,
' calls through a base-class or interface reference skip the wiring. Save gathers every row's
' table rows and writes them on a worker thread behind a wait cursor and a re-entry guard.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Input

Public Class XLProjectCollector
    Inherits ObservableCollection(Of TableRowViewModel)

    Private m_Saving As Boolean

    ''' <summary>
    ''' Passes the row's event args on unchanged, so listeners see the row's property name as if the
    ''' collection had raised it.
    ''' </summary>
    Private Sub Notify(sender As Object, e As PropertyChangedEventArgs)
        OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Add Item and also hook up INotifyPropertyChanged
    ''' </summary>
    ''' <param name = "Item"></param>
    ''' <remarks></remarks>
    Public Shadows Sub Add(ByVal Item As TableRowViewModel)
        MyBase.Add(Item)
        AddHandler Item.PropertyChanged, AddressOf Notify
    End Sub
    ''' <summary>
    ''' Add Items and also hook up INotifyPropertyChanged
    ''' </summary>
    ''' <param name = "Items"></param>
    ''' <remarks></remarks>
    Public Sub AddRange(ByVal Items As IEnumerable(Of TableRowViewModel))
        For Each Item As TableRowViewModel In Items
            MyBase.Add(Item)
            AddHandler Item.PropertyChanged, AddressOf Notify
        Next
    End Sub

    ''' <summary>
    ''' Clear Items and also release INotifyPropertyChanged eventhandler
    ''' </summary>
    ''' <remarks></remarks>
    Public Shadows Sub Clear()
        ' Handlers are detached before MyBase.Clear, since afterwards Items is empty and the loop
        ' would find nothing.
        For Each Item As TableRowViewModel In Items
            RemoveHandler Item.PropertyChanged, AddressOf Notify
        Next
        MyBase.Clear()
        ' Raised because an empty collection reports Dirty as False.
        OnPropertyChanged(New PropertyChangedEventArgs("Dirty"))
    End Sub
    ''' <summary>
    ''' Remove item and also release INotifyPropertyChanged eventhandler
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <remarks></remarks>
    Public Shadows Sub Remove(ByVal Item As TableRowViewModel)
        MyBase.Remove(Item)
        RemoveHandler Item.PropertyChanged, AddressOf Notify
        OnPropertyChanged(New PropertyChangedEventArgs("Dirty"))
    End Sub

    Public ReadOnly Property Dirty As Boolean
        Get
            ' Starts from False and ORs in each row; once one row is dirty, OrElse stops reading
            ' Dirty on the rest, and an empty collection gives False.
            Return Me.Aggregate(False, Function(IsDirty As Boolean, Item As TableRowViewModel) IsDirty OrElse Item.Dirty)
        End Get
    End Property

    Public Async Function Save() As Task(Of Int32)
        ' A call made while a save is running returns 0 at once.
        If m_Saving = True Then Return 0
        Mouse.OverrideCursor = Cursors.Wait
        m_Saving = True
        Dim List As New List(Of TableRow)
        Dim ErrorText As String = "Liste konnte nicht gespeichert werden!"
        ' Rows are flattened on the calling thread before Task.Run, so the worker only reads this
        ' list.
        For Each entry As TableRowViewModel In Me
            List.AddRange(entry.List)
        Next
        Dim Result = Await Task.Run(Function()
                                        Dim SaveResult As Integer
                                        Try
                                            SaveResult = XLProjectData.SavePartLists(List)
                                        Catch ex As Exception
                                            ' The lambda shares ErrorText with the outer method,
                                            ' so the exception message replaces the default text
                                            ' shown afterwards.
                                            ErrorText = ex.Message
                                            SaveResult = -1
                                        End Try
                                        Return SaveResult
                                    End Function)
        Mouse.OverrideCursor = Nothing
        m_Saving = False
        ' -1 marks failure; any other value is what SavePartLists returned.
        If Result = -1 Then
            MsgBox(ErrorText, MsgBoxStyle.Critical, "Fehler beim Speichern")
        End If
        Return Result
    End Function

End Class
