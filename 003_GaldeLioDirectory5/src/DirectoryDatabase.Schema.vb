Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.Directory5.Logging

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged

    Private ReadOnly _Logger As New DirectoryLogger

#Region "Database structure"

    ''' <summary>
    ''' The tables of the Directory Database, each created when it is missing.
    ''' </summary>
    Private Shared ReadOnly DIRECTORY_TABLES As String() = {
        "IF OBJECT_ID(N'[dbo].[Contacts]', N'U') IS NULL CREATE TABLE [dbo].[Contacts] (
            [Reference] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [GUID] NVARCHAR(40) NOT NULL, [ExternalReference] NVARCHAR(255) NULL,
            [Category] INT NOT NULL DEFAULT 1, [Name] NVARCHAR(255) NULL, [Company] NVARCHAR(255) NULL, [JobTitle] NVARCHAR(255) NULL,
            [PhoneNumber1] NVARCHAR(100) NULL, [PhoneNumber2] NVARCHAR(100) NULL, [MobileNumber] NVARCHAR(100) NULL, [FaxNumber] NVARCHAR(100) NULL,
            [PhoneNumberKey] NVARCHAR(450) NULL, [Email1] NVARCHAR(255) NULL, [Email2] NVARCHAR(255) NULL, [Email3] NVARCHAR(255) NULL,
            [Address] NVARCHAR(MAX) NULL, [Notes] NVARCHAR(MAX) NULL, [LoginName] NVARCHAR(255) NULL, [Password] NVARCHAR(64) NULL,
            [UseADAccountName] BIT NOT NULL DEFAULT 0, [ADAccountName] NVARCHAR(255) NULL, [UseLDAPAuth] BIT NOT NULL DEFAULT 0, [LDAPUsername] NVARCHAR(255) NULL,
            [SecurityGroup] INT NOT NULL DEFAULT 1, [UseSecurityGroupDefaults] BIT NOT NULL DEFAULT 1, [SoftwareAccount] BIT NOT NULL DEFAULT 0,
            [Created] DATETIME2 NULL, [LastModified] DATETIME2 NULL, [AccessEndDate] DATETIME2 NULL, [LastNetworkName] NVARCHAR(255) NULL,
            [Website1] NVARCHAR(255) NULL, [Website2] NVARCHAR(255) NULL, [PersonalToContact] INT NOT NULL DEFAULT 0, [LoginFlags] INT NOT NULL DEFAULT 0,
            [Status] INT NOT NULL DEFAULT 0, [EditHistory] NVARCHAR(MAX) NULL, [OTPKey] NVARCHAR(255) NULL, [LastPasswordSetDate] DATETIME2 NULL)",
        "IF OBJECT_ID(N'[dbo].[ContactCategories]', N'U') IS NULL CREATE TABLE [dbo].[ContactCategories] (
            [Reference] INT NOT NULL PRIMARY KEY, [ParentReference] INT NOT NULL DEFAULT 0, [SortKey] INT NOT NULL DEFAULT 0, [Description] NVARCHAR(255) NULL)",
        "IF OBJECT_ID(N'[dbo].[SecurityGroups]', N'U') IS NULL CREATE TABLE [dbo].[SecurityGroups] (
            [Reference] INT NOT NULL PRIMARY KEY, [ParentReference] INT NOT NULL DEFAULT 0, [SortKey] INT NOT NULL DEFAULT 0, [Description] NVARCHAR(255) NULL)",
        "IF OBJECT_ID(N'[dbo].[SecurityGroupPermissions]', N'U') IS NULL CREATE TABLE [dbo].[SecurityGroupPermissions] (
            [SecurityGroupReference] INT NOT NULL, [ApplicationAreaId] INT NOT NULL, [PermissionId] INT NOT NULL, [Data] NVARCHAR(MAX) NULL,
            PRIMARY KEY ([SecurityGroupReference], [ApplicationAreaId], [PermissionId]))",
        "IF OBJECT_ID(N'[dbo].[ContactPermissions]', N'U') IS NULL CREATE TABLE [dbo].[ContactPermissions] (
            [ContactReference] INT NOT NULL, [ApplicationAreaId] INT NOT NULL, [PermissionId] INT NOT NULL, [Data] NVARCHAR(MAX) NULL,
            PRIMARY KEY ([ContactReference], [ApplicationAreaId], [PermissionId]))",
        "IF OBJECT_ID(N'[dbo].[Permissions]', N'U') IS NULL CREATE TABLE [dbo].[Permissions] ([ContactReference] INT NOT NULL)",
        "IF OBJECT_ID(N'[dbo].[Preferences]', N'U') IS NULL CREATE TABLE [dbo].[Preferences] ([ContactReference] INT NOT NULL)",
        "IF OBJECT_ID(N'[dbo].[Events]', N'U') IS NULL CREATE TABLE [dbo].[Events] (
            [Reference] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [ApplicationAreaId] INT NOT NULL, [EventId] INT NOT NULL, [Notes] NVARCHAR(MAX) NULL,
            [Status] INT NOT NULL DEFAULT 0, [ContactReference] INT NOT NULL DEFAULT 0, [LocationName] NVARCHAR(255) NULL, [StationName] NVARCHAR(255) NULL,
            [DateTime1Utc] DATETIME2 NULL, [DateTime2Utc] DATETIME2 NULL, [WindowsLogin] NVARCHAR(255) NULL, [SystemEvent] BIT NOT NULL DEFAULT 0,
            [EventDateTimeUtc] DATETIME2 NOT NULL)",
        "IF OBJECT_ID(N'[dbo].[ApplicationAreas]', N'U') IS NULL CREATE TABLE [dbo].[ApplicationAreas] (
            [ApplicationAreaId] INT NOT NULL PRIMARY KEY, [Description] NVARCHAR(255) NULL, [Version] REAL NOT NULL DEFAULT 0)",
        "IF OBJECT_ID(N'[dbo].[ApplicationEvents]', N'U') IS NULL CREATE TABLE [dbo].[ApplicationEvents] (
            [ApplicationAreaId] INT NOT NULL, [EventId] INT NOT NULL, [Description] NVARCHAR(255) NULL, PRIMARY KEY ([ApplicationAreaId], [EventId]))",
        "IF OBJECT_ID(N'[dbo].[ApplicationPermissions]', N'U') IS NULL CREATE TABLE [dbo].[ApplicationPermissions] (
            [ApplicationAreaId] INT NOT NULL, [PermissionId] INT NOT NULL, [Description] NVARCHAR(255) NULL, [ValueType] NVARCHAR(100) NULL,
            PRIMARY KEY ([ApplicationAreaId], [PermissionId]))"
    }

    ''' <summary>
    ''' Creates the tables that the open Directory Database lacks. Returns False, after reporting
    ''' the error, when a table cannot be created.
    ''' </summary>
    Private Async Function ValidateDatabaseAsync(connection As SqlConnection, silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            ' The common DescriptionV5 and SettingsV5 tables first, then the Directory's own.
            If Not DatabaseFn.ValidateDatabase(connection, DatabaseDescription.DatabaseTypeEnum.Directory, "Directory Database", silentMode) Then Return False
            ' The tables are created one statement at a time, in array order, on the connection
            ' passed in by the caller. Each statement is guarded by OBJECT_ID, so running this
            ' again leaves existing tables as they are, and their columns are never changed. If
            ' one statement throws, the loop stops there: tables already created stay in place and
            ' the Catch returns False.
            For Each tableSql As String In DIRECTORY_TABLES
                Using command As New SqlCommand(tableSql, connection)
                    Await command.ExecuteNonQueryAsync()
                End Using
            Next
            ' True is returned only after the common validation and every table statement have
            ' finished without an exception.
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("creating the tables of the Directory Database", ex, silentMode)
            ' Any failure is reported and turned into False, so OpenDatabaseAsync sees a failed
            ' open rather than an exception from this step.
            Return False
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

#End Region

#Region "Application areas, events and permissions"

    ''' <summary>
    ''' The version the application area is registered with, or 0 when it is not registered.
    ''' </summary>
    Public Async Function QueryRegisteredApplicationAreaVersionAsync(applicationAreaId As Integer, silentMode As Boolean) As Task(Of Single)
        ' Each call opens its own connection by DatabaseName, so this works once the database name
        ' is set, without the connection used during the open.
        Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
            Using command As New SqlCommand("SELECT [Version] FROM [ApplicationAreas] WHERE [ApplicationAreaId] = @ApplicationAreaId", connection)
                command.Parameters.AddWithValue("@ApplicationAreaId", applicationAreaId)
                Dim version = Await DatabaseFn.ExecuteScalarRetryAsync(command, 5, 250)
                ' With no matching row the scalar is Nothing, which gives 0. OpenDatabaseAsync
                ' compares the result with DIRECTORY_APPAREA_VERSION, so an area that was never
                ' registered (0) is always registered, and a row at a lower version, say 4 against
                ' 5, is registered again.
                Return If(version Is Nothing OrElse IsDBNull(version), 0.0F, CSng(version))
            End Using
        End Using
    End Function

    Public Async Function RegisterApplicationAreaAsync(applicationAreaId As Integer, description As String, version As Single, silentMode As Boolean) As Task
        ' Description is passed as it stands, and Version goes to the REAL column as a Single.
        Await RegisterAsync("ApplicationAreas", "[Description] = @Description, [Version] = @Version", "[ApplicationAreaId] = @ApplicationAreaId",
                            "([ApplicationAreaId],[Description],[Version]) VALUES (@ApplicationAreaId, @Description, @Version)",
                            {New SqlParameter("@ApplicationAreaId", applicationAreaId), New SqlParameter("@Description", description), New SqlParameter("@Version", version)}, silentMode)
    End Function

    ''' <summary>Registers each member of the events enum with its description.</summary>
    Public Async Function RegisterApplicationEventInfosAsync(applicationAreaId As Integer, eventsEnum As Type, silentMode As Boolean) As Task
        ' GetValues throws for a type that is not an enum. Each member costs one RegisterAsync
        ' call, with its own connection, and the members are processed in order; a failure stops
        ' the members after it.
        For Each eventValue As [Enum] In [Enum].GetValues(eventsEnum)
            ' EventId is the member's numeric value, so renaming a member keeps its row and only
            ' updates the description.
            Await RegisterAsync("ApplicationEvents", "[Description] = @Description", "[ApplicationAreaId] = @ApplicationAreaId AND [EventId] = @EventId",
                                "([ApplicationAreaId],[EventId],[Description]) VALUES (@ApplicationAreaId, @EventId, @Description)",
                                {New SqlParameter("@ApplicationAreaId", applicationAreaId), New SqlParameter("@EventId", Convert.ToInt32(eventValue)), New SqlParameter("@Description", EnumDescription(eventValue))}, silentMode)
        Next
    End Function

    Public Async Function RegisterApplicationPermissionInfosAsync(permissionInfos As IEnumerable(Of ApplicationPermissionInfo), silentMode As Boolean) As Task
        For Each info In permissionInfos
            ' A Nothing Description or ValueType becomes DBNull.Value, so the column is written as
            ' NULL rather than the parameter being left without a value.
            Await RegisterAsync("ApplicationPermissions", "[Description] = @Description, [ValueType] = @ValueType", "[ApplicationAreaId] = @ApplicationAreaId AND [PermissionId] = @PermissionId",
                                "([ApplicationAreaId],[PermissionId],[Description],[ValueType]) VALUES (@ApplicationAreaId, @PermissionId, @Description, @ValueType)",
                                {New SqlParameter("@ApplicationAreaId", info.AppAreaId), New SqlParameter("@PermissionId", info.PermissionId),
                                 New SqlParameter("@Description", If(CObj(info.Description), DBNull.Value)), New SqlParameter("@ValueType", If(CObj(info.ValueType), DBNull.Value))}, silentMode)
        Next
    End Function

    ''' <summary>Updates the registration row matched by keyCondition, or inserts it.</summary>
    Private Async Function RegisterAsync(table As String, assignments As String, keyCondition As String, insertValues As String, parameters As SqlParameter(), silentMode As Boolean) As Task
        Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
            ' The table name, the key condition and the column lists are pasted into the SQL text,
            ' while the values travel only as parameters. The key condition appears twice, once in
            ' the IF EXISTS and once in the UPDATE, so for a key that is already present the row
            ' is updated in place and no duplicate is inserted. For example, registering area 3
            ' again changes its Description and Version.
            Using command As New SqlCommand($"IF EXISTS (SELECT * FROM [{table}] WHERE {keyCondition}) UPDATE [{table}] SET {assignments} WHERE {keyCondition} ELSE INSERT INTO [{table}] {insertValues}", connection)
                ' A SqlParameter can belong to only one command. Every caller builds a new array
                ' for each call, so no parameter is reused across commands.
                command.Parameters.AddRange(parameters)
                ' Uses the same 5 and 250 arguments as the version query.
                Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 5, 250)
            End Using
        End Using
    End Function

