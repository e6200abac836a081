Imports Xunit

''' <summary>
''' The tests that point the program's settings at a database of their own: they run one after
''' another, since the settings are shared by the whole test run.
''' </summary>
<CollectionDefinition("DataBase")>
Public Class DataBaseCollection
End Class
