Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Transactions
Imports System.Xml

Namespace Common5
''' <summary>The SQL Server database options that CheckSQLDatabaseOptions checks and sets.</summary>
<Flags>
Public Enum CheckSQLDbOptionsFlags As Integer
    ''' <summary>
    ''' Passing None makes CheckSQLDatabaseOptions change nothing and return True once it has found
    ''' the database.
    ''' </summary>
    None = 0
    ''' <summary>The database owner is a login that exists (it is set to sa when not).</summary>
    HasValidOwner = 1
    ''' <summary>
    ''' Checked against sys.databases.is_read_committed_snapshot_on and switched on when off.
    ''' </summary>
    ReadCommittedSnapshotIsOn = 2
    ''' <summary>Service Broker, needed by SqlDependency notifications.</summary>
    BrokerIsEnabled = 4
    ''' <summary>
    ''' This is the only flag whose required state is the option being off: AUTO_CLOSE is turned off
    ''' when it is on.
    ''' </summary>
    SetAutoCloseToOff = 8
End Enum

''' <summary>
''' SQL Server helpers shared by every database part: typed reading of columns, commands that
''' retry after transient errors (deadlocks, time-outs, dropped connections), the database
''' description (DescriptionV5) and settings (SettingsV5: Item, Value) tables, and database
''' checks.
''' </summary>
Public Module DatabaseFn

    ''' <summary>
    ''' IsTransient compares these numbers with the Number of every SqlError in a SqlException; one
    ''' match is enough to retry.
    ''' </summary>
    Private ReadOnly TransientErrorNumbers As Integer() = {-2, 20, 64, 233, 1205, 4060, 10053, 10054, 10060, 40197, 40501, 40613}

