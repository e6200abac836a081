' Defines shared WPF routed commands for the page operations of the file explorer, so menus,
' buttons and key bindings all refer to the same command instances. A CommandBinding registered on
' an element can then handle any of them. Each command is created once in a shared field and
' exposed through a read-only property. The shared constructor runs before first access and adds
' the only default key gesture, F5 for Refresh.
Imports System.Windows.Input
Public Class FileExplorerCommands
	''' <summary>
	''' The first argument is the German label that bound menu items display. The second is the
	''' command name, and the owner type ties the command to FileExplorer.
	''' </summary>
	Private Shared m_MoveBack As New RoutedUICommand("um 1 Seite nach vorn verschieben", "MoveBack", GetType(FileExplorer))
	Private Shared m_MoveForward As New RoutedUICommand("um 1 Seite nach hinten verschieben", "MoveForward", GetType(FileExplorer))
	Private Shared m_MoveTo As New RoutedUICommand("Verschieben nach...", "MoveTo", GetType(FileExplorer))
	Private Shared m_CopyTo As New RoutedUICommand("Kopieren nach...", "CopyTo", GetType(FileExplorer))
	Private Shared m_CopyToMultiple As New RoutedUICommand("Mehrfach Kopieren nach...", "CopyToMultiple", GetType(FileExplorer))
	Private Shared m_CopyToRange As New RoutedUICommand("In Bereich kopieren...", "CopyToRange", GetType(FileExplorer))
	''' <summary>
	''' No gesture is attached here or in the shared constructor, so Delete reacts to no key unless
	''' some element adds its own InputBinding.
	''' </summary>
	Private Shared m_Delete As New RoutedUICommand("Seiten löschen", "Delete", GetType(FileExplorer))
	Private Shared m_Open As New RoutedUICommand("Öffnen", "Open", GetType(FileExplorer))
	Private Shared m_Create As New RoutedUICommand("Leere Seite erzeugen", "Create", GetType(FileExplorer))
	Private Shared m_Print As New RoutedUICommand("Drucken", "Print", GetType(FileExplorer))
	Private Shared m_Mark As New RoutedUICommand("Selektion markieren", "Mark", GetType(FileExplorer))
	Private Shared m_UnMark As New RoutedUICommand("Markierung der Selektion aufheben", "UnMark", GetType(FileExplorer))
	Private Shared m_Pdf As New RoutedUICommand("Pdf erzeugen...", "Pdf", GetType(FileExplorer))
	Private Shared m_Refresh As New RoutedUICommand("Neu laden", "Refresh", GetType(FileExplorer))
	
	''' <summary>
	''' Shared field initializers run before this constructor body, so m_Refresh already exists
	''' here. F5 then triggers Refresh on any element that binds it, with no extra InputBinding
	''' needed.
	''' </summary>
	Shared Sub New()
		m_Refresh.InputGestures.Add(New KeyGesture(Key.F5))
	End Sub
	
	''' <summary>
	''' Each call returns the same instance, and a CommandBinding matches the command instance that
	''' an element invokes.
	''' </summary>
	Public Shared ReadOnly Property MoveBack() As RoutedUICommand
		Get
			Return m_MoveBack
		End Get
	End Property
	Public Shared ReadOnly Property MoveForward() As RoutedUICommand
		Get
			Return m_MoveForward
		End Get
	End Property
	Public Shared ReadOnly Property MoveTo() As RoutedUICommand
		Get
			Return m_MoveTo
		End Get
	End Property
	Public Shared ReadOnly Property CopyTo() As RoutedUICommand
		Get
			Return m_CopyTo
		End Get
	End Property
	Public Shared ReadOnly Property CopyToMultiple() As RoutedUICommand
		Get
			Return m_CopyToMultiple
		End Get
	End Property
	Public Shared ReadOnly Property CopyToRange() As RoutedUICommand
		Get
			Return m_CopyToRange
		End Get
	End Property
	Public Shared ReadOnly Property Delete() As RoutedUICommand
		Get
			Return m_Delete
		End Get
	End Property
	Public Shared ReadOnly Property Open() As RoutedUICommand
		Get
			Return m_Open
		End Get
	End Property
	Public Shared ReadOnly Property Create() As RoutedUICommand
		Get
			Return m_Create
		End Get
	End Property
	Public Shared ReadOnly Property Print() As RoutedUICommand
		Get
			Return m_Print
		End Get
	End Property
	Public Shared ReadOnly Property Mark() As RoutedUICommand
		Get
			Return m_Mark
		End Get
	End Property
	Public Shared ReadOnly Property UnMark() As RoutedUICommand
		Get
			Return m_UnMark
		End Get
	End Property
	Public Shared ReadOnly Property Pdf() As RoutedUICommand
		Get
			Return m_Pdf
		End Get
	End Property
	Public Shared ReadOnly Property Refresh() As RoutedUICommand
		Get
			Return m_Refresh
		End Get
	End Property
End Class
