' Defines the editor's shared set of routed UI commands, each pairing a German display text with a
' command name and an owner type, and exposes each one through a read-only shared property.
' Callers always receive the same instance per command, so bindings and command sources compare
' against one object. The shared constructor then attaches keyboard gestures to some of the
' commands. Visual Basic runs the shared field initializers before the body of Shared Sub New, so
' every field already holds its command when gestures are added, and all of this completes before
' any member of the class is first used.
Imports System.Windows.Input

Public Class CadEditorCommands

#Region "Commands"

    ''' <summary>
    ''' Arguments are the text shown to the user, then the command Name, then the owner type
    ''' recorded with the command; every command below follows this pattern and is owned by
    ''' CadEditor unless noted otherwise.
    ''' </summary>
    Private Shared m_NewWindow As New RoutedUICommand("Leeres Fenster", "NewWindow", GetType(CadEditor))
    ''' <summary>
    ''' The getter only returns the shared field, so repeated reads from anywhere yield the
    ''' identical command object rather than a new one.
    ''' </summary>
    Public Shared ReadOnly Property NewWindow As RoutedUICommand
        Get
            Return m_NewWindow
        End Get
    End Property

    Private Shared m_Previous As New RoutedUICommand("Gehe zur vorherigen Seite", "PreviousPage", GetType(CadEditor))
    Public Shared ReadOnly Property Previous As RoutedUICommand
        Get
            Return m_Previous
        End Get
    End Property

    Private Shared m_Next As New RoutedUICommand("Gehe zur nächsten Seite", "NextPage", GetType(CadEditor))
    ''' <summary>
    ''' Next is a Visual Basic keyword, so the declaration needs brackets; qualified access such as
    ''' CadEditorCommands.Next works without them.
    ''' </summary>
    Public Shared ReadOnly Property [Next] As RoutedUICommand
        Get
            Return m_Next
        End Get
    End Property

    ''' <summary>
    ''' The Id commands receive Ctrl-modified page keys in the shared constructor, which keeps them
    ''' apart from the unmodified page navigation bound to Previous and Next.
    ''' </summary>
    Private Shared m_PreviousId As New RoutedUICommand("Gehe zur vorherigen Id", "PreviousId", GetType(CadEditor))
    Public Shared ReadOnly Property PreviousId As RoutedUICommand
        Get
            Return m_PreviousId
        End Get
    End Property

    Private Shared m_NextId As New RoutedUICommand("Gehe zur nächsten Id", "NextId", GetType(CadEditor))
    Public Shared ReadOnly Property NextId As RoutedUICommand
        Get
            Return m_NextId
        End Get
    End Property

    Private Shared m_First As New RoutedUICommand("erste Seite", "FirstPage", GetType(CadEditor))
    Public Shared ReadOnly Property First As RoutedUICommand
        Get
            Return m_First
        End Get
    End Property

    Private Shared m_Last As New RoutedUICommand("letzte Seite", "LastPage", GetType(CadEditor))
    Public Shared ReadOnly Property Last As RoutedUICommand
        Get
            Return m_Last
        End Get
    End Property

    Private Shared m_Goto As New RoutedUICommand("Gehe zu...", "GotoPage", GetType(CadEditor))
    ''' <summary>
    ''' Goto is also a keyword, hence the brackets; the command's Name is GotoPage, not Goto.
    ''' </summary>
    Public Shared ReadOnly Property [Goto] As RoutedUICommand
        Get
            Return m_Goto
        End Get
    End Property

    ''' <summary>
    ''' Execute is the command that receives the ten Ctrl+digit gestures in the shared constructor.
    ''' </summary>
    Private Shared m_Execute As New RoutedUICommand("Ausführen", "Execute", GetType(CadEditor))
    Public Shared ReadOnly Property Execute As RoutedUICommand
        Get
            Return m_Execute
        End Get
    End Property

    Private Shared m_SetMouseTool As New RoutedUICommand("Werkzeug auswählen", "SetMouseTool", GetType(CadEditor))
    Public Shared ReadOnly Property SetMouseTool As RoutedUICommand
        Get
            Return m_SetMouseTool
        End Get
    End Property

    Private Shared m_UpdateVariables As New RoutedUICommand("Variablen übernehmen", "UpdateVariables", GetType(CadEditor))
    Public Shared ReadOnly Property UpdateVariables As RoutedUICommand
        Get
            Return m_UpdateVariables
        End Get
    End Property

    Private Shared m_TakeSnapshot As New RoutedUICommand("Snapshot anfertigen", "TakeSnapshot", GetType(CadEditor))
    Public Shared ReadOnly Property TakeSnapshot As RoutedUICommand
        Get
            Return m_TakeSnapshot
        End Get
    End Property

    Private Shared m_RestoreSnapshot As New RoutedUICommand("Snapshot wiederherstellen...", "RestoreSnapshot", GetType(CadEditor))
    Public Shared ReadOnly Property RestoreSnapshot As RoutedUICommand
        Get
            Return m_RestoreSnapshot
        End Get
    End Property

    Private Shared m_MoveDataPoints As New RoutedUICommand("SPS-Datenpunkte schieben...", "MoveDataPoints", GetType(CadEditor))
    Public Shared ReadOnly Property MoveDataPoints As RoutedUICommand
        Get
            Return m_MoveDataPoints
        End Get
    End Property

    Private Shared m_ImportImage As New RoutedUICommand("Grafik importieren...", "ImportImage", GetType(CadEditor))
    Public Shared ReadOnly Property ImportImage As RoutedUICommand
        Get
            Return m_ImportImage
        End Get
    End Property

    Private Shared m_CreatePdfFromPage As New RoutedUICommand("Aktuelle Seite als Pdf exportieren...", "CreatePdfFromPage", GetType(CadEditor))
    Public Shared ReadOnly Property CreatePdfFromPage As RoutedUICommand
        Get
            Return m_CreatePdfFromPage
        End Get
    End Property

    Private Shared m_CreatePdf As New RoutedUICommand("Aktuelles Projekt als Pdf exportieren...", "CreatePdf", GetType(CadEditor))
    Public Shared ReadOnly Property CreatePdf As RoutedUICommand
        Get
            Return m_CreatePdf
        End Get
    End Property

    Private Shared m_CreateEMail As New RoutedUICommand("Aktuelles Projekt per E-Mail versenden...", "CreateEMail", GetType(CadEditor))
    Public Shared ReadOnly Property CreateEMail As RoutedUICommand
        Get
            Return m_CreateEMail
        End Get
    End Property

    Private Shared m_PrintPage As New RoutedUICommand("Aktuelle Seite / Markierung drucken", "PrintPage", GetType(CadEditor))
    Public Shared ReadOnly Property PrintPage As RoutedUICommand
        Get
            Return m_PrintPage
        End Get
    End Property

    Private Shared m_Print As New RoutedUICommand("Projekt drucken", "Print", GetType(CadEditor))
    Public Shared ReadOnly Property Print As RoutedUICommand
        Get
            Return m_Print
        End Get
    End Property


    ''' <summary>
    ''' The Name given here is InsertPage, and MovePageBackward below uses RemovePage, so anything
    ''' identifying these commands by their Name string sees those values rather than the property
    ''' names.
    ''' </summary>
    Private Shared m_MovePageForward As New RoutedUICommand("Diese Seite nach rechts schieben", "InsertPage", GetType(CadEditor))
    Public Shared ReadOnly Property MovePageForward As RoutedUICommand
        Get
            Return m_MovePageForward
        End Get
    End Property

    Private Shared m_MovePageBackward As New RoutedUICommand("Diese Seite nach links schieben", "RemovePage", GetType(CadEditor))
    Public Shared ReadOnly Property MovePageBackward As RoutedUICommand
        Get
            Return m_MovePageBackward
        End Get
    End Property

    Private Shared m_MovePageTo As New RoutedUICommand("Diese Seite zur Position schieben", "MovePageTo", GetType(CadEditor))
    Public Shared ReadOnly Property MovePageTo As RoutedUICommand
        Get
            Return m_MovePageTo
        End Get
    End Property

    ''' <summary>
    ''' CreateNew and Duplicate get Ctrl+N and Ctrl+D respectively in the shared constructor.
    ''' </summary>
    Private Shared m_CreateNew As New RoutedUICommand("Neue Seite rechts", "CreateNew", GetType(CadEditor))
    Public Shared ReadOnly Property CreateNew As RoutedUICommand
        Get
            Return m_CreateNew
        End Get
    End Property

    Private Shared m_Duplicate As New RoutedUICommand("Diese Seite duplizieren...", "Duplicate", GetType(CadEditor))
    Public Shared ReadOnly Property Duplicate As RoutedUICommand
        Get
            Return m_Duplicate
        End Get
    End Property


    Private Shared m_RenameId As New RoutedUICommand("Bezugname ersetzen...", "RenameId", GetType(CadEditor))
    Public Shared ReadOnly Property RenameId As RoutedUICommand
        Get
            Return m_RenameId
        End Get
    End Property

    Private Shared m_CheckOut As New RoutedUICommand("Projekt zum USB-Stick kopieren", "CheckOut", GetType(CadEditor))
    Public Shared ReadOnly Property CheckOut As RoutedUICommand
        Get
            Return m_CheckOut
        End Get
    End Property


    Private Shared m_ShowHelp As New RoutedUICommand("Hilfe anzeigen...", "ShowHelp", GetType(CadEditor))
    Public Shared ReadOnly Property ShowHelp As RoutedUICommand
        Get
            Return m_ShowHelp
        End Get
    End Property

    Private Shared m_ExportToZip As New RoutedUICommand("Projekt zum Desktop(Zip) exportieren", "ExportToZip", GetType(CadEditor))
    Public Shared ReadOnly Property ExportToZip As RoutedUICommand
        Get
            Return m_ExportToZip
        End Get
    End Property

    Private Shared m_ImportFromZip As New RoutedUICommand("Projekt von Zip-Datei importieren...", "ImportFromZip", GetType(CadEditor))
    Public Shared ReadOnly Property ImportFromZip As RoutedUICommand
        Get
            Return m_ImportFromZip
        End Get
    End Property

    Private Shared m_OpenFileExplorer As New RoutedUICommand("Zeichnungsdateien anzeigen...", "OpenFileExplorer", GetType(CadEditor))
    Public Shared ReadOnly Property OpenFileExplorer As RoutedUICommand
        Get
            Return m_OpenFileExplorer
        End Get
    End Property

    Private Shared m_RenameWireText As New RoutedUICommand("Leitungsquerverweis umbenennen... >>", "RenameWireText", GetType(CadEditor))
    Public Shared ReadOnly Property RenameWireText As RoutedUICommand
        Get
            Return m_RenameWireText
        End Get
    End Property


    Private Shared m_AddMarkedPages As New RoutedUICommand("Markierte Seiten hinzufügen...", "AddMarkedPages", GetType(CadEditor))
    Public Shared ReadOnly Property AddMarkedPages As RoutedUICommand
        Get
            Return m_AddMarkedPages
        End Get
    End Property

    Private Shared m_OpenProjectFile As New RoutedUICommand("Projektdatei öffnen...", "OpenProjectFile", GetType(CadEditor))
    Public Shared ReadOnly Property OpenProjectFile As RoutedUICommand
        Get
            Return m_OpenProjectFile
        End Get
    End Property

    Private Shared m_ShowForum As New RoutedUICommand("Forum öffnen...", "ShowForum", GetType(CadEditor))
    Public Shared ReadOnly Property ShowForum As RoutedUICommand
        Get
            Return m_ShowForum
        End Get
    End Property

    ''' <summary>
    ''' SetByte is the only command in this class whose owner type is PLCDPMover instead of
    ''' CadEditor.
    ''' </summary>
    Private Shared m_SetByte As New RoutedUICommand("SPS-Byte setzen...", "SetByte", GetType(PLCDPMover))
    Public Shared ReadOnly Property SetByte As RoutedUICommand
        Get
            Return m_SetByte
        End Get
    End Property

    ''' <summary>
    ''' Stretch and Shrink form a pair bound to Alt with the right and left arrow keys.
    ''' </summary>
    Private Shared m_Stretch As New RoutedUICommand("Auseinanderziehen", "Stretch", GetType(CadEditor))
    Public Shared ReadOnly Property Stretch As RoutedUICommand
        Get
            Return m_Stretch
        End Get
    End Property

    Private Shared m_Shrink As New RoutedUICommand("Zusammenschieben", "Shrink", GetType(CadEditor))
    Public Shared ReadOnly Property Shrink As RoutedUICommand
        Get
            Return m_Shrink
        End Get
    End Property

    ''' <summary>
    ''' The last command defined here; its gesture, Ctrl+L, is also the last one added in the shared
    ''' constructor.
    ''' </summary>
    Private Shared m_OpenLabelCreator As New RoutedUICommand("DXF Label Creator öffnen...", "OpenLabelCreator", GetType(CadEditor))
    Public Shared ReadOnly Property OpenLabelCreator As RoutedUICommand
        Get
            Return m_OpenLabelCreator
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs once before the first use of any shared member, so the gestures are in place before any
    ''' command property is read; InputGestures of a routed command apply wherever the command is
    ''' bound, without separate input bindings per window.
    ''' </summary>
    Shared Sub New()
        ' Key.Prior and Key.Next are the page-up and page-down keys; the plain and the Shift
        ' variants both map to the same page command, so holding Shift gives the same navigation.
        m_Previous.InputGestures.Add(KeyExtension.LocalizedKey(Key.Prior, ModifierKeys.None))
        m_Previous.InputGestures.Add(KeyExtension.LocalizedKey(Key.Prior, ModifierKeys.Shift))
        m_Next.InputGestures.Add(KeyExtension.LocalizedKey(Key.Next, ModifierKeys.None))
        m_Next.InputGestures.Add(KeyExtension.LocalizedKey(Key.Next, ModifierKeys.Shift))
        ' With Ctrl held, the same page keys step through Ids instead of pages.
        m_PreviousId.InputGestures.Add(KeyExtension.LocalizedKey(Key.Prior, ModifierKeys.Control))
        m_NextId.InputGestures.Add(KeyExtension.LocalizedKey(Key.Next, ModifierKeys.Control))
        ' Home and End without modifiers jump to the first and last page.
        m_First.InputGestures.Add(KeyExtension.LocalizedKey(Key.Home, ModifierKeys.None))
        m_Last.InputGestures.Add(KeyExtension.LocalizedKey(Key.End, ModifierKeys.None))
        ' All ten Ctrl+digit combinations, Ctrl+1 through Ctrl+9 and Ctrl+0, go to one command, so
        ' the command object itself carries no record of which digit triggered it. These use plain
        ' KeyGesture rather than KeyExtension.LocalizedKey.
        m_Execute.InputGestures.Add(New KeyGesture(Key.D1, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D2, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D3, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D4, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D5, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D6, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D7, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D8, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D9, ModifierKeys.Control))
        m_Execute.InputGestures.Add(New KeyGesture(Key.D0, ModifierKeys.Control))
        ' Ctrl+P is tied to printing the current page or selection, not to the whole-project Print
        ' command, which has no gesture here.
        m_PrintPage.InputGestures.Add(KeyExtension.LocalizedKey(Key.P, ModifierKeys.Control))
        ' Both page-move gestures use the Oem102 key with an explicit display string, so the
        ' shortcut text shown to the user is the given German text rather than one generated from
        ' the key name. Ctrl+Shift moves the page forward and Ctrl alone moves it backward.
        m_MovePageForward.InputGestures.Add(New KeyGesture(Key.Oem102, ModifierKeys.Control Or ModifierKeys.Shift, "Strg+Umschalttaste+>"))
        m_MovePageBackward.InputGestures.Add(New KeyGesture(Key.Oem102, ModifierKeys.Control, "Strg+<"))
        ' Created through KeyExtension.LocalizedKey like the navigation and print gestures, unlike
        ' the plain KeyGesture calls used for digits, function keys and arrows.
        m_CreateNew.InputGestures.Add(KeyExtension.LocalizedKey(Key.N, ModifierKeys.Control))
        m_Duplicate.InputGestures.Add(KeyExtension.LocalizedKey(Key.D, ModifierKeys.Control))
        ' F1 and F11 are bound without modifiers as plain KeyGesture objects, opening help and the
        ' drawing-file view.
        m_ShowHelp.InputGestures.Add(New KeyGesture(Key.F1))
        m_OpenFileExplorer.InputGestures.Add(New KeyGesture(Key.F11))
        m_AddMarkedPages.InputGestures.Add(KeyExtension.LocalizedKey(Key.I, ModifierKeys.Control))
        ' Alt with the arrow keys is used only by Stretch and Shrink, so these do not collide with
        ' the Ctrl and unmodified navigation gestures above.
        m_Stretch.InputGestures.Add(New KeyGesture(Key.Right, ModifierKeys.Alt))
        m_Shrink.InputGestures.Add(New KeyGesture(Key.Left, ModifierKeys.Alt))
        ' Any new command needing a shortcut gets its gesture added in this constructor, after the
        ' field has been initialized above.
        m_OpenLabelCreator.InputGestures.Add(KeyExtension.LocalizedKey(Key.L, ModifierKeys.Control))
    End Sub

End Class
