''' <summary>
''' Interaction logic for shapetest.xaml
''' </summary>
Public Class shapetest

End Class
