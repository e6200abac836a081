' Observable list of Split items that saves itself through SQL.DB and returns False if that call
' throws.
Imports System.Collections.ObjectModel

Public Class SplitCollection : Inherits ObservableCollection(Of Split)

	Public Function WriteSplitting() As Boolean
		Try
			SQL.DB.WriteSplitting(Me)
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

End Class