#Region "Reading columns"
    ''' <summary>The named column of the current row as a T, or defaultValue when it is NULL, missing or not a T.</summary>
    <Extension>
    Public Function SafeItem(Of T)(record As IDataRecord, name As String, Optional defaultValue As T = Nothing) As T
        Try
            ' When the reader has no column of that name, GetOrdinal throws
            ' IndexOutOfRangeException, which the Catch turns into defaultValue.
            Dim ordinal = record.GetOrdinal(name)
            If record.IsDBNull(ordinal) Then Return defaultValue
            Return ToType(record.GetValue(ordinal), defaultValue)
        Catch ex As IndexOutOfRangeException
            Return defaultValue
        End Try
    End Function

    <Extension>
    Public Function SafeItem(Of T)(row As DataRow, name As String, Optional defaultValue As T = Nothing) As T
        ' A missing row, a missing column and a NULL cell all yield defaultValue without an
        ' exception.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(name) OrElse row.IsNull(name) Then Return defaultValue
        Return ToType(row(name), defaultValue)
    End Function

    Private Function ToType(Of T)(value As Object, defaultValue As T) As T
        ' A value already of type T is returned unchanged, so no conversion and no culture apply.
        If TypeOf value Is T Then Return DirectCast(value, T)
        ' For a Nullable such as Integer?, the conversion targets the underlying Integer.
        ' Convert.ChangeType cannot convert to Nullable itself.
        Dim targetType = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
        Try
            If targetType.IsEnum Then
                ' An enum is reached through its underlying type. For example, a Long 2 read for
                ' an Integer-based enum becomes Integer 2 and then the enum member with that
                ' value.
                Return CType([Enum].ToObject(targetType, Convert.ChangeType(value, [Enum].GetUnderlyingType(targetType), CultureInfo.InvariantCulture)), T)
            End If
            ' The invariant culture makes text such as "1.5" convert to 1.5 whatever the user's
            ' regional settings.
            Return CType(Convert.ChangeType(value, targetType, CultureInfo.InvariantCulture), T)
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            Return defaultValue
        End Try
    End Function
#End Region

#Region "Commands with retries"
    <Extension>
    Public Function ExecuteNonQueryRetry(command As SqlCommand, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As Integer
        ' Each Execute*Retry overload passes the real call as a lambda, so Retry can run it again
        ' on the same command after a transient error.
        Return Retry(command, retries, delayMilliseconds, Function() command.ExecuteNonQuery())
    End Function

    <Extension>
    Public Function ExecuteScalarRetry(command As SqlCommand, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As Object
        Return Retry(command, retries, delayMilliseconds, Function() command.ExecuteScalar())
    End Function

    <Extension>
    Public Function ExecuteReaderRetry(command As SqlCommand, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As SqlDataReader
        Return Retry(command, retries, delayMilliseconds, Function() command.ExecuteReader())
    End Function

    <Extension>
    Public Function ExecuteNonQueryRetryAsync(command As SqlCommand, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As Task(Of Integer)
        Return RetryAsync(command, retries, delayMilliseconds, CancellationToken.None, Function(ct) command.ExecuteNonQueryAsync(ct))
    End Function

    <Extension>
    Public Function ExecuteScalarRetryAsync(command As SqlCommand, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As Task(Of Object)
        Return RetryAsync(command, retries, delayMilliseconds, CancellationToken.None, Function(ct) command.ExecuteScalarAsync(ct))
    End Function

    <Extension>
    Public Function ExecuteReaderRetryAsync(command As SqlCommand, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As Task(Of SqlDataReader)
        ' This overload keeps callers without a token working and passes CancellationToken.None,
        ' so its retry delays cannot be cancelled.
        Return ExecuteReaderRetryAsync(command, CancellationToken.None, retries, delayMilliseconds)
    End Function

    <Extension>
    Public Function ExecuteReaderRetryAsync(command As SqlCommand, cancellationToken As CancellationToken, Optional retries As Integer = 5, Optional delayMilliseconds As Integer = 250) As Task(Of SqlDataReader)
        Return RetryAsync(command, retries, delayMilliseconds, cancellationToken, Function(ct) command.ExecuteReaderAsync(ct))
    End Function

    ''' <summary>True for the SQL errors that can pass when tried again.</summary>
    Private Function IsTransient(ex As SqlException) As Boolean
        Return ex.Errors.Cast(Of SqlError).Any(Function(e) TransientErrorNumbers.Contains(e.Number))
    End Function

    ' A connection that a transient error closed is opened again, unless it belongs to a transaction.
    Private Sub PrepareRetry(command As SqlCommand, attempt As Integer, ex As SqlException)
        ___BRDebug.Append($"SQL attempt {attempt} failed ({ex.Number}: {ex.Message}), retrying", DebugMode.Normal, DebugIndent.None)
        ' A connection enlisted in a transaction is left alone, since reopening it would detach it
        ' from that transaction. An already open connection is not reopened.
        If command.Transaction Is Nothing AndAlso command.Connection IsNot Nothing AndAlso command.Connection.State <> ConnectionState.Open Then
            ' Closing first brings a Broken connection back to Closed, from which Open can start
            ' again.
            command.Connection.Close()
            command.Connection.Open()
        End If
    End Sub

    Private Function Retry(Of T)(command As SqlCommand, retries As Integer, delayMilliseconds As Integer, execute As Func(Of T)) As T
        ' attempt counts retries, not executions. With retries=5 and delayMilliseconds=250, the
        ' command runs at most 6 times with 5 pauses of 250 ms, then the sixth failure propagates.
        Dim attempt = 0
        Do
            Try
                Return execute()
            Catch ex As SqlException When attempt < retries AndAlso IsTransient(ex)
                attempt += 1
                ' The pause comes before PrepareRetry, so a dropped connection is reopened only
                ' after the wait.
                Thread.Sleep(delayMilliseconds)
                PrepareRetry(command, attempt, ex)
            End Try
        Loop
    End Function

    Private Async Function RetryAsync(Of T)(command As SqlCommand, retries As Integer, delayMilliseconds As Integer, cancellationToken As CancellationToken, execute As Func(Of CancellationToken, Task(Of T))) As Task(Of T)
        Dim attempt = 0
        Do
            Dim failure As SqlException = Nothing
            Try
                Return Await execute(cancellationToken)
            Catch ex As SqlException When attempt < retries AndAlso IsTransient(ex)
                ' The exception is only stored here, because Visual Basic does not allow Await
                ' inside a Catch block. The delay and the reopen happen after End Try.
                failure = ex
            End Try
            attempt += 1
            ' If cancellationToken is cancelled during the pause, Task.Delay throws and ends the
            ' retries.
            Await Task.Delay(delayMilliseconds, cancellationToken)
            PrepareRetry(command, attempt, failure)
        Loop
    End Function
#End Region

