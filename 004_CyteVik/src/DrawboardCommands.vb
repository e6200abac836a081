' Defines the drawing board's routed UI commands as shared instances, each created with a German
' display text, a command name and WSCDrawBoard as owner type. The shared constructor then
' attaches keyboard shortcuts to 18 of the 44 commands. The rest carry no gesture of their own.
' Read-only shared properties hand out the same instances every time, so a command referenced from
' XAML and one handled in code compare equal by reference. Nothing here executes a command: as
' with any WPF routed command, the work happens in CommandBinding handlers registered on the
' elements that respond.
Imports System.Windows.Input

''' <summary>
''' Holds only shared state and has no instance members, so it is used purely through its shared
''' properties.
''' </summary>
Public Class DrawboardCommands
    ''' <summary>
    ''' Constructor arguments are display text, command name and owner type. All names given here
    ''' are distinct, while several display texts repeat.
    ''' </summary>
    Private Shared m_SetZero As RoutedUICommand = New RoutedUICommand("Nullpunkt setzen", "SetZero", GetType(WSCDrawBoard))
    ''' <summary>
    ''' Some command names differ from their field names (Grid, Snap, and later SmartScreen and
    ''' "Rotate right"), so code that looks a command up by Name must use the string given here, not
    ''' the property name.
    ''' </summary>
    Private Shared m_ToggleGrid As RoutedUICommand = New RoutedUICommand("Raster ein/aus", "Grid", GetType(WSCDrawBoard))
    Private Shared m_ToggleSnapSize As RoutedUICommand = New RoutedUICommand("Fang ein/aus", "Snap", GetType(WSCDrawBoard))
    Private Shared m_ToggleAutoConnect As RoutedUICommand = New RoutedUICommand("Auto-Verbinden ein/aus", "AutoConnect", GetType(WSCDrawBoard))
    ''' <summary>
    ''' Edit and PropertyEdit share F2 as base key, told apart by the Shift modifier in the shared
    ''' constructor.
    ''' </summary>
    Private Shared m_Edit As RoutedUICommand = New RoutedUICommand("Bauteil editieren...", "Edit", GetType(WSCDrawBoard))
    Private Shared m_PropertyEdit As RoutedUICommand = New RoutedUICommand("Objekt editieren...", "PropertyEdit", GetType(WSCDrawBoard))
    ''' <summary>
    ''' SetArticle and SetArticlePopup show identical text and only SetArticle gets a shortcut
    ''' (F12), so the two are distinguished by instance, not by what the user sees.
    ''' </summary>
    Private Shared m_SetArticle As RoutedUICommand = New RoutedUICommand("Artikel auswählen...", "SetArticle", GetType(WSCDrawBoard))
    Private Shared m_SetArticlePopup As RoutedUICommand = New RoutedUICommand("Artikel auswählen...", "SetArticlePopup", GetType(WSCDrawBoard))
    ''' <summary>
    ''' Shows the same text as Paste further down, yet the Insert key gesture is attached to Paste,
    ''' not to this command.
    ''' </summary>
    Private Shared m_Insert As RoutedUICommand = New RoutedUICommand("Einfügen", "Insert", GetType(WSCDrawBoard))
    Private Shared m_LoadPart As RoutedUICommand = New RoutedUICommand("Symbol laden...", "LoadPart", GetType(WSCDrawBoard))
    Private Shared m_AddUndoPoint As RoutedUICommand = New RoutedUICommand("Sicherungspunkt hinzufügen", "AddUndoPoint", GetType(WSCDrawBoard))
    Private Shared m_SelectAllNoFrame As RoutedUICommand = New RoutedUICommand("Alles ohne Rahmen markieren", "SelectAllNoFrame", GetType(WSCDrawBoard))
    Private Shared m_ShowToolBox As RoutedUICommand = New RoutedUICommand("Infofenster...", "ShowToolBox", GetType(WSCDrawBoard))
    ''' <summary>
    ''' Only the all-pages variant, DrawAllTargets, receives a shortcut (Ctrl+Q).
    ''' </summary>
    Private Shared m_DrawWireTargets As RoutedUICommand = New RoutedUICommand("Querverweise diese Seite", "DrawWireTargets", GetType(WSCDrawBoard))
    Private Shared m_DrawAllTargets As RoutedUICommand = New RoutedUICommand("Querverweise alle Seiten", "DrawAllTargets", GetType(WSCDrawBoard))
    ''' <summary>
    ''' The left-turn command has Ctrl+R; the right-turn RotateCW has no shortcut.
    ''' </summary>
    Private Shared m_Rotate As RoutedUICommand = New RoutedUICommand("90° links Rotieren", "Rotate", GetType(WSCDrawBoard))
    Private Shared m_RotateCW As RoutedUICommand = New RoutedUICommand("90° rechts Rotieren", "Rotate right", GetType(WSCDrawBoard))
    ''' <summary>
    ''' In WPF menu headers an underscore marks the next letter as access key, so X and Y become
    ''' mnemonics when this text is shown as a header; the same holds for Combine and Explode below.
    ''' </summary>
    Private Shared m_FlipX As RoutedUICommand = New RoutedUICommand("_X-Achse spiegeln", "FlipX", GetType(WSCDrawBoard))
    Private Shared m_FlipY As RoutedUICommand = New RoutedUICommand("_Y-Achse spiegeln", "FlipY", GetType(WSCDrawBoard))
    Private Shared m_NewText As RoutedUICommand = New RoutedUICommand("Neuen Text eingeben", "NewText", GetType(WSCDrawBoard))
    Private Shared m_NewWireText As RoutedUICommand = New RoutedUICommand("Neuen Leitungsquerverweis eingeben", "NewWireText", GetType(WSCDrawBoard))
    Private Shared m_ChangeCoordinateUnit As RoutedUICommand = New RoutedUICommand("Koordinateneinheit wechseln", "ChangeCoordinateUnit", GetType(WSCDrawBoard))
    Private Shared m_ShowPageProperties As RoutedUICommand = New RoutedUICommand("Seiteneigenschaften...", "ShowPageProperties", GetType(WSCDrawBoard))
    Private Shared m_SelectUnconnected As RoutedUICommand = New RoutedUICommand("Unverbundene Bauteile markieren", "SelectUnconnected", GetType(WSCDrawBoard))
    Private Shared m_SelectDoubles As RoutedUICommand = New RoutedUICommand("Doppelte Bauteile markieren", "SelectDoubles", GetType(WSCDrawBoard))
    Private Shared m_RemoveFromDB As RoutedUICommand = New RoutedUICommand("Bauteile der Seite aus Materialliste entfernen", "RemoveFromDB", GetType(WSCDrawBoard))
    ''' <summary>
    ''' The four renumbering commands carry no shortcut and differ only in scope, as their display
    ''' texts state.
    ''' </summary>
    Private Shared m_RenameStandardIds As RoutedUICommand = New RoutedUICommand("Autonummerierung Standard + Querverweise", "RenameStandardIds", GetType(WSCDrawBoard))
    Private Shared m_RenameStandardAndPLCIds As RoutedUICommand = New RoutedUICommand("Autonummerierung Standard und SPS", "RenameStandardAndPLCIds", GetType(WSCDrawBoard))
    Private Shared m_RenameAllIds As RoutedUICommand = New RoutedUICommand("Autonummerierung Standard, SPS, Kabel + Querverweise", "RenameAllIds", GetType(WSCDrawBoard))
    Private Shared m_RenameCableIds As RoutedUICommand = New RoutedUICommand("Autonummerierung nur Kabel", "RenameCableIds", GetType(WSCDrawBoard))
    Private Shared m_NumberTerminals As RoutedUICommand = New RoutedUICommand("Nummerierung Klemmreihen", "NumberTerminals", GetType(WSCDrawBoard))
    Private Shared m_Combine As RoutedUICommand = New RoutedUICommand("Zeichnungsteile _kombinieren", "Combine", GetType(WSCDrawBoard))
    Private Shared m_Explode As RoutedUICommand = New RoutedUICommand("Bauteil _zerlegen", "Explode", GetType(WSCDrawBoard))
    Private Shared m_RedrawInvisible As RoutedUICommand = New RoutedUICommand("Unsichtbare Texte anzeigen", "RedrawInvisible", GetType(WSCDrawBoard))
    ''' <summary>
    ''' ZoomOut uses F4, while Bigger and Smaller use Ctrl with the main keyboard's plus and minus
    ''' keys. OemPlus and OemMinus are not the numeric keypad keys, which WPF reports as different
    ''' Key values.
    ''' </summary>
    Private Shared m_ZoomOut As RoutedUICommand = New RoutedUICommand("Herauszoomen", "ZoomOut", GetType(WSCDrawBoard))
    Private Shared m_Bigger As RoutedUICommand = New RoutedUICommand("Größer", "Bigger", GetType(WSCDrawBoard))
    Private Shared m_Smaller As RoutedUICommand = New RoutedUICommand("Kleiner", "Smaller", GetType(WSCDrawBoard))
    Private Shared m_Paste As RoutedUICommand = New RoutedUICommand("Einfügen", "Paste", GetType(WSCDrawBoard))
    Private Shared m_Compress As RoutedUICommand = New RoutedUICommand("Seite komprimieren", "Compress", GetType(WSCDrawBoard))
    Private Shared m_OpenNewWindow As RoutedUICommand = New RoutedUICommand("Ziel in neuem Fenster öffnen", "OpenNewWindow", GetType(WSCDrawBoard))
    Private Shared m_ReArrange As RoutedUICommand = New RoutedUICommand("Zwischenablage neu anordnen", "ReArrange", GetType(WSCDrawBoard))
    Private Shared m_ToggleSmartScreen As RoutedUICommand = New RoutedUICommand("SmartScreen ein/aus", "SmartScreen", GetType(WSCDrawBoard))
    Private Shared m_ChangeContact As RoutedUICommand = New RoutedUICommand("Kontaktlogik wechseln", "ChangeContact", GetType(WSCDrawBoard))
    Private Shared m_AddFunText As RoutedUICommand = New RoutedUICommand("Funktionstext hinzufügen", "AddFunText", GetType(WSCDrawBoard))

    ''' <summary>
    ''' Runs once, before the first use of any shared member and after all field initializers above,
    ''' so every m_ field already exists when a gesture is added. Gestures go onto the shared
    ''' instances, so they apply wherever these commands are bound.
    ''' </summary>
    Shared Sub New()
        ' Plain function keys use a direct KeyGesture; every gesture with a modifier, and the bare
        ' Insert key, goes through KeyExtension.LocalizedKey instead.
        m_SetZero.InputGestures.Add(New KeyGesture(Key.F9))
        m_ToggleGrid.InputGestures.Add(New KeyGesture(Key.F7))
        m_ToggleSnapSize.InputGestures.Add(New KeyGesture(Key.F5))
        m_ToggleAutoConnect.InputGestures.Add(New KeyGesture(Key.F10))
        m_Edit.InputGestures.Add(New KeyGesture(Key.F2))
        ' Shift+F2 keeps PropertyEdit apart from Edit on F2; no key combination in this
        ' constructor is given to more than one command.
        m_PropertyEdit.InputGestures.Add(KeyExtension.LocalizedKey(Key.F2, ModifierKeys.Shift))
        m_SetArticle.InputGestures.Add(New KeyGesture(Key.F12))
        m_SelectAllNoFrame.InputGestures.Add(KeyExtension.LocalizedKey(Key.A, ModifierKeys.Control Or ModifierKeys.Shift))
        m_ShowToolBox.InputGestures.Add(New KeyGesture(Key.F3))
        m_DrawAllTargets.InputGestures.Add(KeyExtension.LocalizedKey(Key.Q, ModifierKeys.Control))
        m_Rotate.InputGestures.Add(KeyExtension.LocalizedKey(Key.R, ModifierKeys.Control))
        m_ChangeCoordinateUnit.InputGestures.Add(New KeyGesture(Key.F8))
        m_ShowPageProperties.InputGestures.Add(New KeyGesture(Key.F6))
        m_ZoomOut.InputGestures.Add(New KeyGesture(Key.F4))
        m_Bigger.InputGestures.Add(KeyExtension.LocalizedKey(Key.OemPlus, ModifierKeys.Control))
        m_Smaller.InputGestures.Add(KeyExtension.LocalizedKey(Key.OemMinus, ModifierKeys.Control))
        ' Even with ModifierKeys.None this gesture is built by LocalizedKey, unlike the function
        ' keys above.
        m_Paste.InputGestures.Add(KeyExtension.LocalizedKey(Key.Insert, ModifierKeys.None))
        ' Last gesture added. Commands not listed in this constructor, such as DrawWireTargets,
        ' NewText or Compress, have no shortcut.
        m_ReArrange.InputGestures.Add(KeyExtension.LocalizedKey(Key.G, ModifierKeys.Control))
    End Sub

    ''' <summary>
    ''' No property has a setter, so every caller and binding always gets the one instance created
    ''' in the fields above.
    ''' </summary>
    Public Shared ReadOnly Property SetZero() As RoutedUICommand
        Get
            Return m_SetZero
        End Get
    End Property
    Public Shared ReadOnly Property ToggleGrid() As RoutedUICommand
        Get
            Return m_ToggleGrid
        End Get
    End Property
    Public Shared ReadOnly Property ToggleSnapSize() As RoutedUICommand
        Get
            Return m_ToggleSnapSize
        End Get
    End Property
    Public Shared ReadOnly Property ToggleAutoConnect() As RoutedUICommand
        Get
            Return m_ToggleAutoConnect
        End Get
    End Property
    Public Shared ReadOnly Property Edit() As RoutedUICommand
        Get
            Return m_Edit
        End Get
    End Property
    Public Shared ReadOnly Property PropertyEdit() As RoutedUICommand
        Get
            Return m_PropertyEdit
        End Get
    End Property
    Public Shared ReadOnly Property SetArticle() As RoutedUICommand
        Get
            Return m_SetArticle
        End Get
    End Property
    ''' <summary>
    ''' Same display text as SetArticle; callers choosing between the two must go by the property,
    ''' not by Text.
    ''' </summary>
    Public Shared ReadOnly Property SetArticlePopup() As RoutedUICommand
        Get
            Return m_SetArticlePopup
        End Get
    End Property
    ''' <summary>
    ''' Not the command that carries the Insert key; that gesture belongs to Paste.
    ''' </summary>
    Public Shared ReadOnly Property Insert() As RoutedUICommand
        Get
            Return m_Insert
        End Get
    End Property
    Public Shared ReadOnly Property LoadPart() As RoutedUICommand
        Get
            Return m_LoadPart
        End Get
    End Property
    Public Shared ReadOnly Property AddUndoPoint() As RoutedUICommand
        Get
            Return m_AddUndoPoint
        End Get
    End Property
    Public Shared ReadOnly Property SelectAllNoFrame() As RoutedUICommand
        Get
            Return m_SelectAllNoFrame
        End Get
    End Property
    Public Shared ReadOnly Property ShowToolBox() As RoutedUICommand
        Get
            Return m_ShowToolBox
        End Get
    End Property
    Public Shared ReadOnly Property DrawWireTargets() As RoutedUICommand
        Get
            Return m_DrawWireTargets
        End Get
    End Property
    Public Shared ReadOnly Property DrawAllTargets() As RoutedUICommand
        Get
            Return m_DrawAllTargets
        End Get
    End Property
    Public Shared ReadOnly Property Rotate() As RoutedUICommand
        Get
            Return m_Rotate
        End Get
    End Property
    ''' <summary>
    ''' Its Name is "Rotate right", not RotateCW.
    ''' </summary>
    Public Shared ReadOnly Property RotateCW() As RoutedUICommand
        Get
            Return m_RotateCW
        End Get
    End Property
    Public Shared ReadOnly Property FlipX() As RoutedUICommand
        Get
            Return m_FlipX
        End Get
    End Property
    Public Shared ReadOnly Property FlipY() As RoutedUICommand
        Get
            Return m_FlipY
        End Get
    End Property
    Public Shared ReadOnly Property NewText() As RoutedUICommand
        Get
            Return m_NewText
        End Get
    End Property
    Public Shared ReadOnly Property NewWireText() As RoutedUICommand
        Get
            Return m_NewWireText
        End Get
    End Property
    Public Shared ReadOnly Property ChangeCoordinateUnit() As RoutedUICommand
        Get
            Return m_ChangeCoordinateUnit
        End Get
    End Property
    Public Shared ReadOnly Property ShowPageProperties() As RoutedUICommand
        Get
            Return m_ShowPageProperties
        End Get
    End Property
    Public Shared ReadOnly Property SelectUnconnected() As RoutedUICommand
        Get
            Return m_SelectUnconnected
        End Get
    End Property
    Public Shared ReadOnly Property SelectDoubles() As RoutedUICommand
        Get
            Return m_SelectDoubles
        End Get
    End Property
    Public Shared ReadOnly Property RemoveFromDB() As RoutedUICommand
        Get
            Return m_RemoveFromDB
        End Get
    End Property
    Public Shared ReadOnly Property RenameStandardIds() As RoutedUICommand
        Get
            Return m_RenameStandardIds
        End Get
    End Property
    Public Shared ReadOnly Property RenameStandardAndPLCIds() As RoutedUICommand
        Get
            Return m_RenameStandardAndPLCIds
        End Get
    End Property
    Public Shared ReadOnly Property RenameAllIds() As RoutedUICommand
        Get
            Return m_RenameAllIds
        End Get
    End Property
    Public Shared ReadOnly Property RenameCableIds() As RoutedUICommand
        Get
            Return m_RenameCableIds
        End Get
    End Property
    Public Shared ReadOnly Property NumberTerminals() As RoutedUICommand
        Get
            Return m_NumberTerminals
        End Get
    End Property
    Public Shared ReadOnly Property Combine() As RoutedUICommand
        Get
            Return m_Combine
        End Get
    End Property
    Public Shared ReadOnly Property Explode() As RoutedUICommand
        Get
            Return m_Explode
        End Get
    End Property
    Public Shared ReadOnly Property RedrawInvisible() As RoutedUICommand
        Get
            Return m_RedrawInvisible
        End Get
    End Property
    Public Shared ReadOnly Property ZoomOut() As RoutedUICommand
        Get
            Return m_ZoomOut
        End Get
    End Property
    Public Shared ReadOnly Property Bigger() As RoutedUICommand
        Get
            Return m_Bigger
        End Get
    End Property
    Public Shared ReadOnly Property Smaller() As RoutedUICommand
        Get
            Return m_Smaller
        End Get
    End Property
    ''' <summary>
    ''' Bound to the bare Insert key in the shared constructor.
    ''' </summary>
    Public Shared ReadOnly Property Paste() As RoutedUICommand
        Get
            Return m_Paste
        End Get
    End Property
    Public Shared ReadOnly Property Compress() As RoutedUICommand
        Get
            Return m_Compress
        End Get
    End Property
    Public Shared ReadOnly Property OpenNewWindow() As RoutedUICommand
        Get
            Return m_OpenNewWindow
        End Get
    End Property
    Public Shared ReadOnly Property ReArrange() As RoutedUICommand
        Get
            Return m_ReArrange
        End Get
    End Property
    ''' <summary>
    ''' Its Name is SmartScreen, without the Toggle prefix.
    ''' </summary>
    Public Shared ReadOnly Property ToggleSmartScreen() As RoutedUICommand
        Get
            Return m_ToggleSmartScreen
        End Get
    End Property
    Public Shared ReadOnly Property ChangeContact() As RoutedUICommand
        Get
            Return m_ChangeContact
        End Get
    End Property
    ''' <summary>
    ''' Last command of the class; no shortcut is attached to it.
    ''' </summary>
    Public Shared ReadOnly Property AddFunText() As RoutedUICommand
        Get
            Return m_AddFunText
        End Get
    End Property
End Class
