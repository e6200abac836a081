''' <summary>
''' Empty class body that adds no fields, methods or event handlers.
''' </summary>
Public Class SelectionTest

End Class
