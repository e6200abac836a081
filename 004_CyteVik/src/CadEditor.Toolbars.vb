' Holds the CAD editor's toolbar model as objects a WPF view can bind to. Bars keeps three
' observable lists (commands, macros and parts) and one visibility value per list. Each visibility
' setter raises PropertyChanged only when the value actually changes. Command items form a tree
' through the generic base, whose HasChildren notification follows changes to its child
' collection. The parameterless Load builds the default file path and passes it to the Load
' overload that takes a path.
Imports System.Threading.Tasks
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports netDxf


Partial Public Class CadEditor
    Inherits WindowBase

    Private _contentLoaded As Boolean

#Region "Toolbar"
    <Serializable>
    Partial Public Class Bars
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Generic base for tree-shaped toolbar items, where T is the child type, so Command nests
        ''' further Commands.
        ''' </summary>
        Public Class ToolbarItemBase(Of T)
            Implements INotifyPropertyChanged

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            ''' <summary>
            ''' WithEvents lets the Handles clause below subscribe to CollectionChanged; the field
            ''' is never reassigned, so that subscription lasts for the item's lifetime.
            ''' </summary>
            Private WithEvents m_Children As New ObservableCollection(Of T)

            Public ReadOnly Property HasChildren As Boolean
                Get
                    ' Any() on an empty collection returns False, so a newly created item reports
                    ' no children.
                    Return m_Children.Any()
                End Get
            End Property

            Public ReadOnly Property Children As ObservableCollection(Of T)
                Get
                    Return m_Children
                End Get
            End Property

            Private Sub m_Children_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles m_Children.CollectionChanged
                ' HasChildren has no backing field, so every add, remove, replace, move or reset
                ' must announce it here for bindings to re-read it; the event fires even when the
                ' value did not change.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChildren"))
            End Sub

            ''' <summary>
            ''' When no argument is passed, CallerMemberName fills Name with the calling member's
            ''' name.
            ''' </summary>
            Protected Sub RaisePropertyChanged(<CallerMemberName> Optional Name As String = "")
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
            End Sub
        End Class

        <Serializable>
        Partial Public Class Command
            Inherits ToolbarItemBase(Of Command)

            Private m_Name As String
            Private m_Text As String

            Public Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' These are auto-properties, so assigning a new list raises no PropertyChanged, unlike the
        ''' visibility properties below.
        ''' </summary>
        Public Property CmdList As New ObservableCollection(Of Command)
        Public Property MacroList As New ObservableCollection(Of MultiPage.DBMacro)
        Public Property PartList As New ObservableCollection(Of Part)

        Private m_CmdVisibility As Visibility = Windows.Visibility.Visible
        Public Property CmdVisibility As Visibility
            Get
                Return m_CmdVisibility
            End Get
            Set(value As Visibility)
                ' An equal value returns early, so assigning the current visibility raises no
                ' event.
                If value <> m_CmdVisibility Then
                    m_CmdVisibility = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CmdVisibility"))
                End If
            End Set
        End Property

        Private m_MacroVisibility As Visibility = Windows.Visibility.Visible
        Public Property MacroVisibility As Visibility
            Get
                Return m_MacroVisibility
            End Get
            Set(value As Visibility)
                If value <> m_MacroVisibility Then
                    m_MacroVisibility = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MacroVisibility"))
                End If
            End Set
        End Property

        Private m_PartVisibility As Visibility = Windows.Visibility.Visible
        Public Property PartVisibility As Visibility
            Get
                Return m_PartVisibility
            End Get
            Set(value As Visibility)
                If value <> m_PartVisibility Then
                    m_PartVisibility = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PartVisibility"))
                End If
            End Set
        End Property

        Public Shared Function Load() As Task(Of Bars)
            ' The default file is editortoolbars.xml, resolved relative to Config.ApplicationPath.
            Return Load(IO.Path.Combine(Config.ApplicationPath, "editortoolbars.xml"))
        End Function
    End Class
#End Region
End Class
