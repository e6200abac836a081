Namespace My

    Partial Friend NotInheritable Class MySettings

        Private m_SchemaApplied As String

        ''' <summary>
        ''' Every connection of the program and of the table adapters reads SQLiteConnectionString
        ''' just before it opens. On the first read of each value the shipped schema is run on that
        ''' database, so a missing file is made with its tables.
        ''' </summary>
        Default Public Overrides Property Item(propertyName As String) As Object
            Get
                Dim Value As Object = MyBase.Item(propertyName)
                If propertyName = "SQLiteConnectionString" AndAlso Value <> m_SchemaApplied Then
                    SQL.Provider.ApplySchema(Value)
                    m_SchemaApplied = Value
                End If
                Return Value
            End Get
            Set(value As Object)
                MyBase.Item(propertyName) = value
            End Set
        End Property

    End Class

End Namespace
