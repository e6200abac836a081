''' <summary>
''' Holds a string Key paired with a string Value.
''' </summary>
Class ResItem
    Property Key As String
    Property Value As String
End Class
