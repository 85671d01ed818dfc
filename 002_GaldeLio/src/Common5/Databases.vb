' Finds, describes and creates SQL Server databases that hold a description table, all through
' shared methods. ReadDatabaseDescriptions and its Async twin turn the rows of DescriptionV5 (or
' the older Description table) on one open connection into DatabaseDescription objects.
' ReadAllDatabaseDescriptions and its Async twin list the online, accessible user databases on a
' server and open each one to call those readers. They keep one row per database that matches the
' requested type and cap the count. CreateDatabase builds and configures a database if it is
' absent, then hands a connection to it to ValidateDatabase. The two legacy methods convert a
' description to and from a flat key=value string.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading
Imports System.Xml
Imports GaldeLio.Common5.DatabaseDescription
Namespace Common5
''' <summary>
''' A set of routines that deal with a collection of databases on a single server.
''' </summary>
Public Class Databases

    ''' <summary>
    ''' A shared constructor runs once, before the first use of any shared member, so InitDebug has
    ''' run before EnterMethod or ExitMethod are first called.
    ''' </summary>
    Shared Sub New()
        Call InitDebug()
    End Sub

    ''' <summary>
    ''' Reads all of the databases from the specified database connection.
    ''' </summary>
    Public Shared Function ReadDatabaseDescriptions(ByVal databaseConnection As SqlConnection,
                                                    Optional ByVal transaction As SqlTransaction = Nothing,
                                                    Optional ByVal silentMode As Boolean = False) As List(Of DatabaseDescription)
        ' A missing connection gives Nothing, just as a missing table or any exception does; only
        ' a readable table yields a list, which is empty when the table has no rows.
        If (databaseConnection Is Nothing) Then Return Nothing
        Dim _databases As New List(Of DatabaseDescription)
        Try
            Dim newDb As Boolean
            ' DescriptionV5 is checked first, so a database holding both tables is always read in
            ' the newer format; newDb then picks the table name and the columns read below.
            If DatabaseFn.CheckTableExists(databaseConnection, "DescriptionV5", transaction, silentMode) Then
                newDb = True
            ElseIf DatabaseFn.CheckTableExists(databaseConnection, "Description", transaction, silentMode) Then
                newDb = False
            Else
                Return Nothing
            End If
            ' The table name comes only from the two fixed literals chosen by newDb, never from
            ' input.
            Using sqlCom As New SqlCommand(
            String.Format("SELECT * FROM {0}", IIf(newDb, "DescriptionV5", "Description")), databaseConnection, transaction)
                ' The timeout is in seconds, so a slow read fails after 15 seconds and lands in
                ' the catch, which returns Nothing.
                sqlCom.CommandTimeout = 15
                Using reader As SqlDataReader = sqlCom.ExecuteReader

                    While reader.Read

                        Dim _db As New DatabaseDescription
                        With _db
                            ' Name and connection string come from the connection, not the row, so
                            ' every row read from one database carries the same values.
                            .DBName = databaseConnection.Database
                            .DBConnect = databaseConnection.ConnectionString
                            .DatabaseType = reader.SafeItem("Type", DatabaseDescription.DatabaseTypeEnum.Error)
                            If newDb Then
                                ' SubType exists only in the V5 table; for the older table the
                                ' property is not assigned here.
                                .DatabaseSubType = reader.SafeItem("SubType", 0)
                            End If
                            .Description = reader.SafeItem("Description", "")
                            .Version = reader.SafeItem("Version", 0.0!)
                            If newDb Then
                                ' V5 stores a real date column; the older table stores text that
                                ' is parsed in the current culture, and a failed TryParse leaves
                                ' Date.MinValue.
                                .LastAccessedDateTime = reader.SafeItem("LastAccessedDateUtc", Date.MinValue)
                            Else
                                Date.TryParse(reader.SafeItem("LastAccessed", "").ToString, .LastAccessedDateTime)
                            End If
                            .LastAccessedSoftware = reader.SafeItem("LastAccessedSoftware", "")
                        End With
                        _databases.Add(_db)

                    End While

                End Using

            End Using

            Return _databases

        Catch ex As Exception
            ' Any failure, such as a missing column or a timeout, discards the rows read so far
            ' and returns Nothing rather than a partial list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only there to load database descriptions from the old legacy style database descriptions
    ''' </summary>
    Public Shared Function GetDatabaseDescriptionLegacySerialisation(ByVal description As DatabaseDescription) As String
        ' Produces one string by nesting calls: the innermost starts from "" and adds DBConnect,
        ' and each outer call adds the next key, so the keys follow the order of the lines below,
        ' ending with LastAccessedSoftware.
        If (description Is Nothing) Then Return ""
        With description
            ' Numbers go through ToInvariantString and the time through XmlConvert in UTC mode, so
            ' the text does not depend on the machine culture and can be read back by
            ' SetDatabaseDescriptionLegacySerialisation.
            Return AddStringSection2(AddStringSection2(AddStringSection2(AddStringSection2(
            AddStringSection2(AddStringSection2(AddStringSection2(AddStringSection2("",
            "DBConnect", .DBConnect, "=", True, " "),
            "DBName", .DBName, "=", True, " "),
            "Description", .Description, "=", True, " "),
            "PSQDBType", .DatabaseType.ToInvariantString(), "=", True, " "),
            "PSQDBSubType", .DatabaseSubType.ToInvariantString(), "=", True, " "),
            "PSQVersion", .Version.ToInvariantString(), "=", True, " "),
            "LastAccessed", XmlConvert.ToString(.LastAccessedDateTime, XmlDateTimeSerializationMode.Utc), "=", True, " "),
            "LastAccessedSoftware", .LastAccessedSoftware, "=", True, " ")
        End With
    End Function

    ''' <summary>
    ''' Only there to read old legacy style database descriptions
    ''' </summary>
    Public Shared Function SetDatabaseDescriptionLegacySerialisation(ByVal description As DatabaseDescription, ByVal value As String) As Boolean
        ' Reads each key back out of value with the same separators the writer uses; the only
        ' False result is a missing description, and keys absent from the text come back as
        ' whatever GetStringSection2 returns for them.
        If (description Is Nothing) Then Return False
        With description
            .DBConnect = GetStringSection2(value, "DBConnect", "=", True, " ", True)
            .DBName = GetStringSection2(value, "DBName", "=", True, " ", True)
            .Description = GetStringSection2(value, "Description", "=", True, " ", True)
            ' Val reads the leading number and ignores the rest, so "3x" gives 3 and "abc" or an
            ' empty section gives 0 before CInt.
            .DatabaseType = CInt(Val(GetStringSection2(value, "PSQDBType", "=", True, " ", True)))
            .DatabaseSubType = CInt(Val(GetStringSection2(value, "PSQDBSubType", "=", True, " ", True)))
            Dim v = GetStringSection2(value, "PSQVersion", "=", True, " ", True)
            ' Zero, negative or non-numeric versions become 0, and the invariant parse runs only on
            ' text Val saw as positive.
            If Val(v) > 0 Then
                .Version = Single.Parse(v, CultureInfo.InvariantCulture)
            Else
                .Version = 0
            End If
            ' Unreadable or missing time text throws inside XmlConvert; the empty catch keeps the
            ' previous value of LastAccessedDateTime instead of failing the whole read.
            Try : .LastAccessedDateTime = XmlConvert.ToDateTime(GetStringSection2(value, "LastAccessed", "=", True, " ", True), XmlDateTimeSerializationMode.Unspecified) : Catch : End Try
            .LastAccessedSoftware = GetStringSection2(value, "LastAccessedSoftware", "=", True, " ", True)
        End With
        ' True only means a description object was given; it does not mean every key was found.
        Return True
    End Function

    ''' <summary>
    ''' Finds all valid databases on the specified server connection.
    ''' </summary>
    ''' <returns>A list with all valid databases or Nothing if the connection fails</returns>
    <Obsolete("GetAllDatabases is obsolete, use ReadAllDatabaseDescriptions instead", True)>
    Public Shared Function GetAllDatabases(ByVal connectionString As String,
                                           ByVal databaseType As DatabaseTypeEnum,
                                           Optional ByVal maximumNumberToFind As Integer = -1,
                                           Optional ByVal silentMode As Boolean = False) As List(Of DatabaseDescription)

        ' With the error flag set to True in the attribute, any call to this method fails to
        ' compile, so this body is never reached from new code.
        Return Nothing
    End Function


    ''' <summary>
    ''' Runs in two phases: a single connection lists candidate database names, then each candidate
    ''' is opened in parallel and its description table read. Returns Nothing when there is no
    ''' connection string, when the listing fails, or when nothing matches.
    ''' </summary>
    Public Shared Function ReadAllDatabaseDescriptions(ByVal connectionString As String,
                                           ByVal databaseType As DatabaseTypeEnum,
                                           Optional ByVal maximumNumberToFind As Integer = -1,
                                           Optional ByVal silentMode As Boolean = False) As List(Of DatabaseDescription)

        EnterMethod()


        ' The colon keeps ExitMethod and Return on the single-line If, so both run only when the
        ' string is empty.
        If String.IsNullOrEmpty(connectionString) Then ExitMethod("No connectionString specified") : Return Nothing

        ' A trailing ";" is added first so the pooling key, and any later edit, starts a new key
        ' rather than extending the last value.
        If Right$(connectionString, 1) <> ";" Then connectionString &= ";"
        ' Pooling is switched off only when the caller did not set it, so each connection opened
        ' below is a new physical connection that closes on disposal.
        If connectionString.IndexOf("pooling=", StringComparison.InvariantCultureIgnoreCase) < 0 Then connectionString &= "pooling=false;"

        Dim _DBNames As New List(Of String)
        Try
            Using sqlCon As New SqlConnection(connectionString)
                sqlCon.Open()
                ' state = 0 keeps only ONLINE databases and HAS_DBACCESS = 1 only those the
                ' current login can enter, so the later per-database opens are not attempted on
                ' the rest.
                Using sqlCom As New SqlCommand("SELECT [Name] from sys.databases WHERE  (state = 0) AND (HAS_DBACCESS(name) = 1);", sqlCon)
                    Using reader As SqlDataReader = sqlCom.ExecuteReader
                        Dim s As String
                        While reader.Read
                            s = reader.SafeItem("Name", "")
                            ' Lower-casing makes the system name check case-insensitive, so
                            ' "Master" is skipped as well as "master".
                            Select Case s.ToLower
                                Case "master", "model", "msdb", "tempdb", "reportserver", "reportservertempdb"
                                'the system databases are not checked
                                Case Else
                                    If s.IndexOf("$"c) >= 0 Then Continue While 'ignore databases with a $ in it (they does not seem to be accessible)

                                    _DBNames.Add(s)
                            End Select
                        End While
                        reader.Close()
                    End Using
                End Using
                sqlCon.Close()
            End Using
        Catch sqlex As SqlException
            ' The password is removed from the connection string before it is placed in the error
            ' text.
            ReportError($"opening a connection to the database server '{RedactConnectionString(connectionString)}'", sqlex, silentMode)
            ExitMethod("failed to open connection (sqlexception)")
            Return Nothing
        Catch ex As Exception
            ReportError($"opening a connection to the database server '{RedactConnectionString(connectionString)}'", ex, silentMode)
            ExitMethod("failed to open connection")
            Return Nothing
        End Try


        ' A ConcurrentBag is used because several parallel iterations add to it at the same time.
        Dim foundDbs As New ConcurrentBag(Of DatabaseDescription)


        If _DBNames.Count > 0 Then

            ' Each name is handled on its own connection; the order in which databases finish is
            ' not fixed, so the list is sorted before it is returned.
            Parallel.ForEach(_DBNames, Sub(dbname, state)
                                                Try
                                                    ' The builder sets Initial Catalog, quoting a name
                                                    ' that holds ";" or "=", and overrides any catalog
                                                    ' the caller set.
                                                    Using SQLCN As New SqlConnection(New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = dbname}.ConnectionString)
                                                        SQLCN.Open()
                                                        ' The same silentMode is passed down, but
                                                        ' ReadDatabaseDescriptions returns Nothing on its
                                                        ' own errors, so a database without a description
                                                        ' table is skipped here without a report.
                                                        Dim descriptions = ReadDatabaseDescriptions(SQLCN, Nothing, silentMode)
                                                        If descriptions IsNot Nothing AndAlso descriptions.Count > 0 Then
                                                            ' Only the row with SubType 0 represents the
                                                            ' database; SingleOrDefault gives Nothing when there
                                                            ' is no such row and throws when there are two, and
                                                            ' that exception ends in the catch below, dropping
                                                            ' only this database.
                                                            Dim targetDB = descriptions.Where(Function(d) d.DatabaseSubType = 0).Select(Function(d) d).SingleOrDefault
                                                            If targetDB IsNot Nothing Then
                                                                ' Any matches every type; otherwise the stored type
                                                                ' must equal the requested one exactly.
                                                                If databaseType = DatabaseTypeEnum.Any Or targetDB.DatabaseType = databaseType Then
                                                                    foundDbs.Add(targetDB)
                                                                    ' A maximum of -1 means no limit. Stop prevents
                                                                    ' further databases from being started and Return
                                                                    ' ends this iteration (the Using still disposes the
                                                                    ' connection); iterations already running may still
                                                                    ' add, so the result is trimmed at the end.
                                                                    If maximumNumberToFind >= 0 And foundDbs.Count >= maximumNumberToFind Then
                                                                        state.Stop()
                                                                        Return
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                        ' Close runs only when the cap was not reached; on
                                                        ' the early Return the Using block still closes the
                                                        ' connection.
                                                        SQLCN.Close()
                                                    End Using
                                                Catch ex As Exception

                                                End Try
                                            End Sub)
        End If

        ' The logged count can exceed the returned count, because the trim happens on the next
        ' line.
        ExitMethod("Success - found " & foundDbs.Count.ToString)
        ' Example: with maximumNumberToFind = 2 and three parallel iterations each adding before
        ' any sees the cap, the bag holds three, which are sorted by DBName and cut to the first
        ' two. A value of -1 or 0 takes Integer.MaxValue, so nothing is cut.
        If foundDbs.Count > 0 Then Return foundDbs.ToList.OrderBy(Function(o) If(o Is Nothing, "", o.DBName)).Take(If(maximumNumberToFind > 0, maximumNumberToFind, Integer.MaxValue)).ToList
        ' No match gives Nothing, not an empty list, so callers must test for Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Creates a new database with the specified database name on the specified server connection.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    ''' <param name="databaseName">The name of the db.</param>
    ''' <returns>True if successful.</returns>
    Public Shared Function CreateDatabase(ByVal connectionString As String, databaseName As String, databaseType As DatabaseTypeEnum, ByVal silentMode As Boolean) As Boolean
        ' Forwards with an empty description, so both overloads follow the same path.
        Return CreateDatabase(connectionString, databaseName, databaseType, "", silentMode)
    End Function

    ''' <summary>
    ''' Creates a new database with the specified database name on the specified server connection.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    ''' <param name="databaseName">The name of the db.</param>
    ''' <returns>True if successful.</returns>
    Public Shared Function CreateDatabase(ByVal connectionString As String, databaseName As String, databaseType As DatabaseTypeEnum, description As String, ByVal silentMode As Boolean) As Boolean
        EnterMethod()

        ' Only the connection string is checked here; databaseName is passed on as given.
        If String.IsNullOrEmpty(connectionString) Then ExitMethod("no connection string") : Return False

        If Right$(connectionString, 1) <> ";" Then connectionString &= ";"


        ' An existing database skips the create and configure steps but still goes through the
        ' validation below, so calling this on an existing database validates it.
        If CheckDatabaseExists(connectionString, databaseName, silentMode) = False Then

            Try

                Using wait As New WaitCursor
                    Using sqlCN As New SqlConnection(connectionString)
                        sqlCN.Open()

                        Try
                            ' The name is placed in brackets after EscapeIdentifier doubles any
                            ' "]", so a name holding "]" stays one identifier.
                            Using sqlCom As New SqlCommand(String.Format("CREATE DATABASE [{0}]", EscapeIdentifier(databaseName)), sqlCN)
                                Dim ret = sqlCom.ExecuteNonQuery()
                                ' A zero count is treated as a failure without an exception and
                                ' ends the method before any ALTER is sent.
                                If ret = 0 Then ExitMethod("database was not created (no error)") : Return False
                            End Using
                        Catch ex As Exception
                            ' The cursor override is switched off before ReportError runs, and
                            ' each catch below does the same.
                            wait.DisableCursorOverride = True
                            ReportError($"creating the database {databaseName} on server '{RedactConnectionString(connectionString)}'", ex, silentMode)
                            ExitMethod("Failed to create database")
                            Return False
                        End Try

                        Try
                            ' The ALTER steps run in a fixed order on the server-level connection;
                            ' a failure in any step returns False at once and the later steps are
                            ' not sent.
                            Using sqlCom As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET READ_COMMITTED_SNAPSHOT ON", EscapeIdentifier(databaseName)), sqlCN)
                                Dim ret = sqlCom.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            wait.DisableCursorOverride = True
                            ReportError("SQL altering the database to set the Database Isolation Level", ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "Failed to ALTER the database to set the isolation level")
                            Return False
                        End Try
                        Try

                            ' WITH ROLLBACK IMMEDIATE rolls back open transactions of other
                            ' sessions in the database so the option can be set without waiting
                            ' for them.
                            Using sqlCom As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET ENABLE_BROKER WITH ROLLBACK IMMEDIATE", EscapeIdentifier(databaseName)), sqlCN)
                                Dim ret = sqlCom.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            wait.DisableCursorOverride = True
                            ReportError("SQL altering the database to activate the SQL Broker", ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "Failed to ALTER the database to ENABLE BROKER")
                            Return False
                        End Try
                        Try
                            ' With AUTO_CLOSE OFF the database stays open after its last user
                            ' disconnects instead of being shut down.
                            Using sqlCom As New SqlCommand(String.Format("ALTER DATABASE [{0}] SET AUTO_CLOSE OFF WITH NO_WAIT ", EscapeIdentifier(databaseName)), sqlCN)
                                Dim ret = sqlCom.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            wait.DisableCursorOverride = True
                            ReportError("SQL altering the database to disable auto-close", ex, silentMode)
                            ExitMethod2(DebugMode.Normal, "Failed to ALTER the database to SET AUTO_CLOSE OFF WITH NO_WAIT ")
                            Return False
                        End Try
                        sqlCN.Close()
                    End Using

                End Using

            Catch ex As Exception
                ' Reached when opening the server connection fails, or on any exception outside
                ' the inner Try blocks.
                ReportError($"opening a connection to the database server '{RedactConnectionString(connectionString)}'", ex, silentMode)
                ExitMethod("Failed to connect to server")
                Return False
            End Try


        End If

        Try

            ' This second connection selects the new or existing database as its catalog, since
            ' ValidateDatabase works on the database the connection points at.
            Using sqlCN As New SqlConnection(New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = databaseName}.ConnectionString)
                sqlCN.Open()


                ' The type and description are passed on so ValidateDatabase can check the
                ' structure against them; its False result ends this method with False.
                If ValidateDatabase(sqlCN, databaseType, description, silentMode) = False Then ExitMethod("Failed to validate") : Return False
                sqlCN.Close()
            End Using
        Catch ex As Exception
            ' Both a failed open of the target database and an exception inside validation are
            ' reported here and return False.
            ReportError($"opening a connection to the database to validate it's structure'{RedactConnectionString(connectionString)}'", ex, silentMode)
            ExitMethod("Failed to connect to DB to validate structure")
            Return False
        End Try

        ' True means the database existed or was created and configured, and validation passed.
        ExitMethod("Success")
        Return True
    End Function

    ''' <summary>
    ''' Reads all of the databases from the specified database connection.
    ''' </summary>
    Public Shared Async Function ReadDatabaseDescriptionsAsync(ByVal databaseConnection As SqlConnection,
                                                               Optional ByVal transaction As SqlTransaction = Nothing,
                                                               Optional ByVal silentMode As Boolean = False) As Task(Of List(Of DatabaseDescription))
        ' Same rules as the synchronous version: Nothing for a missing connection, a missing table
        ' or any error, and an empty list for an empty table.
        If (databaseConnection Is Nothing) Then Return Nothing
        Dim _databases As New List(Of DatabaseDescription)
        Try
            Dim newDb As Boolean
            ' The table checks stay synchronous; only the query and the row reads are awaited.
            If DatabaseFn.CheckTableExists(databaseConnection, "DescriptionV5", transaction, silentMode) Then
                newDb = True
            ElseIf DatabaseFn.CheckTableExists(databaseConnection, "Description", transaction, silentMode) Then
                newDb = False
            Else
                Return Nothing
            End If
            Using sqlCom As New SqlCommand(
            String.Format("SELECT * FROM {0}", IIf(newDb, "DescriptionV5", "Description")), databaseConnection, transaction)
                sqlCom.CommandTimeout = 15
                ' The reader has no cancellation token, so once started the read runs until it
                ' ends, fails or hits the 15-second timeout.
                Using reader = Await sqlCom.ExecuteReaderAsync

                    While Await reader.ReadAsync

                        Dim _db As New DatabaseDescription
                        With _db
                            .DBName = databaseConnection.Database
                            .DBConnect = databaseConnection.ConnectionString
                            .DatabaseType = reader.SafeItem("Type", DatabaseDescription.DatabaseTypeEnum.Error)
                            If newDb Then
                                .DatabaseSubType = reader.SafeItem("SubType", 0)
                            End If
                            .Description = reader.SafeItem("Description", "")
                            .Version = reader.SafeItem("Version", 0.0!)
                            If newDb Then
                                .LastAccessedDateTime = reader.SafeItem("LastAccessedDateUtc", Date.MinValue)
                            Else
                                ' A failed parse leaves Date.MinValue, as in the synchronous
                                ' reader.
                                Date.TryParse(reader.SafeItem("LastAccessed", "").ToString, .LastAccessedDateTime)
                            End If

                            .LastAccessedSoftware = reader.SafeItem("LastAccessedSoftware", "")
                        End With
                        _databases.Add(_db)

                    End While

                End Using

            End Using
            Return _databases

        Catch ex As Exception
            ' Exceptions, cancellation among them, are turned into Nothing and do not reach the
            ' caller.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds all valid databases on the specified server connection.
    ''' </summary>
    ''' <returns>A list with all valid databases or Nothing if the connection fails</returns>
    Public Shared Async Function ReadAllDatabaseDescriptionsAsync(ByVal connectionString As String,
                                           ByVal databaseType As DatabaseTypeEnum,
                                           ct As CancellationToken,
                                           Optional ByVal maximumNumberToFind As Integer = -1,
                                           Optional ByVal silentMode As Boolean = False) As Task(Of List(Of DatabaseDescription))

        ' Same two phases as ReadAllDatabaseDescriptions, but it starts one task per database at
        ' once and awaits them all instead of using Parallel.ForEach.
        EnterMethod()

        If String.IsNullOrEmpty(connectionString) Then ExitMethod("No connectionString specified") : Return Nothing

        If Right$(connectionString, 1) <> ";" Then connectionString &= ";"
        ' Pooling is switched off only when the caller did not set it, as in the synchronous
        ' method.
        If connectionString.IndexOf("pooling=", StringComparison.InvariantCultureIgnoreCase) < 0 Then connectionString &= "pooling=false;"

        Dim _DBNames As New List(Of String)
        Try
            Using sqlCon As New SqlConnection(connectionString)
                ' The token reaches the open, the listing query and its row reads, so cancelling
                ' during the listing phase ends the method with Nothing.
                Await sqlCon.OpenAsync(ct)
                Using sqlCom As New SqlCommand("SELECT [Name] from sys.databases WHERE  (state = 0) AND (HAS_DBACCESS(name) = 1);", sqlCon)
                    ' The listing query runs through ExecuteReaderRetryAsync with the token and
                    ' the values 5 and 250 instead of a plain ExecuteReaderAsync.
                    Using reader As SqlDataReader = Await DatabaseFn.ExecuteReaderRetryAsync(sqlCom, ct, 5, 250)
                        Dim s As String
                        While Await reader.ReadAsync(ct)
                            s = reader.SafeItem("Name", "")
                            Select Case s.ToLower
                                Case "master", "model", "msdb", "tempdb", "reportserver", "reportservertempdb"
                                Case Else
                                    ' Names holding "$" are skipped as in the synchronous method.
                                    If s.IndexOf("$"c) >= 0 Then Continue While
                                    _DBNames.Add(s)
                            End Select
                        End While
                        reader.Close()
                    End Using
                End Using
                sqlCon.Close()
            End Using
        Catch ex As TaskCanceledException
            ' A cancelled listing returns Nothing without calling ReportError, so it is not
            ' reported as an error.
            ExitMethod("cancelled by cancellationToken")
            Return Nothing
        Catch sqlex As SqlException
            ReportError($"opening a connection to the database server '{RedactConnectionString(connectionString)}'", sqlex, silentMode)
            ExitMethod("failed to open connection (sqlexception)")
            Return Nothing
        Catch ex As Exception
            ReportError($"opening a connection to the database server '{RedactConnectionString(connectionString)}'", ex, silentMode)
            ExitMethod("failed to open connection")
            Return Nothing
        End Try

        Dim foundDbs As New ConcurrentBag(Of DatabaseDescription)
        ' Each task is kept so Task.WhenAll can wait for the whole set before the results are
        ' read.
        Dim databaseTasks = New List(Of Task)
        If _DBNames.Count > 0 Then

            For Each dbName As String In _DBNames
                ' One task is started per name with no limit, so a server with many databases
                ' opens that many connections at the same time.
                databaseTasks.Add(Task.Run(
                    Async Function()
                        Try
                            Using SQLCN As New SqlConnection(New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = dbName}.ConnectionString)
                                ' The token stops only the open; the description read that follows
                                ' is not cancelled by it.
                                Await SQLCN.OpenAsync(ct)
                                Dim descriptions = Await ReadDatabaseDescriptionsAsync(SQLCN, Nothing, silentMode)
                                If descriptions IsNot Nothing AndAlso descriptions.Count > 0 Then
                                    ' As in the synchronous method, only a single SubType 0 row
                                    ' counts, and two such rows throw into the catch that drops
                                    ' this database.
                                    Dim targetDB = descriptions.Where(Function(d) d.DatabaseSubType = 0).Select(Function(d) d).SingleOrDefault
                                    If targetDB IsNot Nothing Then
                                        If databaseType = DatabaseTypeEnum.Any Or targetDB.DatabaseType = databaseType Then
                                            foundDbs.Add(targetDB)
                                            If maximumNumberToFind >= 0 And foundDbs.Count >= maximumNumberToFind Then
                                                ' Exit Function ends only this task; the other tasks
                                                ' keep running and may add more, so the result is
                                                ' trimmed at the end.
                                                Exit Function
                                            End If
                                        End If
                                    End If
                                End If

                                ' Close is skipped on the early Exit Function; disposal of the
                                ' Using still closes the connection.
                                SQLCN.Close()
                            End Using
                        Catch ex As TaskCanceledException

                        Catch ex As Exception

                        End Try
                    End Function))

            Next
            Try
                ' Each task catches its own exceptions, so WhenAll mostly completes normally, and
                ' the catches here keep any remaining failure or cancellation from ending the
                ' method before the results are read.
                Await Task.WhenAll(databaseTasks)
            Catch ex As TaskCanceledException

            Catch ex As Exception

            End Try
        End If
        ExitMethod("Success - found " & foundDbs.Count.ToString)
        ' Sorting and trimming match the synchronous method: with a cap of 2 and three found, the
        ' two lowest DBName values are kept.
        If foundDbs.Count > 0 Then Return foundDbs.ToList.OrderBy(Function(o) If(o Is Nothing, "", o.DBName)).Take(If(maximumNumberToFind > 0, maximumNumberToFind, Integer.MaxValue)).ToList
        Return Nothing
    End Function

    ''' <summary>
    ''' Escapes a name for use inside square brackets in SQL.
    ''' </summary>
    Private Shared Function EscapeIdentifier(ByVal name As String) As String
        ' A null name becomes an empty string, and each "]" is doubled, so "a]b" becomes "a]]b",
        ' which reads back as a]b inside [ ].
        Return If(name, "").Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Returns the connection string without its password, for use in messages.
    ''' </summary>
    Private Shared Function RedactConnectionString(ByVal connectionString As String) As String
        ' The builder parses the string, so the returned text is its rebuilt form without the
        ' Password key rather than the original text with one part cut out.
        Try
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            builder.Remove("Password")
            Return builder.ConnectionString
        Catch
            ' A string the builder cannot parse gives an empty text, so the original string never
            ' appears in an error message.
            Return ""
        End Try
    End Function
End Class
End Namespace
