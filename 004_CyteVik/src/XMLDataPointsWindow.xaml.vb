''' <summary>
''' Declares the window class, adding no members or behaviour of its own.
''' </summary>
Class XMLDataPointsWindow

End Class
