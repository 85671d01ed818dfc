Imports System.Data.SqlClient

Namespace Common5
Partial Public Module DatabaseFn

    ''' <summary>
    ''' The named column of the current row as it is stored, or defaultValue when it is NULL or
    ''' missing: for callers whose default (Nothing) gives no type to read it as.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function SafeItem(record As IDataRecord, name As String, defaultValue As Object) As Object
        Return SafeItem(Of Object)(record, name, defaultValue)
    End Function

    ''' <summary>The text of the column at an ordinal of the current row, or defaultValue when it is NULL or missing.</summary>
    <Runtime.CompilerServices.Extension>
    Public Function SafeItem(record As IDataRecord, ordinal As Integer, defaultValue As String) As String
        If ordinal < 0 OrElse ordinal >= record.FieldCount OrElse record.IsDBNull(ordinal) Then Return defaultValue
        Return Convert.ToString(record.GetValue(ordinal), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Stores the schema version of the database part (its SubType row of DescriptionV5).
    ''' Returns False (after reporting) when the row could not be written.
    ''' </summary>
    Public Function SetDatabaseVersion(connection As SqlConnection, subType As Integer, version As Single, silentMode As Boolean) As Boolean
        Try
            Using command As New SqlCommand("UPDATE [DescriptionV5] SET [Version]=@version WHERE [SubType]=@subType", connection)
                command.Parameters.Add("@version", SqlDbType.Real).Value = version
                command.Parameters.Add("@subType", SqlDbType.Int).Value = subType
                Return command.ExecuteNonQueryRetry(5, 250) > 0
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"storing the version {version} of the database '{connection?.Database}'", ex, silentMode)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The names of the database's tables that match the LIKE pattern (e.g. "Log%"); an empty
    ''' list (after reporting) when they could not be read.
    ''' </summary>
    Public Function ReadAllTables(connection As SqlConnection, namePattern As String, silentMode As Boolean) As List(Of String)
        Dim result As New List(Of String)
        Try
            Using command As New SqlCommand("SELECT [TABLE_NAME] FROM INFORMATION_SCHEMA.TABLES WHERE [TABLE_TYPE]='BASE TABLE' AND [TABLE_NAME] LIKE @pattern", connection)
                command.Parameters.Add("@pattern", SqlDbType.NVarChar, 128).Value = If(namePattern, "%")
                Using reader = command.ExecuteReaderRetry(5, 250)
                    While reader.Read()
                        result.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the tables of the database '{connection?.Database}'", ex, silentMode)
        End Try
        Return result
    End Function

End Module
End Namespace
