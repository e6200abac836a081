' Holds one label's text lines, together with its position and width.
Namespace Labels
	Public Class Label
		Public Text As List(Of String)
		Public Position As Double
		Public Width As Double
	End Class
End Namespace
