Namespace Common5
Partial Public Module DatabaseFn

    ''' <summary>CheckDatabaseExists, run off the calling thread.</summary>
    Public Function CheckDatabaseExistsAsync(connectionString As String, databaseName As String, silentMode As Boolean) As Task(Of Boolean)
        Return Task.Run(Function() CheckDatabaseExists(connectionString, databaseName, silentMode))
    End Function

End Module

''' <summary>The SubType of a database's rows in its DescriptionV5 table.</summary>
Public Enum DatabaseType As Integer
    ''' <summary>The main row (SubType 0) of a Contacts and Users Directory database.</summary>
    Contacts = 0
End Enum
End Namespace
