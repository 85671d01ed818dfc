' Opens a named SQL Server database for the class and prepares it for use. A full open connects,
' validates the database, checks server options and starts query notifications. It then creates or
' upgrades the schema from a stored version number, makes sure each playout station has its log
' tables, and migrates legacy scheduling data; a partial open only reads the description and the
' stations. Schema changes are gathered as tuples of script name, SQL text and a flag that marks
' statements to replay on every station's own log table. Embedded table scripts are placed ahead
' of the inline statements, and the whole list runs in order on one connection, with the new
' version written only after every statement succeeds. The version read before upgrading stays in
' a local, and it later drives one-off data migrations for clocks, assignment sets and station
' rules.
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadDatabaseCore5.Schedule.InstantTrack
Imports GaldeLio.MyriadDatabaseCore5.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.AttributeTypeInfo

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

    ''' <summary>
    ''' Open a Myriad Database
    ''' </summary>
    Public Async Function OpenDatabaseAsync(ByVal databaseName As String, ByVal databaseConnect As String,
                                            ByVal fullOpen As Boolean, ByVal silentMode As Boolean) As Task(Of Boolean)

        ' The debug mode constant is passed to every EnterMethod2, ExitMethod2 and Append call in
        ' this method, so each exit path, success or failure, is logged against the same routine
        ' setting.
        Const DEBUG_THIS_ROUTINE As DebugMode = DebugMode.Normal
        EnterMethod2(DEBUG_THIS_ROUTINE, $"DatabaseName:'{databaseName}',DatabaseConnect:'{databaseConnect}', " &
                    $"fullOpen:{fullOpen.ToString()}")

        ' VB string equality treats Nothing as equal to an empty string, so a Nothing name is
        ' rejected here just like an empty one, before any state on the object has been changed.
        If (databaseName = "") Then
            ExitMethod2(DEBUG_THIS_ROUTINE, "No databaseName specified")
            Return (False)
        End If

        ' The same Nothing-or-empty rule applies to the connection argument; this check also runs
        ' before DatabaseName is assigned, so a rejected call leaves the stored name untouched.
        If (databaseConnect = "") Then
            ExitMethod2(DEBUG_THIS_ROUTINE, "No databaseConnect specified")
            Return (False)
        End If

        ' DatabaseName is stored before any connection attempt, so it keeps the new name even when
        ' the open later fails and returns False.
        Me.DatabaseName = databaseName

        ' ServerConnectionString receives the sanitised string before any catalog is added; the
        ' database connection string built next is derived from this same sanitised value.
        Dim connectString As String = SanitiseConnectionString(databaseConnect)
        ServerConnectionString = connectString
        ' ServerConnectionString keeps the string without a catalog; only the database
        ' connection gets Initial Catalog, set through the builder so a name holding ";" or "="
        ' is quoted. The string ends with ";" so that flags can be appended to it.
        connectString = New SqlConnectionStringBuilder(connectString) With {.InitialCatalog = databaseName}.ConnectionString & ";"

        ' Set only when the stored version reads 0 during a full open; after the schema work it
        ' decides whether the initial settings for station 0 are changed and written.
        Dim createNewDatabase As Boolean = False

        ' One connection carries the whole open: validation, description reads, every upgrade
        ' statement and the per-station log checks all run on it, and the Using block disposes of
        ' it on every early Return.
        Using objConnect As New SqlConnection

            objConnect.ConnectionString = connectString

            Try
                ' Opening is synchronous even though the method is async;
                ' _DatabaseConnectionString is only kept after the connection succeeds, and the
                ' dependency listener below is keyed by that same string.
                objConnect.Open()
                _DatabaseConnectionString = connectString
            Catch ex As Exception
                ' On failure the stored database connection string is cleared, so no value from an
                ' earlier open survives a failed one.
                _DatabaseConnectionString = ""
                ' The error text is built from a builder copy of the connection string with its
                ' Password entry removed, so the reported string does not include that entry.
                Dim safeConnectString As New SqlConnectionStringBuilder(connectString)
                safeConnectString.Remove("Password")
                ReportError($"connecting to the database '{safeConnectString.ConnectionString}'", ex, silentMode)
                ExitMethod2(DEBUG_THIS_ROUTINE, "Could not connect to the database", ex.Message)
                Return (False)
            End Try

            ' Holds the version read from the description before any upgrade. It is never
            ' refreshed after the new version is written, so the migration blocks further down
            ' compare against the pre-upgrade value. It stays 0 on a partial open and when no
            ' description list could be read.
            Dim databaseVersion As Single = 0

            ' A full open runs validation, option checks, notifications, schema upgrades,
            ' log-table checks and data migrations; otherwise the Else branch reads only the
            ' description and stations.
            If (fullOpen) Then

                ' Don't do checking if we only need to read the table content in.. as this can make things slower

                If (Not ValidateDatabase(objConnect, DatabaseDescription.DatabaseTypeEnum.MyriadDB5, silentMode)) Then
                    ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to validate database")
                    Return (False)
                End If

                ' The required options are combined as a bit mask and checked in one call; a
                ' failure aborts the open before notifications or any schema work start.
                If (Not CheckSQLDatabaseOptions(objConnect, databaseName, CheckSQLDbOptionsFlags.HasValidOwner Or CheckSQLDbOptionsFlags.ReadCommittedSnapshotIsOn Or
                                                    CheckSQLDbOptionsFlags.BrokerIsEnabled Or
                                                    CheckSQLDbOptionsFlags.SetAutoCloseToOff, silentMode)) Then
                    ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to check DB options")
                    Return (False)
                End If

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Setup Dependency Notifications
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If (Not _DependencyConnectionStrings.ContainsKey(_DatabaseConnectionString)) Then
                    ' SqlDependency.Start is called at most once per distinct connection string
                    ' recorded in _DependencyConnectionStrings, which is checked before the call
                    ' and filled with TryAdd, so reopening the same database does not start
                    ' another listener. Start returns False when a listener already exists for the
                    ' string, and then nothing is recorded. Errors are reported but never stop the
                    ' open.
                    Try
                        If (SqlDependency.Start(_DatabaseConnectionString)) Then
                            _DependencyConnectionStrings.TryAdd(_DatabaseConnectionString, True)
                        End If
                    Catch sqlEx As SqlException
                        ReportError("enabling SQL Notifications for the database", sqlEx, silentMode)
                    Catch ex As Exception
                        ReportError($"attempting to start Sql Notifications for the database '{databaseName}'", ex, silentMode)
                    End Try
                End If

                ' The warning appears only in interactive mode; whether or not notifications can
                ' be requested, the open carries on.
                If (Not CanRequestNotifications() AndAlso Not silentMode) Then
                    MessageBox.Show("This Myriad Database does not support sending notifications to Myriad when data changes, " &
                                    "this can result in delays with the MediaWall or Log Display being updated, " &
                                    "and even log playout not working correctly" & Environment.NewLine & Environment.NewLine &
                                    "Please contact GaldeLio for further information." & Environment.NewLine & Environment.NewLine &
                                    "The Database Connection String is:" & Environment.NewLine & Environment.NewLine &
                                    $"'{_DatabaseConnectionString}'",
                                    "Open Myriad Database",
                                    MessageBoxButton.OK, MessageBoxImage.Warning)
                End If

                ' Becomes True once the upgrade path has run the lookup-table checks and the
                ' stations check; while it stays False the same checks run after the upgrade
                ' block, so each full open performs them exactly once.
                Dim completedV5Fixups = False

                ' Now make sure all our tables are up to date - Check if the db version is lower than the code needs
                Dim databaseUpgrades As New List(Of Tuple(Of String, String, Boolean))

                ' Descriptions are read on the open connection; a Nothing result skips the whole
                ' upgrade section, leaving databaseVersion at 0 and completedV5Fixups False.
                Dim databases = Await ReadDatabaseDescriptionsAsync(objConnect, Nothing, silentMode)

                If (databases IsNot Nothing) Then

                    ' An empty description table is treated as a brand new database: one row with
                    ' Version 0 is inserted and the list is re-read, so the version check below
                    ' reads 0 and takes the full-creation path.
                    If (databases.Count = 0) Then
                        ' This is a new database.. let's write the first entry to it with the version details
                        Using cmdWriteDescription As New SqlCommand("INSERT INTO DescriptionV5 " &
                                       "([Type],[SubType],[Description],[Version],[LastAccessedDateUtc]," &
                                       "[LastAccessedSoftware]) " &
                                       " VALUES (@Type,@SubType,@Description,@Version,@LastAccessedDateUtc," &
                                       "@LastAccessedSoftware)", objConnect)
                            With cmdWriteDescription.Parameters
                                ' SubType 0 and Version 0 matter here: the version lookup below
                                ' only considers SubType 0 rows, and a Version of 0 is what
                                ' selects creation of every table.
                                .Add("@Type", SqlDbType.Int).Value = DatabaseDescription.DatabaseTypeEnum.MyriadDB5
                                .Add("@SubType", SqlDbType.Int).Value = 0
                                .Add("@Description", SqlDbType.NVarChar).Value = "My station's database"
                                .Add("@Version", SqlDbType.Real).Value = 0
                                ' The last-accessed fields start as database nulls rather than a
                                ' date or a software name.
                                .Add("@LastAccessedDateUtc", SqlDbType.Date).Value = DBNull.Value
                                .Add("@LastAccessedSoftware", SqlDbType.NVarChar).Value = DBNull.Value

                                cmdWriteDescription.ExecuteNonQuery()
                            End With
                        End Using

                        databases = Await ReadDatabaseDescriptionsAsync(objConnect, Nothing, silentMode)

                    End If

                    ' Only SubType 0 rows supply the version. No such row yields 0, which is
                    ' handled like a new database, while more than one makes SingleOrDefault throw
                    ' InvalidOperationException, which nothing in this method catches.
                    If (databases.Count > 0) Then

                        ' Do we have a Database description - we should have exactly one..
                        databaseVersion = databases.Where(Function(d) d.DatabaseSubType = 0).Select(Function(d) d.Version).SingleOrDefault()

                        ' Nothing is rebuilt when the stored version already equals or exceeds
                        ' MYRIAD5_DB_VERSIONNUMBER; a database stamped with a higher version also
                        ' skips this whole block.
                        If (databaseVersion < MYRIAD5_DB_VERSIONNUMBER) Then
                            Dim updateScript As String

                            ' Holds names of embedded .sql resources; they are loaded after all
                            ' steps have been chosen and are then placed ahead of the inline
                            ' statements in databaseUpgrades.
                            Dim executeScripts As New List(Of String)

                            ' Version 0 builds every table from its embedded script, in the order
                            ' listed, and flags the open as a new database; none of the
                            ' incremental steps in the Else branch run in this case.
                            If (databaseVersion = 0) Then
                                createNewDatabase = True

                                ' Setup Tables for our V5 Myriad Database
                                ' Add our V5 tables to the table list 

                                executeScripts.AddRange({
                                                            "dbo.Stations.Table.sql",
                                                            "dbo.StationSettings.Table.sql",
                                                            "dbo.StationConnections.Table.sql",
                                                            "dbo.StationRules.Table.sql",
                                                            "dbo.MediaRanges.Table.sql",
                                                            "dbo.Locations.Table.sql",
                                                            "dbo.NoteTypes.Table.sql",
                                                            "dbo.ExternalInfoTypes.Table.sql",
                                                            "dbo.AttributeTypes.Table.sql",
                                                            "dbo.StationAttributes.Table.sql",
                                                            "dbo.Albums.Table.sql",
                                                            "dbo.Artists.Table.sql",
                                                            "dbo.ArtistsExternalInfo.Table.sql",
                                                            "dbo.AdvertLines.Table.sql",
                                                            "dbo.AdvertBreaks.Table.sql",
                                                            "dbo.InstantTrackPresets.Table.sql",
                                                            "dbo.ImporterGroups.Table.sql",
                                                            "dbo.ItemTitles.Table.sql",
                                                            "dbo.MediaArtists.Table.sql",
                                                            "dbo.Media.Table.sql",
                                                            "dbo.DeletedMedia.Table.sql",
                                                            "dbo.MediaInfos.Table.sql",
                                                            "dbo.MediaNotes.Table.sql",
                                                            "dbo.MediaCopyright.Table.sql",
                                                            "dbo.MediaCustomFieldTypes.Table.sql",
                                                            "dbo.MediaCustomFields.Table.sql",
                                                            "dbo.MediaAttributes.Table.sql",
                                                            "dbo.MediaScheduling.Table.sql",
                                                            "dbo.MediaDeck.Table.sql",
                                                            "dbo.MediaDeckShifts.Table.sql",
                                                            "dbo.OcpOutputs.Table.sql",
                                                            "dbo.Log.Table.sql",
                                                            "dbo.LogNotes.Table.sql",
                                                            "dbo.InstantTrackPresets.Table.sql",
                                                            "dbo.PlayLogs.Table.sql",
                                                            "dbo.ClockItems.Table.sql",
                                                            "dbo.Clocks.Table.sql",
                                                            "dbo.ClockAssignmentSetItems.Table.sql",
                                                            "dbo.ClockAssignmentSets.Table.sql",
                                                            "dbo.ScheduleRules.Table.sql",
                                                            "dbo.ScheduleAssignments.Table.sql",
                                                            "dbo.ScheduledRejectedItems.Table.sql",
                                                            "dbo.SplitGroups.Table.sql",
                                                            "dbo.NotificationChannels.Table.sql",
                                                            "dbo.NotificationSubscriptions.Table.sql"
                            })
                            Else

                                ' From here each step is cumulative: a database receives every
                                ' block whose threshold lies above its stored version, in the
                                ' order written. For example, a database at 5.00044 gets
                                ' FailureCode on Log, the PassNumber column, the LogIds index
                                ' script and every later step up to the final one, but none of the
                                ' earlier ones.
                                If (databaseVersion <= 5) Then

                                    ' This is a new check - so it does not really need an updated version - make sure we have our PlayLog Table'
                                    executeScripts.Add("dbo.PlayLogs.Table.sql")

                                End If

                                If (databaseVersion <= 5.00001) Then

                                    updateScript = "CREATE NONCLUSTERED INDEX [IX_MediaContentItem] ON [dbo].[Media]
    (
	    [MediaId] ASC,
	    [ContentType] ASC,
	    [ItemType] ASC
    )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
    "

                                    ' Each upgrade tuple holds a script name (empty for inline
                                    ' SQL), the SQL text and a flag; when the flag is True, the
                                    ' statement is also replayed on every existing per-station log
                                    ' table after its names are rewritten.
                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion <= 5.00002) Then

                                    executeScripts.Add("dbo.AttributeTypes.Table.sql")
                                    executeScripts.Add("dbo.StationAttributes.Table.sql")
                                    executeScripts.Add("dbo.MediaAttributes.Table.sql")

                                End If

                                ' StartOffset is added to the main Log table and, through the True
                                ' flag, to each station's existing log table later in this method.
                                If (databaseVersion < 5.00004) Then

                                    updateScript = "ALTER TABLE [dbo].[Log] ADD [StartOffset] FLOAT;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                ' Each widened MediaCopyright column is its own ALTER statement,
                                ' so the statements run one at a time in list order, and none are
                                ' replayed on the station log tables.
                                If (databaseVersion < 5.00005) Then

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [CopyrightTitle] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Performer] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [RecordingNumber] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [RecordLabel] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [ISRC] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [License] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Composer] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Lyricist] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Publisher] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Promoter] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Address] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [PRS] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Custom1] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Custom2] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Custom3] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[MediaCopyright]  ALTER COLUMN [Custom4] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' Order matters here: EndTriggers is dropped before a column of
                                ' that name is added back, and LastEditLocation is dropped
                                ' separately from the new LastEditLocationId column. All five
                                ' statements are replayed on station log tables.
                                If (databaseVersion < 5.00006) Then

                                    updateScript = "ALTER TABLE [dbo].[Log] ADD [VolumePoints] varchar(4096) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                    updateScript = "ALTER TABLE [dbo].[Log] DROP COLUMN [EndTriggers];"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                    updateScript = "ALTER TABLE [dbo].[Log] ADD [EndTriggers] varchar(4096) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                    updateScript = "ALTER TABLE [dbo].[Log] DROP COLUMN [LastEditLocation];"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                    updateScript = "ALTER TABLE [dbo].[Log] ADD [LastEditLocationId] int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                If (databaseVersion < 5.00007) Then

                                    updateScript = "ALTER TABLE [dbo].[Media] ADD [ItemStatus] int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[Media] ADD [ItemStatusReference] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' Equals on the Single means only a database stored at exactly
                                ' 5.00008F takes this step, unlike the range comparisons around
                                ' it.
                                If (databaseVersion.Equals(5.00008F)) Then

                                    updateScript = "DROP TABLE [dbo].[SplitGroups];"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00009) Then

                                    ' This is a new check - so it does not really need an updated version

                                    executeScripts.Add("dbo.SplitGroups.Table.sql")

                                End If

                                If (databaseVersion < 5.00011) Then

                                    executeScripts.Add("dbo.InstantTrackPresets.Table.sql")

                                End If

                                ' The old index is dropped before the unique one is created. Both
                                ' are flagged for log tables, where the '_Log_' rewrite turns
                                ' IX_Log_ChainType into IX_T_ChainType for a station table named
                                ' T.
                                If (databaseVersion < 5.00012) Then

                                    updateScript = "DROP INDEX [IX_Log_ChainType] ON [dbo].[Log];"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                    updateScript = "CREATE UNIQUE NONCLUSTERED INDEX [IX_Log_UniqueSequence] ON [dbo].[Log]
    (
    	[StationId] ASC,
    	[SequenceBase] ASC,
    	[SequenceIndex] ASC
    )
    INCLUDE ( 	[Reference]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON)
    "

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                ' Bounded on both sides: databases stored above 5 and below
                                ' 5.00014 get the PlayLogs station fix script, while exactly 5 and
                                ' anything from 5.00014 up do not.
                                If (databaseVersion > 5 And databaseVersion < 5.00014) Then

                                    ' This is a new check - so it does not really need an updated version
                                    executeScripts.Add("FixPlayLogsStationID.sql")

                                End If

                                ' The Media index drop is listed before the column change, so it
                                ' executes first.
                                If (databaseVersion < 5.00015F) Then

                                    updateScript = "DROP INDEX [IX_MediaContentOrigLoc] ON [dbo].[Media];"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE [dbo].[Media]  ALTER COLUMN [OriginalMediaLocation] nvarchar(1024) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If


                                ' The NOT NULL columns carry named DEFAULT constraints, so SQL
                                ' Server fills existing Stations rows with 0, 1 and 0 when adding
                                ' them. ParentStationId stays null, which is the value the
                                ' ParentStationId.HasValue test further down checks.
                                If (databaseVersion < 5.00016F) Then

                                    updateScript = "ALTER TABLE dbo.Stations ADD
	ParentStationId int NULL,
	StationType int NOT NULL CONSTRAINT DF_Stations_StationType DEFAULT 0,
    IsEnabled bit NOT NULL CONSTRAINT DF_Stations_IsEnabled DEFAULT 1,
    IsTrainingStation bit NOT NULL CONSTRAINT DF_Stations_IsTrainingStation DEFAULT 0,
	StationReference nvarchar(255) NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00017F) Then

                                    ' new since RADAR started Version 5.40.7003 - 20201128

                                    executeScripts.Add("dbo.ImporterGroups.Table.sql")

                                End If

                                If (databaseVersion < 5.00018F) Then

                                    ' Add the LastMajorEditAction Field to the Current Logs

                                    updateScript = "ALTER TABLE dbo.[Log] ADD LastMajorEditAction int NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                If (databaseVersion < 5.00019F) Then

                                    ' Add the Schedule Assignments Table

                                    executeScripts.Add("dbo.ScheduleAssignments.Table.sql")

                                End If

                                If (databaseVersion < 5.00021F) Then

                                    ' Add the Properties Table

                                    executeScripts.Add("dbo.StationSettings.Table.sql")

                                End If

                                If (databaseVersion < 5.00022F) Then

                                    ' Artist Standardisation

                                    updateScript = "ALTER TABLE dbo.Artists ADD Verified int NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' The four clock tables are queued together; the Instant Track
                                ' conversion after the upgrade runs only for databases below this
                                ' same threshold.
                                If (databaseVersion < 5.00023F) Then

                                    ' Add the Clock Tables

                                    executeScripts.Add("dbo.ClockItems.Table.sql")
                                    executeScripts.Add("dbo.Clocks.Table.sql")
                                    executeScripts.Add("dbo.ClockAssignmentSetItems.Table.sql")
                                    executeScripts.Add("dbo.ClockAssignmentSets.Table.sql")

                                End If

                                If (databaseVersion < 5.00024F) Then

                                    ' Add the Schedule Rules Table

                                    executeScripts.Add("dbo.ScheduleRules.Table.sql")

                                End If

                                If (databaseVersion < 5.00026F) Then

                                    ' Add the Logging/Schedule Adds Table

                                    executeScripts.Add("dbo.MediaScheduling.Table.sql")

                                End If

                                If (databaseVersion < 5.00027F) Then

                                    updateScript = "ALTER TABLE [dbo].[Stations] ADD [UseParentStationSettings] bit;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00028F) Then

                                    ' Add the Notifications Table

                                    executeScripts.Add("dbo.NotificationChannels.Table.sql")
                                    executeScripts.Add("dbo.NotificationSubscriptions.Table.sql")

                                End If

                                If (databaseVersion < 5.00029F) Then

                                    ' Add the Scheduled Rejected Items Table

                                    executeScripts.Add("dbo.ScheduledRejectedItems.Table.sql")

                                End If

                                If (databaseVersion < 5.00031F) Then

                                    updateScript = "ALTER TABLE dbo.Locations ADD SoftwareType int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00032F) Then

                                    updateScript = "ALTER TABLE dbo.Locations ADD SmartTransferMode int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00033F) Then

                                    ' Add Station Connections Table

                                    executeScripts.Add("dbo.StationConnections.Table.sql")

                                End If

                                If (databaseVersion < 5.00034F) Then

                                    ' Add Deleted Media Table

                                    executeScripts.Add("dbo.DeletedMedia.Table.sql")

                                End If

                                ' The ExternalReference column is added before the index that
                                ' includes it; both are inline statements, so list order alone
                                ' sequences them.
                                If (databaseVersion < 5.00035F) Then

                                    updateScript = "ALTER TABLE dbo.Media ADD 	ExternalReference nvarchar(250) NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "CREATE NONCLUSTERED INDEX IX_MediaExternalRef ON dbo.Media
	(MediaId,ExternalReference) WITH( STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00036F) Then

                                    updateScript = "ALTER TABLE dbo.Locations ADD VisibilityFlags int NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))
                                End If

                                ' This step mixes both kinds: the Stations column is an inline
                                ' statement, while OcpOutputs comes from an embedded script that
                                ' will run ahead of all inline statements.
                                If (databaseVersion < 5.00038F) Then

                                    updateScript = "ALTER TABLE dbo.Stations ADD OCPSettings nvarchar(MAX) NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    executeScripts.Add("dbo.OcpOutputs.Table.sql")

                                End If

                                If (databaseVersion < 5.00039F) Then

                                    updateScript = "ALTER TABLE dbo.Locations ADD ConnectionAddressOverride nvarchar(250) NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00041F) Then

                                    updateScript = "ALTER TABLE [dbo].[Log] ADD [SchedulerSettings] nvarchar(MAX) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                If (databaseVersion < 5.00043F) Then

                                    updateScript = "ALTER TABLE dbo.[Log] ADD MediaExternalReference nvarchar(255) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                If (databaseVersion < 5.00044F) Then

                                    ' Add Log Media Start Date Index

                                    executeScripts.Add("AddLogMediaStartDateIndex.sql")

                                End If

                                If (databaseVersion < 5.00045F) Then

                                    updateScript = "ALTER TABLE dbo.[Log] ADD 	FailureCode int NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                ' Restricted to databases from 5.00029 upward: below that
                                ' threshold, the ScheduledRejectedItems table script is queued in
                                ' this same pass instead of this ALTER.
                                If (databaseVersion >= 5.00029F AndAlso databaseVersion < 5.00046F) Then

                                    updateScript = "ALTER TABLE dbo.ScheduledRejectedItems ADD PassNumber int NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00047F) Then

                                    ' New Index on LogIDs

                                    executeScripts.Add("AddLogIdsIndex.sql")

                                End If


                                If (databaseVersion < 5.00048F) Then

                                    updateScript = "ALTER TABLE dbo.[Log] ADD AutoTrimPlayRate Float NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, True))

                                End If

                                If (databaseVersion < 5.00049F) Then

                                    ' Add LiveAssist RoomID and LiveStudioKey fields

                                    updateScript = "ALTER TABLE dbo.[Locations] ADD LiveRoomID nvarchar(250) NULL, LiveStudioKey nvarchar(250) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00051F) Then

                                    ' Add End Date Time to PlayLog

                                    updateScript = "ALTER TABLE dbo.[PlayLogs] ADD EndDateTimeUtc DateTime2 NULL, PlayRate Float NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00052F) Then

                                    ' Add Deck table
                                    executeScripts.Add("dbo.MediaDeck.Table.sql")

                                End If

                                If (databaseVersion < 5.00053F) Then

                                    ' Add Deck shift table
                                    executeScripts.Add("dbo.MediaDeckShifts.Table.sql")

                                End If

                                If (databaseVersion < 5.00054F) Then

                                    updateScript = "ALTER TABLE dbo.Media ADD 	TimeStretchOption int NULL"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00055F) Then

                                    updateScript = "ALTER TABLE StationSettings ALTER COLUMN StringValue nvarchar(MAX)"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00056F) Then

                                    updateScript = "ALTER TABLE [dbo].[ImporterGroups] ADD [LastModifiedDateUtc] DateTime NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00057F) Then

                                    ' Add Station Rules Table
                                    executeScripts.Add("dbo.StationRules.Table.sql")

                                End If

                                If (databaseVersion < 5.00058F) Then

                                    ' Create Database constraint field
                                    updateScript = "ALTER TABLE [dbo].[Clocks] ADD [StationRulesReference] int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' Same lower bound as the PassNumber step: older databases get
                                ' ScheduledRejectedItems from its creation script queued further
                                ' up rather than from these ALTER statements.
                                If (databaseVersion >= 5.00029F AndAlso databaseVersion < 5.00059F) Then

                                    updateScript = "ALTER TABLE dbo.ScheduledRejectedItems ADD RuleReason int NULL"
                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                    updateScript = "ALTER TABLE dbo.ScheduledRejectedItems ADD ReferenceDateUtc datetime2(7) NULL"
                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' AdvertLines comes from an embedded script, while AttributeLevel
                                ' is an inline ALTER on MediaAttributes; the script will run
                                ' before every inline statement of this upgrade.
                                If (databaseVersion < 5.00061F) Then

                                    ' Add AdvertLines Table
                                    executeScripts.Add("dbo.AdvertLines.Table.sql")

                                    updateScript = "ALTER TABLE dbo.MediaAttributes ADD AttributeLevel int NULL"
                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00062F) Then

                                    ' Fix up Settings Value size issue
                                    updateScript = "ALTER TABLE dbo.SettingsV5 ALTER COLUMN Value nvarchar(MAX)"
                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' Only a database stored above 5.00061 and below 5.00063, one that
                                ' already got AdvertLines in an earlier upgrade, receives the
                                ' index change script; lower versions get the table from its
                                ' creation script in this run.
                                If (databaseVersion > 5.00061F AndAlso databaseVersion < 5.00063F) Then

                                    ' Fix up AdvertLines Table to be Clustered Index instead of unique Index
                                    executeScripts.Add("ChangeAdvertLinesIndexToClustered.sql")

                                End If

                                If (databaseVersion < 5.00063F) Then

                                    ' Add extra Application Version

                                    updateScript = "ALTER TABLE dbo.[Locations] ADD ApplicationVersion nvarchar(250) NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00064F) Then

                                    ' Add AdvertBreaks Table
                                    executeScripts.Add("dbo.AdvertBreaks.Table.sql")

                                    ' Add Media ID to Splits

                                    updateScript = "ALTER TABLE dbo.[SplitGroups] ADD MediaId int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                If (databaseVersion < 5.00065F) Then

                                    ' Add IsSweeper Link to Splits

                                    updateScript = "ALTER TABLE dbo.[SplitGroups] ADD IsSweeper bit NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                                ' The last step is gated by the target constant itself, so every
                                ' existing database below the current version always receives it.
                                If (databaseVersion < MYRIAD5_DB_VERSIONNUMBER) Then

                                    ' Add extra Media fields

                                    updateScript = "ALTER TABLE dbo.[Media] ADD BoundItemMediaId int NULL, BoundItemPosition int NULL;"

                                    databaseUpgrades.Add(New Tuple(Of String, String, Boolean)("", updateScript, False))

                                End If

                            End If

                            ' Each queued name becomes a manifest resource name under the
                            ' assembly's namespace prefix and is read in full. A missing resource
                            ' or a read error aborts the open before any SQL for this upgrade has
                            ' been executed.
                            If (executeScripts.Count > 0) Then
                                Dim additionalScripts As New List(Of Tuple(Of String, String, Boolean))

                                For Each executeScript As String In executeScripts

                                    Try
                                        ' We need to create the table
                                        Dim resourceName = "GaldeLio.MyriadDatabaseCore5." & executeScript

                                        Using str As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                                            If (str Is Nothing) Then
                                                ReportError($"finding the database creation script resource '{executeScript}'", Nothing, silentMode)
                                                ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to find sql script")
                                                Return (False)
                                            End If
                                            Dim res As String = ""
                                            Using sr As New StreamReader(str)
                                                res = sr.ReadToEnd()
                                            End Using
                                            ' Empty resources are left out. A script whose text
                                            ' contains '[Log]' in any letter case is flagged for
                                            ' replay on existing station log tables; '[LogNotes]'
                                            ' does not match, because the closing bracket must
                                            ' follow 'Log' directly.
                                            If (res > "") Then
                                                ' If this is a 'Log' table then flag it as a version dependent table
                                                Dim isLogTable = False
                                                If (res.IndexOf("[Log]", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
                                                    isLogTable = True
                                                End If
                                                additionalScripts.Add(New Tuple(Of String, String, Boolean)(executeScript, res, isLogTable))
                                            End If
                                        End Using
                                    Catch ex As Exception
                                        ReportError($"reading the database creation script resource '{executeScript}'", ex, silentMode)
                                        ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to read sql script")
                                        Return (False)
                                    End Try
                                Next

                                ' Table scripts go to the front, in the order they were queued, so
                                ' tables exist before the inline ALTER and INDEX statements that
                                ' follow; for a new database the list holds only scripts.
                                If (additionalScripts.Count > 0) Then
                                    ' Make additional Table Scripts First..
                                    databaseUpgrades.InsertRange(0, additionalScripts)
                                End If

                            End If

                            ' Statements run one at a time on the open connection, and entries
                            ' with empty SQL are skipped. The first failure returns False before
                            ' SetDatabaseVersion, so the stored version keeps its old value.
                            For Each upgradeScript In databaseUpgrades
                                If (String.IsNullOrEmpty(upgradeScript.Item2)) Then Continue For

                                If (Not ExecuteSQLScript(objConnect, upgradeScript.Item2, silentMode)) Then
                                    ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to execute SQL script part")
                                    Return (False)
                                End If
                            Next

                            ResetIsolationLevel(objConnect)

                            ' The lookup-table checks and the stations check run here on the
                            ' upgrade path; the block guarded by completedV5Fixups repeats the
                            ' same sequence when no upgrade took place.
                            CheckNoteTypesTable(objConnect, silentMode)
                            CheckAttributeTypesTable(objConnect, silentMode)
                            CheckExternalInfoTypesTable(objConnect, silentMode)
                            CheckMediaCustomFieldTypesTable(objConnect, silentMode)
                            MyriadMedia.CheckMediaRangesTable(objConnect, silentMode)

                            ' Now we have updated our database.. make sure that we have a StationID for the 'Station 0' entry

                            Await CheckStationsTableAsync(objConnect, silentMode)

                            ' Marked complete just before the new version is written;
                            ' MYRIAD5_DB_VERSIONNUMBER is stored against SubType 0 only after
                            ' every statement above has succeeded.
                            completedV5Fixups = True

                            ' Write Our new version in as done..

                            SetDatabaseVersion(objConnect, 0, MYRIAD5_DB_VERSIONNUMBER, silentMode)
                            ResetIsolationLevel(objConnect)

                        End If

                    End If

                End If

                ' Runs when the database was already current, when no description list could be
                ' read, or when the re-read list stayed empty, so the lookup tables and stations
                ' are checked on every full open.
                If (Not completedV5Fixups) Then
                    CheckNoteTypesTable(objConnect, silentMode)
                    CheckAttributeTypesTable(objConnect, silentMode)
                    CheckExternalInfoTypesTable(objConnect, silentMode)
                    CheckMediaCustomFieldTypesTable(objConnect, silentMode)
                    MyriadMedia.CheckMediaRangesTable(objConnect, silentMode)

                    ' Now we have updated our database.. make sure that we have a StationID for the 'Station 0' entry

                    Await CheckStationsTableAsync(objConnect, silentMode)

                    ResetIsolationLevel(objConnect)

                End If

#Region "Read back Database Description"

                ' Read back the Database description
                Append("Reading DB Description", DEBUG_THIS_ROUTINE, DebugIndent.None)
                ' Descriptions are re-read after any upgrade so DatabaseDescription carries the
                ' version just written. If the read returns Nothing, a minimal description built
                ' from the name and the original connect argument is used; an empty list leaves
                ' DatabaseDescription as Nothing through FirstOrDefault.
                databases = Await ReadDatabaseDescriptionsAsync(objConnect, Nothing, silentMode)

                If (databases Is Nothing) Then
                    Me.DatabaseDescription = New DatabaseDescription With {.DBName = databaseName, .DBConnect = databaseConnect}
                Else
                    ' We should have only ever got one database
                    Me.DatabaseDescription = databases.FirstOrDefault()
                End If

                ' Read the station Info from the database, and set this Database Object's IsDropLogic flag accordingly
                FillStations(silentMode)

                ' After the reset, the pool for this connection string is cleared. SqlClient only
                ' discards in-use connections such as objConnect when they are closed, so the
                ' queries below keep using it.
                ResetIsolationLevel(objConnect)

                ' Wipe out any possible connections I might have left
                SqlConnection.ClearPool(objConnect)
#End Region


                ' We have just checked/created the database - Make sure that we have all of our logs..

                If (Stations IsNot Nothing) Then
                    ' Each creation script is read from the assembly at most once per open and
                    ' then reused for every station that lacks the matching table.
                    Dim myriadLogSqlCommand As String = ""
                    Dim myriadLogNotesSqlCommand As String = ""

                    ' All table names matching the LIKE pattern 'Log%' are fetched once, so each
                    ' station's existence test is an in-memory case-insensitive lookup rather than
                    ' a query.
                    Dim allTables = ReadAllTables(objConnect, "Log%", silentMode)

                    ' Only stations with a positive id and the Playout type get log tables; ToList
                    ' takes a snapshot of the filtered set before any tables are created.
                    For Each objStationInfo In Stations.Values.Where(Function(s) s.StationId > 0 And s.StationType = StationInfo.StationTypeEnum.Playout).ToList()

                        ' We are ok if our table already exists

                        ' ============ LOGS ===============

                        Dim logTable As String = MyriadLog.GetLogTableName(objStationInfo.StationId)

                        ' An empty table name skips both creation and upgrades for this station's
                        ' log.
                        If (logTable > "") Then

                            ' A missing log table is created from the current Log script, while an
                            ' existing one instead receives the flagged upgrade statements; a
                            ' table created here gets no upgrade statements.
                            If (Not Contains(allTables, logTable, StringComparison.InvariantCultureIgnoreCase)) Then

                                If (myriadLogSqlCommand = "") Then

                                    Try
                                        ' We need to create the table
                                        Dim resourceName = "GaldeLio.MyriadDatabaseCore5.dbo.Log.Table.sql"

                                        Using stream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)

                                            If (stream Is Nothing) Then
                                                ReportError($"finding the database creation script resource to create the Log for Station '{objStationInfo.ToString()}'",
                                                            Nothing, silentMode)
                                                ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to find sql script")
                                                Return (False)
                                            End If

                                            Using reader As New StreamReader(stream)
                                                myriadLogSqlCommand = reader.ReadToEnd()
                                            End Using
                                        End Using
                                    Catch ex As Exception
                                        ReportError($"reading the database creation script resource to create the Log for Station '{objStationInfo.ToString()}'", ex, silentMode)
                                        ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to read sql script")
                                        Return (False)
                                    End Try

                                End If

                                ' The script is adapted to the station by two plain text
                                ' replacements. With a station table named T, '[dbo].[Log]'
                                ' becomes '[dbo].[T]', and an object name containing '_Log_'
                                ' becomes one containing '_T_'. Replace is case-sensitive, so only
                                ' those exact spellings change.
                                Dim updatedCommand As String = myriadLogSqlCommand
                                updatedCommand = updatedCommand.Replace("Log]", $"{logTable}]")
                                updatedCommand = updatedCommand.Replace("_Log_", $"_{logTable}_")

                                If (Not ExecuteSQLScript(objConnect, updatedCommand, silentMode)) Then
                                    ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to execute SQL script part")
                                    Return (False)
                                End If

                            Else
                                ' Only tuples with the True flag are replayed here, with the same
                                ' two renames. These include any queued table script that was
                                ' flagged because it mentions [Log]. The list stays empty when no
                                ' upgrade ran on this open, and the loop then does nothing.
                                If (databaseUpgrades IsNot Nothing AndAlso databaseUpgrades.Count > 0) Then
                                    For Each upgradeScript In databaseUpgrades

                                        If (String.IsNullOrEmpty(upgradeScript.Item2)) Then Continue For

                                        If (upgradeScript.Item3) Then
                                            ' This script should be executed on log tables

                                            Dim updatedCommand = upgradeScript.Item2
                                            updatedCommand = updatedCommand.Replace("Log]", $"{logTable}]")
                                            updatedCommand = updatedCommand.Replace("_Log_", $"_{logTable}_")

                                            If (Not ExecuteSQLScript(objConnect, updatedCommand, silentMode)) Then
                                                ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to execute SQL script part")
                                                Return (False)
                                            End If

                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' ============ LOGNOTES ===============

                        Dim logNotesTable As String = MyriadLog.GetLogNotesTableName(objStationInfo.StationId)

                        ' LogNotes tables follow the same pattern as the Log tables but are only
                        ' created when missing; no upgrade statements are applied to existing
                        ' ones.
                        If (logNotesTable > "") Then

                            If (Not Contains(allTables, logNotesTable, StringComparison.InvariantCultureIgnoreCase)) Then

                                If (myriadLogNotesSqlCommand = "") Then

                                    Try
                                        ' We need to create the table
                                        Dim resourceName = "GaldeLio.MyriadDatabaseCore5.dbo.LogNotes.Table.sql"

                                        Using stream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)

                                            If (stream Is Nothing) Then
                                                ReportError($"finding the database creation script resource to create the LogNotes for Station '{objStationInfo.ToString()}'",
                                                            Nothing, silentMode)
                                                ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to find sql script")
                                                Return (False)
                                            End If

                                            Using reader As New StreamReader(stream)

                                                myriadLogNotesSqlCommand = reader.ReadToEnd()
                                            End Using
                                        End Using
                                    Catch ex As Exception
                                        ReportError($"reading the database creation script resource to create the LogNotes for Station '{objStationInfo.ToString()}'", ex, silentMode)
                                        ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to read sql script")
                                        Return (False)
                                    End Try

                                End If

                                ' Here the replacements target 'LogNotes]' and '_LogNotes_', so
                                ' each creation script receives only its own table's rename.
                                Dim updatedCommand As String = myriadLogNotesSqlCommand
                                updatedCommand = updatedCommand.Replace("LogNotes]", $"{logNotesTable}]")
                                updatedCommand = updatedCommand.Replace("_LogNotes_", $"_{logNotesTable}_")

                                If (Not ExecuteSQLScript(objConnect, updatedCommand, silentMode)) Then
                                    ExitMethod2(DEBUG_THIS_ROUTINE, "Failed to execute SQL script part")
                                    Return (False)
                                End If

                            End If
                        End If

                    Next
                End If

                ' ensure our station attributes are cached
                Await CacheAllStationAttributesAsync()

                ' An empty or missing attribute cache is taken as a fresh database. Default
                ' station attributes are created and the cache is rebuilt, so later code,
                ' including the preset conversion that reads StationsAttributes(0), can use them.
                If (StationsAttributes Is Nothing OrElse StationsAttributes.Count = 0) Then

                    ' No Station Attributes - this should mean that we have just created a new database
                    ' so let's setup the attributes for this database

                    ' Create the Default Station attributes if we have no attributes.. i.e. in a new database

                    CreateDefaultStationAttributes(silentMode)

                    Await CacheAllStationAttributesAsync()

                End If

                ' Now send the open SQL Statistics once we have been fully opened up

                If (SendStatisticsOnOpen) Then

                    ' The statistics dictionary carries a single reason entry.
                    Dim statistics = New Dictionary(Of String, String) From {{"reason", "firstRun"}} ' - if we want for diagnostic info only

                    ' The call is not awaited, so the open continues at once and any exception it
                    ' raises is not observed here.
                    SendDatabaseStatisticsAsync(statistics, silentMode)        ' No need to wait for this..

                End If

            Else

                ' Only read the Database description and the stations
                Append("Reading DB Description", DEBUG_THIS_ROUTINE, DebugIndent.None)
                ' A partial open skips validation, notifications, upgrades and log tables; it
                ' reads only the description and the stations, with the same fallback when the
                ' description cannot be read.
                Dim databases = Await ReadDatabaseDescriptionsAsync(objConnect, Nothing, silentMode)

                If (databases Is Nothing) Then
                    Me.DatabaseDescription = New DatabaseDescription With {.DBName = databaseName, .DBConnect = databaseConnect}
                Else
                    Me.DatabaseDescription = databases.FirstOrDefault()
                End If

                FillStations(silentMode)

            End If

            ' Settings are loaded on both paths after any upgrade, and the detection below reads
            ' from them.
            Me.DatabaseSettings = New DatabaseSettings(Me)

            ' Detect whether External Commands are already in use
            If (String.IsNullOrWhiteSpace(Me.DatabaseSettings("Commands.AutoDetectedExternalCommands", Nothing))) Then
                ' Detection happens only while the AutoDetected setting is blank, and that setting
                ' is then written as True so later opens skip it. The count runs on a separate new
                ' connection, while both setting writes use objConnect. Any exception is
                ' swallowed, which leaves the setting blank so detection is tried again on the
                ' next open.
                Try
                    Using externalCommandsConnection = GetNewDbConnection(False)
                        Using countCommand As New SqlCommand("SELECT Count( [Reference])  FROM [MediaInfos]  where InfoType=4097   and StringValue like '%External.Open%'", externalCommandsConnection)
                            ' A non-zero count converts to True and switches External Commands on,
                            ' both in memory and in the database; a zero count leaves both as they
                            ' were.
                            If (CBool(countCommand.ExecuteScalar())) Then
                                Me.DatabaseSettings.Commands.ExternalCommandsEnabled = True
                                WriteSettingToDatabase(Of Boolean)(objConnect, "Commands.ExternalCommandsEnabled", True, False, silentMode)
                            End If
                            WriteSettingToDatabase(Of Boolean)(objConnect, "Commands.AutoDetectedExternalCommands", True, False, silentMode)
                        End Using
                    End Using
                Catch ex As Exception
                End Try
            End If

            ' The settings for station 0 are fetched on every open but are only changed and
            ' written for a newly created database.
            Dim defaultStationSettings = GetStationSettings(0, silentMode)

            If (createNewDatabase) Then
                ' Setup the initial Station Settings for a new database
                defaultStationSettings.Scheduling.ScheduleAdverts = True
                defaultStationSettings.AutoTrim.EnableTimeStretch = True

                ' A failed write is reported only in interactive mode and does not fail the open.
                ' A Nothing result makes the null-conditional call yield Nothing, which does not
                ' compare greater than an empty string, so no message is shown.
                Dim writeResult = Await DbCoreShared.WriteStationSettingsAsync(defaultStationSettings, Me)

                If (writeResult?.FailOrExceptionMessage() > "" AndAlso Not silentMode) Then
                    MessageBox.Show($"Failed to write the initial Station Settings: {writeResult.FailOrExceptionMessage()}",
                                    GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            End If

            Append("Creating MyriadMedia Object", DEBUG_THIS_ROUTINE, DebugIndent.None)
            ' Media, PlayLog and the notification manager are created anew on every open, on both
            ' paths, and the new objects replace any earlier ones held by these properties.
            Me.Media = New MyriadMedia()

            Append("Creating MyriadPlayLog Object", DEBUG_THIS_ROUTINE, DebugIndent.None)
            Me.PlayLog = New MyriadPlayLog(Me)

            Append("Creating Notification Manager", DEBUG_THIS_ROUTINE, DebugIndent.None)
            Me.NotificationManager = New Notifications.Manager(Me)

            If (fullOpen) Then

                ' Storage objects are created only while their backing fields are empty, so
                ' reopening keeps the existing instances.
                If (_ScheduleStorage Is Nothing) Then
                    Append("Creating Schedule Storage Object", DEBUG_THIS_ROUTINE, DebugIndent.None)
                    ScheduleStorage = New Schedule.Storage(Me)
                End If

                If (_AdvertsStorage Is Nothing) Then
                    Append("Creating Adverts Storage Object", DEBUG_THIS_ROUTINE, DebugIndent.None)
                    AdvertsStorage = New Adverts.Storage(Me)
                End If

                If (_AdvertBreaksStorage Is Nothing) Then
                    Append("Creating Advert Breaks Storage Object", DEBUG_THIS_ROUTINE, DebugIndent.None)
                    AdvertBreaksStorage = New AdvertBreaks.Storage(Me)
                End If

                ' Collects only the clocks whose WriteClock call succeeded; the assignment
                ' conversion below maps legacy preset names to these clocks' references.
                Dim newClocks As New List(Of Clock)

                ' The Instant Track conversion depends on the pre-upgrade version, so it runs on
                ' the open that upgrades a database past 5.00023 and not afterwards, because the
                ' stored version then no longer qualifies. A new database at version 0 skips the
                ' preset conversion and, inside the station loop, writes no assignment sets.
                If (databaseVersion < 5.00023F) Then

                    ' Convert the old Instant Track Presets into Clocks

                    If (databaseVersion > 0) Then

                        Dim presets = ItLegacyStorage.ReadPresets(ScheduleStorage, -1, False)

                        ' A Nothing result skips the clock conversion, but the default assignment
                        ' sets below are still built for each station.
                        If (presets IsNot Nothing) Then

                            For Each preset As ItPreset In presets

                                ' SchedulePlus is checked for each preset's own station, and the
                                ' result decides which defaults SetToDefaults applies to the song
                                ' rule sets.
                                Dim isSchedulePlus = Await IsStationFeatureEnabledAsync(preset.StationId, EnablerCodeFeaturesFlags.SchedulePlus)

                                ' Each preset becomes a SimpleClock named after it; that name is
                                ' what links the legacy hour assignments to the new clock further
                                ' down.
                                Dim newClock = ScheduleStorage.GetNewClock(preset.StationId)
                                newClock.ClockType = Clock.ClockTypeEnum.SimpleClock
                                newClock.ClockName = preset.PresetName
                                newClock.HourMode = CType(preset.Settings.HourMode, Clock.AvailableHourModes)

                                With preset.Settings
                                    newClock.Settings.UseStartWithMediaId = .UseStartWithMediaId
                                    newClock.Settings.StartWithMediaId = .StartWithMediaId
                                    newClock.Settings.UseFinishWithMediaId = .UseFinishWithMediaId
                                    newClock.Settings.FinishWithMediaId = .FinishWithMediaId
                                    newClock.Settings.UseStartAutoHook = .UseStartAutoHook
                                    newClock.Settings.StartAutoHook = .StartAutoHook

                                    ' Weightings are copied only for type and category pairs
                                    ' present on both sides; pairs the preset lacks keep the new
                                    ' clock's value.
                                    For Each weighting In newClock.Settings.CategoryWeightings
                                        Dim presetWeighting = .GetCategoryWeighting(weighting.ItemType, weighting.ItemCategory)
                                        If (presetWeighting IsNot Nothing) Then
                                            weighting.Weighting = presetWeighting.Weighting
                                        End If
                                    Next

                                    newClock.Settings.UseAutoAddLinkInterval = .UseAutoAddLinkInterval
                                    newClock.Settings.AutoAddLinkInterval = .AutoAddLinkInterval
                                    newClock.Settings.MinimumDuration = .MinimumDuration

                                    ' Artist separation carries over only when it is enabled,
                                    ' differs from one hour, and attributes are cached for station
                                    ' 0. For example, a preset with two hours of separation gives
                                    ' every song category rule set default rules plus a
                                    ' SongArtistSeparation of two hours, while a one-hour preset
                                    ' leaves the rules alone. The rule sets come from station 0's
                                    ' attributes, whatever the preset's station.
                                    If (.UseMinArtistSeparation And .MinArtistSeparation <> TimeSpan.FromHours(1) AndAlso StationsAttributes.ContainsKey(0)) Then

                                        newClock.PopulateAllSongRuleSetsFromAttributes(StationsAttributes(0))

                                        For Each songRuleSet In newClock.SongCategoryRules.Values
                                            songRuleSet.OverrideDefaultRules = True
                                            songRuleSet.SetToDefaults(MediaItemTypes.Song, isSchedulePlus)

                                            ' A rule set without the SongArtistSeparation rule
                                            ' yields Nothing here and keeps its defaults.
                                            Dim artistSeparation = DirectCast(songRuleSet.Rules.FirstOrDefault(Function(r) r.RuleNumber = RuleBase.RuleNumberEnum.SongArtistSeparation), SeparationRule)

                                            If (artistSeparation IsNot Nothing) Then
                                                artistSeparation.Settings.Separation = .MinArtistSeparation
                                            End If
                                        Next

                                    End If
                                End With

                                ' A clock that fails to write is left out of newClocks, so hour
                                ' assignments that name it are dropped.
                                If (ScheduleStorage.WriteClock(newClock, False)) Then
                                    newClocks.Add(newClock)
                                End If

                            Next

                        End If

                    End If

                    ' Create the Default Clock Assignment Set for each station

                    For Each station In Stations.Values

                        ' Only stations without a parent id get a default assignment set; child
                        ' stations are skipped.
                        If (Not station.ParentStationId.HasValue) Then

                            Dim assignmentSet As New ClockAssignmentSet With {.StationId = station.StationId, .SetName = "Default Assignment Set", .IsDefault = True}

                            ' Assignment sets are only written for upgraded databases; with
                            ' version 0 the set built above is simply discarded.
                            If (databaseVersion > 0) Then

                                Dim legacyAssignments As New ItAssignmentSet(Me, station)

                                ' Legacy hour assignments are copied when they can be read;
                                ' otherwise the default set is written with no items.
                                If (legacyAssignments.ReadFromDatabase(False)) Then

                                    For Each hourAssignment In legacyAssignments.HourAssignments

                                        Dim assignmentItem As New ClockAssignmentItem()
                                        assignmentItem.HourDateTimeUtc = hourAssignment.HourDateTimeUtc

                                        ' The preset name is matched against the names of the new
                                        ' clocks. With duplicate names the first clock wins, and
                                        ' no match gives a reference of 0, which the check below
                                        ' drops.
                                        Dim clockReference = newClocks.Where(Function(c) c.ClockName = hourAssignment.PresetName).Select(Function(c) c.ClockReference).FirstOrDefault()

                                        If (clockReference > 0) Then
                                            assignmentItem.ClockReference = clockReference
                                            assignmentSet.ClockAssignmentItems.Add(assignmentItem)
                                        End If

                                    Next

                                End If

                                ScheduleStorage.WriteClockAssignmentSet(assignmentSet, False)

                            End If

                        End If

                    Next

                End If

                ' The station rules migration likewise runs only on the upgrading open, and only
                ' for databases that already existed below 5.00057.
                If (databaseVersion > 0 AndAlso databaseVersion < 5.00057F) Then

                    ' Move the Station Rules over to the new Station Rules Table

                    Try
                        ' Clocks with no StationRulesReference are set to 0 through a fresh
                        ' connection, using the retry arguments 5 and 250; a failure is reported
                        ' and the migration carries on.
                        Using updateCommand As New SqlCommand("UPDATE Clocks SET StationRulesReference=0 WHERE StationRulesReference IS NULL", Await GetNewDbConnectionAsync(False))
                            Await ExecuteNonQueryRetryAsync(updateCommand, 5, 250)
                        End Using
                    Catch ex As Exception
                        ReportError("updating the Myriad Schedule Clocks to set them all as using per-clock rules and goals", ex, silentMode)
                    End Try

                    ' Category attributes are read once for all stations and are then filtered by
                    ' station and item type inside the loop.
                    Dim categoryAttributes = ReadStationAttributes(-1, CType(-1, MediaItemTypes), AttributesTypeEnum.Category, silentMode)

                    For Each stationEntry In Stations

                        ' Stations with a parent are skipped entirely, including the clock update
                        ' at the end of the loop.
                        If (stationEntry.Value.HasParentStation) Then Continue For

                        Dim stationId = stationEntry.Key
                        ' Legacy category rule sets, category attributes, per-category item counts
                        ' and clock reads use this attributes id, while station defaults, the new
                        ' station rules and the clock list use stationId.
                        Dim stationAttributesId = GetStationAttributesId(stationId)

                        ' A station that already has default station rules keeps them; only its
                        ' clocks are updated below.
                        If (ScheduleStorage.ReadDefaultStationRulesReference(stationId, silentMode) = 0) Then

                            Dim isSchedulePlus = Await IsStationFeatureEnabledAsync(stationId, EnablerCodeFeaturesFlags.SchedulePlus)

                            ScheduleStorage.ReadStationsItemCounts(stationId, silentMode)

                            Dim defaultStationRules = ScheduleStorage.GetNewStationRules(stationId, isSchedulePlus, True)
                            defaultStationRules.IsDefault = True
                            ' The name keeps the quotes, so a station named News gets the rules
                            ' name 'News' Station Rules.
                            defaultStationRules.RulesName = $"'{stationEntry.Value.StationName}' Station Rules"

                            Dim itemTypes As MediaItemTypes() = {MediaItemTypes.Song, MediaItemTypes.Link}

                            For Each itemType In itemTypes

                                ' Song and Link are handled in turn. The stored legacy station
                                ' default rule set is the base, and when none exists a new one is
                                ' set to defaults for that item type and the station's
                                ' SchedulePlus state.
                                Dim defaultRulesResult = Await ScheduleStorage.ReadRuleSetAsync(stationId, itemType, RuleSet.SetTypeEnum.LegacyStationDefault, 0, 0, True)
                                Dim defaultRuleSet = defaultRulesResult?.Result

                                If (defaultRuleSet Is Nothing) Then
                                    defaultRuleSet = New RuleSet(itemType, RuleSet.SetTypeEnum.LegacyStationDefault, 0, 0)
                                    defaultRuleSet.SetToDefaults(itemType, isSchedulePlus)
                                End If

                                ' Category rule sets go into the song or the link dictionary of
                                ' the new station rules, depending on the item type.
                                Dim categoryRuleSets = If(itemType = MediaItemTypes.Song, defaultStationRules.SongCategoriesRuleSet, defaultStationRules.LinkCategoriesRuleSet)

                                Dim itemTypeCategories = categoryAttributes.Where(Function(attr) attr.StationId = stationAttributesId AndAlso attr.ItemType = itemType).ToList()

                                For Each category In itemTypeCategories

                                    Dim categoryRulesResult = Await ScheduleStorage.ReadRuleSetAsync(stationAttributesId, itemType, RuleSet.SetTypeEnum.LegacyCategoryDefault, 0, category.AttributeNumber, True)
                                    Dim categoryRuleSet = categoryRulesResult?.Result

                                    ' A legacy category rule set is kept only when it overrides
                                    ' the defaults; otherwise the category receives GetCopy of the
                                    ' base rather than the shared base object.
                                    If (categoryRuleSet Is Nothing OrElse Not categoryRuleSet.OverrideDefaultRules) Then
                                        categoryRuleSet = defaultRuleSet.GetCopy()
                                    End If

                                    ' The set is pointed at the new station rules, and its type,
                                    ' item type and attribute number are overwritten whatever they
                                    ' were on the legacy record.
                                    categoryRuleSet.SetReference = defaultStationRules.RulesReference
                                    categoryRuleSet.SetType = RuleSet.SetTypeEnum.StationRules
                                    categoryRuleSet.ItemType = itemType
                                    categoryRuleSet.AttributeNumber = category.AttributeNumber

                                    ' Remove before Add replaces any existing entry for the
                                    ' category; Add alone would throw on a duplicate key.
                                    categoryRuleSets.Remove(category.AttributeNumber)
                                    categoryRuleSets.Add(category.AttributeNumber, categoryRuleSet)

                                    ' Categories that hold schedulable items get a criteria
                                    ' weighting of 50; empty categories and those with no criteria
                                    ' entry keep their weighting.
                                    If (ScheduleStorage.GetSchedulableItemCountInCategory(stationAttributesId, itemType, category.AttributeNumber) > 0) Then
                                        Dim criteria As PerAttributeCriteria = Nothing

                                        Select Case itemType
                                            Case MediaItemTypes.Link
                                                If (defaultStationRules.Settings.LinkCategoryCriteria.TryGetValue(category.AttributeNumber, criteria)) Then
                                                    criteria.Weighting = 50
                                                End If
                                            Case MediaItemTypes.Song
                                                If (defaultStationRules.Settings.SongCategoryCriteria.TryGetValue(category.AttributeNumber, criteria)) Then
                                                    criteria.Weighting = 50
                                                End If
                                        End Select
                                    End If

                                    ' For each available attribute type other than Category, every
                                    ' existing criterion for this item type is marked allowed; a
                                    ' type that has no criteria is left alone.
                                    For Each attributeType In Schedule.Storage.GetAvailableAttributeTypes(isSchedulePlus, False)
                                        If (attributeType <> AttributesTypeEnum.Category) Then
                                            Dim attributeCriteria = defaultStationRules.Settings.GetAttributeTypeCriteria(CType(itemType, MyriadItemTypes), attributeType)

                                            If (attributeCriteria IsNot Nothing AndAlso attributeCriteria.Count <> 0) Then
                                                For Each criterion In attributeCriteria.Values
                                                    criterion.AttributeIsAllowed = True
                                                Next
                                            End If
                                        End If
                                    Next

                                Next

                            Next

                            ' The rules are written once per station, after both item types and
                            ' all their categories are processed.
                            ScheduleStorage.WriteStationRules(defaultStationRules, silentMode)

                        End If

                        ' Make all the existing clocks override the station rules

                        Dim clockInfos = Await ScheduleStorage.ReadClockInfosAsync(stationId, silentMode)

                        ' Each clock listed for the station is read with the attributes id and
                        ' rewritten with OverrideStationRules set; a clock that cannot be read is
                        ' skipped.
                        If (clockInfos IsNot Nothing) Then
                            For Each clockDetails In clockInfos
                                Dim existingClock = Await ScheduleStorage.ReadClockAsync(clockDetails.ClockReference, stationAttributesId, False, silentMode)

                                If (existingClock IsNot Nothing) Then
                                    existingClock.Settings.OverrideStationRules = True
                                    ScheduleStorage.WriteClock(existingClock, silentMode)
                                End If
                            Next
                        End If

                    Next

                End If

                ' Version 0 also covers a description that could not be read, so in that case too
                ' the schedule defaults are checked for every station, parent or child.
                If (databaseVersion = 0) Then
                    ' New database - create the schedule defaults for every station
                    For Each stationId In Stations.Keys
                        Await ScheduleStorage.CheckCreateDefaultsAsync(stationId, silentMode)
                    Next
                End If

                ' The channel check needs the notification manager created above to have a storage
                ' object.
                If (NotificationManager.Storage IsNot Nothing) Then
                    Await NotificationManager.Storage.CheckChannelsExistAsync(silentMode)
                End If

            End If

            ' Not awaited: the last-accessed update proceeds while the method closes its
            ' connection and returns, and it is given no connection, only silentMode.
            UpdateDatabaseLastAccessedAsync(silentMode)

            ' Reached only on success; every early Return closes the connection through disposal
            ' at the end of the Using block.
            objConnect.Close()

        End Using

        ' True means the connection and, on a full open, the validation, upgrade and log-table
        ' steps all succeeded; several later steps report their errors without changing this
        ' result.
        ExitMethod2(DEBUG_THIS_ROUTINE, "Opened successfully")

        Return (True)

    End Function

End Class