#Region "Transactions"
    ''' <summary>A transaction scope at the given isolation level that flows across Await.</summary>
    Public Function CreateTransactionScope(isolationLevel As Transactions.IsolationLevel) As TransactionScope
        ' Required joins an ambient transaction when there is one. Enabled async flow lets the
        ' ambient transaction follow the method across Await continuations onto other threads.
        Return New TransactionScope(TransactionScopeOption.Required,
                                    New TransactionOptions With {.IsolationLevel = isolationLevel, .Timeout = TransactionManager.DefaultTimeout},
                                    TransactionScopeAsyncFlowOption.Enabled)
    End Function

    ''' <summary>
    ''' Sets a connection back to READ COMMITTED, since a pooled connection keeps the isolation
    ''' level a transaction scope gave it.
    ''' </summary>
    Public Sub ResetIsolationLevel(connection As SqlConnection)
        Using command As New SqlCommand("SET TRANSACTION ISOLATION LEVEL READ COMMITTED", connection)
            command.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Settings (SettingsV5)"
    ''' <summary>
    ''' The value of the row whose Item is itemName in a settings table read into memory, from
    ''' valueColumn, as a T; defaultValue when there is no such row or value.
    ''' </summary>
    Public Function ReadSettingFromDataTable(Of T)(dataTable As DataTable, itemName As String, defaultValue As T, Optional valueColumn As String = "Value") As T
        If dataTable Is Nothing OrElse String.IsNullOrWhiteSpace(itemName) Then Return defaultValue
        ' Single quotes in itemName are doubled for the DataTable filter syntax. For example,
        ' O'Neil becomes [Item]='O''Neil'.
        Dim rows = dataTable.Select($"[Item]='{itemName.Replace("'", "''")}'")
        ' Only the first matching row is read. A missing value column or a NULL value gives
        ' defaultValue.
        If rows.Length = 0 OrElse Not dataTable.Columns.Contains(valueColumn) OrElse rows(0).IsNull(valueColumn) Then Return defaultValue
        Return ConvertSettingText(Convert.ToString(rows(0)(valueColumn), CultureInfo.InvariantCulture), defaultValue)
    End Function

    ''' <summary>The stored value of a database setting, or defaultValue when it is not stored.</summary>
    Public Function ReadSettingFromDatabase(Of T)(connection As SqlConnection, itemName As String, defaultValue As T, Optional silentMode As Boolean = False) As T
        Try
            ' ReadSettingText returns Nothing when there is no row, which is the only case that
            ' yields defaultValue here. A NULL Value arrives as "" and is converted.
            Dim stored = ReadSettingText(connection, itemName)
            Return If(stored Is Nothing, defaultValue, ConvertSettingText(stored, defaultValue))
        Catch ex As Exception
            ___BRDebug.ReportError($"reading the setting '{itemName}' from the database", ex, silentMode)
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Stores a database setting (defaultValue when itemValue is Nothing). When the setting is
    ''' already stored and allowUpdates is False, the stored value is kept. Returns the value the
    ''' database now holds.
    ''' </summary>
    Public Function WriteSettingToDatabase(Of T)(connection As SqlConnection, itemName As String, itemValue As T, Optional defaultValue As T = Nothing, Optional allowUpdates As Boolean = True) As T
        If itemValue Is Nothing Then itemValue = defaultValue
        Try
            ' The setting is read first to choose between INSERT and UPDATE, because SettingsV5
            ' has Item as its primary key and a second INSERT would fail.
            Dim stored = ReadSettingText(connection, itemName)
            ' With allowUpdates False, the stored text is converted using itemValue as the
            ' fallback and returned, and nothing is written.
            If stored IsNot Nothing AndAlso Not allowUpdates Then Return ConvertSettingText(stored, itemValue)
            Dim sql = If(stored Is Nothing, "INSERT INTO [SettingsV5] ([Item],[Value]) VALUES (@item,@value)", "UPDATE [SettingsV5] SET [Value]=@value WHERE [Item]=@item")
            Using command As New SqlCommand(sql, connection)
                command.Parameters.Add("@item", SqlDbType.NVarChar, 255).Value = itemName
                ' SettingText writes the form that ConvertSettingText reads back, so dates and
                ' times survive a round trip.
                command.Parameters.Add("@value", SqlDbType.NVarChar).Value = SettingText(itemValue)
                command.ExecuteNonQueryRetry(5, 250)
            End Using
        Catch ex As Exception
            ' Failures are always reported silently here. The requested itemValue is still
            ' returned after a failed write.
            ___BRDebug.ReportError($"writing the setting '{itemName}' to the database", ex, True)
        End Try
        Return itemValue
    End Function

    Public Function WriteNumericSettingToDatabase(connection As SqlConnection, itemName As String, itemValue As Double, defaultValue As Double, Optional allowUpdates As Boolean = True) As Double
        Return WriteSettingToDatabase(connection, itemName, itemValue, defaultValue, allowUpdates)
    End Function

    Private Function ReadSettingText(connection As SqlConnection, itemName As String) As String
        Using command As New SqlCommand("SELECT [Value] FROM [SettingsV5] WHERE [Item]=@item", connection)
            command.Parameters.Add("@item", SqlDbType.NVarChar, 255).Value = itemName
            Dim value = command.ExecuteScalarRetry(5, 250)
            ' ExecuteScalar gives Nothing for no row and DBNull for a NULL Value. TryCast maps
            ' DBNull to Nothing, and the If turns that into "", so the caller can tell the two
            ' apart.
            Return If(value Is Nothing, Nothing, If(TryCast(value, String), ""))
        End Using
    End Function

    ' The text form ConvertSettingText reads back: dates in XML form, times as seconds, the rest invariant.
    Private Function SettingText(value As Object) As String
        If value Is Nothing Then Return ""
        ' The round-trip form keeps the Kind of the date, so a UTC date is read back as UTC.
        If TypeOf value Is Date Then Return XmlConvert.ToString(CDate(value), XmlDateTimeSerializationMode.RoundtripKind)
        ' A TimeSpan is stored as total seconds in "R" form, for example 1 min 30 s as "90".
        If TypeOf value Is TimeSpan Then Return DirectCast(value, TimeSpan).TotalSeconds.ToString("R", CultureInfo.InvariantCulture)
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Database checks"
    Public Function CheckTableExists(connection As SqlConnection, tableName As String, Optional transaction As SqlTransaction = Nothing, Optional silentMode As Boolean = False) As Boolean
        Try
            ' INFORMATION_SCHEMA.TABLES also lists views and tables of every schema, so any object
            ' with this name counts.
            Using command As New SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=@name", connection, transaction)
                command.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = tableName
                ' A failure, including a lost connection after the retries, reports and returns
                ' False, the same answer as a missing table.
                Return CInt(command.ExecuteScalarRetry(5, 250)) > 0
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"checking whether the table '{tableName}' exists", ex, silentMode)
            Return False
        End Try
    End Function

    Public Function CheckDatabaseExists(connectionString As String, databaseName As String, silentMode As Boolean) As Boolean
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using command As New SqlCommand("SELECT DB_ID(@name)", connection)
                    command.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = databaseName
                    ' DB_ID returns NULL for an unknown name, which reaches here as DBNull.
                    Return Not IsDBNull(command.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"checking whether the database '{databaseName}' exists", ex, silentMode)
            Return False
        End Try
    End Function

    Public Function ValidateDatabase(connection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, silentMode As Boolean) As Boolean
        ' An empty description is passed, so a newly added main row gets an empty Description.
        Return ValidateDatabase(connection, databaseType, "", silentMode)
    End Function

    ''' <summary>
    ''' Makes sure the open database carries the common tables: DescriptionV5 with its main
    ''' (SubType 0) row, added with databaseType and description when missing, and SettingsV5.
    ''' Fails when the database describes itself as another type.
    ''' </summary>
    Public Function ValidateDatabase(connection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, description As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"type {databaseType}")
        Try
            ' DescriptionV5 is created before it is read, so a new, empty database passes
            ' validation and is given its description.
            If Not CheckTableExists(connection, "DescriptionV5", Nothing, silentMode) Then
                ExecuteSql(connection, "CREATE TABLE [DescriptionV5] ([Type] int NOT NULL, [SubType] int NOT NULL DEFAULT 0, [Description] nvarchar(255) NULL, " &
                                       "[Version] real NULL, [LastAccessedDateUtc] datetime NULL, [LastAccessedSoftware] nvarchar(255) NULL)")
            End If
            Dim storedType As Object
            Using command As New SqlCommand("SELECT [Type] FROM [DescriptionV5] WHERE [SubType]=0", connection)
                storedType = command.ExecuteScalarRetry(5, 250)
            End Using
            ' No SubType 0 row, or a NULL Type, means the database is not yet described. The row
            ' is added with Version 0 and the current UTC time.
            If storedType Is Nothing OrElse IsDBNull(storedType) Then
                Using command As New SqlCommand("INSERT INTO [DescriptionV5] ([Type],[SubType],[Description],[Version],[LastAccessedDateUtc],[LastAccessedSoftware]) VALUES (@type,0,@description,0,@date,@software)", connection)
                    command.Parameters.Add("@type", SqlDbType.Int).Value = CInt(databaseType)
                    command.Parameters.Add("@description", SqlDbType.NVarChar, 255).Value = If(description, "")
                    command.Parameters.Add("@date", SqlDbType.DateTime).Value = DateTime.UtcNow
                    command.Parameters.Add("@software", SqlDbType.NVarChar, 255).Value = ___BRGeneral.GetApplicationProductName()
                    command.ExecuteNonQueryRetry(5, 250)
                End Using
            ElseIf databaseType <> DatabaseDescription.DatabaseTypeEnum.Any AndAlso CInt(storedType) <> CInt(databaseType) Then
                ___BRDebug.ReportError($"validating the database '{connection.Database}': it is a {CType(CInt(storedType), DatabaseDescription.DatabaseTypeEnum)} database, not a {databaseType} database", Nothing, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "wrong type")
                Return False
            End If
            If Not CheckTableExists(connection, "SettingsV5", Nothing, silentMode) Then
                ExecuteSql(connection, "CREATE TABLE [SettingsV5] ([Item] nvarchar(255) NOT NULL PRIMARY KEY, [Value] nvarchar(MAX) NULL)")
            End If
        Catch ex As Exception
            ___BRDebug.ReportError($"validating the structure of the database '{connection.Database}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
        ___BRDebug.ExitMethod2(DebugMode.Normal, "valid")
        Return True
    End Function

    ''' <summary>
    ''' Checks the database options named by flags and sets each one that is not as required.
    ''' Returns True when all of them are (now) as required.
    ''' </summary>
    Public Function CheckSQLDatabaseOptions(connection As SqlConnection, databaseName As String, flags As CheckSQLDbOptionsFlags, silentMode As Boolean) As Boolean
        ' The name is bracketed with any ] doubled for the ALTER statements, where it cannot be a
        ' parameter. For example, my]db becomes [my]]db].
        Dim database = "[" & databaseName.Replace("]", "]]") & "]"
        Try
            Dim hasOwner, snapshotOn, brokerOn, autoCloseOn As Boolean
            ' All four options are read in one query before anything is altered, so the reader is
            ' closed before the ALTER commands use the connection.
            Using command As New SqlCommand("SELECT SUSER_SNAME(owner_sid), is_read_committed_snapshot_on, is_broker_enabled, is_auto_close_on FROM sys.databases WHERE name=@name", connection)
                command.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = databaseName
                Using reader = command.ExecuteReaderRetry(5, 250)
                    ' An unknown database name becomes an exception that the Catch below reports
                    ' and turns into False.
                    If Not reader.Read() Then Throw New ArgumentException($"The database '{databaseName}' was not found on the server.")
                    ' SUSER_SNAME returns NULL when the owner SID matches no login, which is the
                    ' case HasValidOwner repairs.
                    hasOwner = Not reader.IsDBNull(0)
                    snapshotOn = reader.GetBoolean(1)
                    brokerOn = reader.GetBoolean(2)
                    autoCloseOn = reader.GetBoolean(3)
                End Using
            End Using
            If flags.HasFlag(CheckSQLDbOptionsFlags.HasValidOwner) AndAlso Not hasOwner Then ExecuteSql(connection, $"ALTER AUTHORIZATION ON DATABASE::{database} TO [sa]")
            ' WITH ROLLBACK IMMEDIATE rolls back other sessions' open transactions, because this
            ' option can only change when this is the only connection to the database.
            If flags.HasFlag(CheckSQLDbOptionsFlags.ReadCommittedSnapshotIsOn) AndAlso Not snapshotOn Then ExecuteSql(connection, $"ALTER DATABASE {database} SET READ_COMMITTED_SNAPSHOT ON WITH ROLLBACK IMMEDIATE")
            If flags.HasFlag(CheckSQLDbOptionsFlags.BrokerIsEnabled) AndAlso Not brokerOn Then ExecuteSql(connection, $"ALTER DATABASE {database} SET ENABLE_BROKER WITH ROLLBACK IMMEDIATE")
            If flags.HasFlag(CheckSQLDbOptionsFlags.SetAutoCloseToOff) AndAlso autoCloseOn Then ExecuteSql(connection, $"ALTER DATABASE {database} SET AUTO_CLOSE OFF WITH NO_WAIT")
            ' True means that every requested option is now as required. An ALTER that fails
            ' throws and is reported below.
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"checking the options of the database '{databaseName}'", ex, silentMode)
            Return False
        End Try
    End Function

    ''' <summary>Runs a script of batches separated by GO lines. Returns False (after reporting) at the first failing batch.</summary>
    Public Function ExecuteSQLScript(connection As SqlConnection, script As String, silentMode As Boolean) As Boolean
        ' GO must stand alone on its line, in any case, with only surrounding white space. A GO
        ' inside other text does not split the script, and empty pieces are skipped.
        For Each batch In Regex.Split(If(script, ""), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If String.IsNullOrWhiteSpace(batch) Then Continue For
            Try
                ExecuteSql(connection, batch)
            Catch ex As Exception
                ___BRDebug.ReportError("running a SQL script on the database", ex, silentMode)
                ' Batches that ran before the failing one stay applied. Later batches are not run.
                Return False
            End Try
        Next
        Return True
    End Function

    Private Sub ExecuteSql(connection As SqlConnection, sql As String)
        Using command As New SqlCommand(sql, connection)
            command.ExecuteNonQueryRetry(5, 250)
        End Using
    End Sub

    ''' <summary>Records when and by which software the database (its SubType row of DescriptionV5) was last used.</summary>
    Public Async Function SetDatabaseLastAccessedAsync(connectionString As String, subType As Integer, lastAccessedUtc As Date, software As String, silentMode As Boolean) As Task(Of Boolean)
        Try
            Using connection As New SqlConnection(connectionString)
                Await connection.OpenAsync()
                Using command As New SqlCommand("UPDATE [DescriptionV5] SET [LastAccessedDateUtc]=@date, [LastAccessedSoftware]=@software WHERE [SubType]=@subType", connection)
                    command.Parameters.Add("@date", SqlDbType.DateTime).Value = lastAccessedUtc
                    command.Parameters.Add("@software", SqlDbType.NVarChar, 255).Value = If(software, "")
                    command.Parameters.Add("@subType", SqlDbType.Int).Value = subType
                    ' The result is True only when a row with that SubType was updated. A database
                    ' without that row returns False without reporting anything.
                    Return Await command.ExecuteNonQueryRetryAsync(5, 250) > 0
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("recording when the database was last accessed", ex, silentMode)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The connection string with only the keywords SqlClient accepts (older strings may carry
    ''' e.g. an OLE DB "Provider"), so it can be used to connect.
    ''' </summary>
    Public Function SanitiseConnectionString(connectionString As String) As String
        Dim source As New DbConnectionStringBuilder()
        Dim result As New SqlConnectionStringBuilder()
        Try
            ' A malformed string, for example one with unbalanced quotes, throws ArgumentException
            ' while being parsed, and the result is then "".
            source.ConnectionString = If(connectionString, "")
        Catch ex As ArgumentException
            Return ""
        End Try
        For Each key As String In source.Keys
            Try
                ' DbConnectionStringBuilder accepts any keyword. SqlConnectionStringBuilder throws
                ' for one it does not know, such as Provider, or for a value it cannot take, and
                ' that keyword is dropped.
                result(key) = source(key)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is KeyNotFoundException
                ___BRDebug.Append($"Connection string keyword '{key}' dropped", DebugMode.Normal, DebugIndent.None)
            End Try
        Next
        ' The rebuilt string uses SqlConnectionStringBuilder's keyword forms and leaves out the
        ' dropped keywords.
        Return result.ConnectionString
    End Function
#End Region

End Module
End Namespace
