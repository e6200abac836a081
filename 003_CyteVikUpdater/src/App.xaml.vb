Imports System.Windows

''' <summary>
''' Code-behind for the WPF application class; it adds no members.
''' </summary>
Class Application

End Class
