' Builds WPF KeyGestures whose display text comes from the Windows Forms Keys converter. Both
' functions map the WPF key to its virtual-key code, cast it to Keys, and add the Alt, Control and
' Shift flags found in the modifiers. The combined value is then converted to a string through
' TypeDescriptor.
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports System.Windows.Forms
Imports System.Reflection
Imports System.ComponentModel

Friend Module KeyExtension
    <Extension>
    Function Localize(Key As KeyGesture) As KeyGesture
        Dim wKey As Keys = CType(KeyInterop.VirtualKeyFromKey(Key.Key), Keys)

        ' Each modifier is tested as a separate bit. Ctrl+Shift+S, for example, becomes Keys.S Or
        ' Keys.Control Or Keys.Shift before conversion. ModifierKeys.Windows is not mapped, so it
        ' never appears in the display text.
        If (Key.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt Then wKey = wKey Or System.Windows.Forms.Keys.Alt
        If (Key.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then wKey = wKey Or System.Windows.Forms.Keys.Control
        If (Key.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then wKey = wKey Or System.Windows.Forms.Keys.Shift

        Dim wDisplayedKeyName As String = TypeDescriptor.GetConverter(GetType(Keys)).ConvertToString(wKey)

        ' The gesture keeps the original Key and Modifiers, so only the display string differs
        ' from a plain KeyGesture.
        Return New KeyGesture(Key.Key, Key.Modifiers, wDisplayedKeyName)
    End Function
    <Extension>
    Function LocalizedKey(Key As Key, Modifiers As ModifierKeys) As KeyGesture
        Dim wKey As Keys = CType(KeyInterop.VirtualKeyFromKey(Key), Keys)

        If (Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt Then wKey = wKey Or System.Windows.Forms.Keys.Alt
        If (Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then wKey = wKey Or System.Windows.Forms.Keys.Control
        If (Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then wKey = wKey Or System.Windows.Forms.Keys.Shift

        Dim wDisplayedKeyName As String = TypeDescriptor.GetConverter(GetType(Keys)).ConvertToString(wKey)

        Return New KeyGesture(Key, Modifiers, wDisplayedKeyName)
    End Function
End Module