#End Region

#Region "Groups and statistics"

    ''' <summary>
    ''' Puts every contact whose Security Group does not exist into the 'New Users' group.
    ''' Returns False when that cannot be done.
    ''' </summary>
    Private Async Function CheckDefaultDatabaseUserGroupMembershipAsync(silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            ' Several groups may share this name; only the first one returned is used below.
            Dim newUsers = Await FindSecurityGroupsByNameAsync("New Users", False)
            ' Without a 'New Users' group, no contact is changed and False is returned.
            If newUsers Is Nothing OrElse newUsers.Count = 0 Then Return False
            Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                ' SecurityGroups.Reference is a NOT NULL primary key, so NOT IN works as a plain
                ' membership test. For example, with groups 1 and 2 present, a contact in group 7
                ' is moved into 'New Users', while contacts in groups 1 or 2 are left alone.
                Using command As New SqlCommand("UPDATE [Contacts] SET [SecurityGroup] = @SecurityGroup WHERE [SecurityGroup] NOT IN (SELECT [Reference] FROM [SecurityGroups])", connection)
                    command.Parameters.AddWithValue("@SecurityGroup", newUsers(0).Reference)
                    ' The result is the number of rows the UPDATE changed. This call passes 8
                    ' where the registration calls pass 5.
                    Dim moved As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(command, 8, 250)
                    ___BRDebug.Append($"{moved} contacts put in the 'New Users' group", DebugMode.Normal, DebugIndent.None)
                End Using
            End Using
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("checking the Security Groups of the Directory users", ex, silentMode)
            ' Errors are reported through ___BRDebug.ReportError, honouring silentMode, and then
            ' turned into False.
            Return False
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Function

    ''' <summary>
    ''' Sends the counts of contacts, users, groups, categories and events, with the login
    ''' settings, to the metrics system.
    ''' </summary>
    Public Async Sub SendDatabaseStatisticsAsync(sharedProps As Dictionary(Of String, String), silentMode As Boolean)
        ' Without initialized metrics nothing is queried or sent.
        If Not Metrics.IsInitialized Then Return
        ' The caller's dictionary is copied, and Nothing is treated as empty. The initializer then
        ' Adds the three login flags, so a caller whose dictionary already holds one of those keys
        ' makes Add throw; this happens before the Try. OpenDatabaseAsync passes only the "reason"
        ' key.
        Dim props As New Dictionary(Of String, String)(If(sharedProps, New Dictionary(Of String, String))) From {
            {"mfaEnabled", CStr(DirectorySettings.IsMFAEnabled)},
            {"ldapEnabled", CStr(DirectorySettings.IsLDAPEnabled)},
            {"autoCreateUsers", CStr(DirectorySettings.AutomaticallyAddUsers)}
        }
        ' Only the counts that were read successfully end up here, so a failed query leaves its
        ' key, and every key after it, absent.
        Dim counts As New Dictionary(Of String, Double)
        Try
            ' All six counts run in order on the one connection.
            Using connection As SqlConnection = Await SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)
                For Each query In {
                    ("contactsCount", "SELECT COUNT(*) FROM [Contacts]"),
                    ("usersCount", "SELECT COUNT(*) FROM [Contacts] WHERE [LoginName] > ''"),
                    ("softwareAccountsCount", "SELECT COUNT(*) FROM [Contacts] WHERE [SoftwareAccount] = 1"),
                    ("securityGroupsCount", "SELECT COUNT(*) FROM [SecurityGroups]"),
                    ("categoriesCount", "SELECT COUNT(*) FROM [ContactCategories]"),
                    ("eventsCount", "SELECT COUNT(*) FROM [Events]")}
                    Using command As New SqlCommand(query.Item2, connection)
                        ' COUNT(*) returns an int, which is widened to Double because TrackEvent
                        ' takes its measurements as Double.
                        counts(query.Item1) = CDbl(Await command.ExecuteScalarAsync())
                    End Using
                Next
            End Using
        Catch ex As Exception
            ' Always reported silently, since this runs in the background after the open and no
            ' dialog should appear.
            ___BRDebug.ReportError("reading the Directory Database statistics", ex, True)
        End Try
        ' Sent even after an error, carrying the properties and whatever counts were read before
        ' the failure. Because the method is an Async Sub, callers cannot await it or catch its
        ' exceptions.
        MetricsWatcher.TrackEvent("Directory.Statistics", props, counts)
    End Sub

#End Region

End Class
