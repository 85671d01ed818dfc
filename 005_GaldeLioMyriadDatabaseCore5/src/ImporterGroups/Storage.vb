' Stores, loads and transfers importer groups: each group is one row in the ImporterGroups table,
' and its GroupSettings are kept as a JSON string in the Settings column. A group can also be
' written to and read from a JSON file. Writes update the row by Reference and insert a new row
' when nothing was updated. The identity the insert returns becomes the group's Reference, and the
' group's notification subscriptions are then saved under that Reference in the AutoImporter
' class. Reads rebuild groups from rows and can attach a complete subscription list. Every
' database method opens its own connection from the MyriadDatabase and disposes it before
' returning.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Notifications
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Windows

Namespace ImporterGroups


    ''' <summary>
    ''' Holds only the database it works against and a metrics watcher, so one instance can serve
    ''' any number of groups; every call is independent and needs no set-up order beyond a non-null
    ''' database.
    ''' </summary>
    Public Class Storage

        ''' <summary>
        ''' Records usage events for file export and import; the database methods do not report to
        ''' it.
        ''' </summary>
        Private _Metrics As New ObjectWatcher(Me)

        Private _MyriadDatabase As MyriadDatabase
        ''' <summary>
        ''' The database all connections, notification storage and new ImporterGroup instances are
        ''' taken from.
        ''' </summary>
        Public Property MyriadDatabase As MyriadDatabase
            Get
                Return Me._MyriadDatabase
            End Get
            Set(value As MyriadDatabase)
                ' An incoming value that Equals the current one leaves the existing instance in
                ' place; any other value, including Nothing, replaces it.
                If Me._MyriadDatabase Is Nothing OrElse Not Me._MyriadDatabase.Equals(value) Then
                    Me._MyriadDatabase = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The database is stored as given; a Nothing here surfaces later as a caught exception in
        ''' each method that opens a connection.
        ''' </summary>
        Public Sub New(database As MyriadDatabase)
            Me._MyriadDatabase = database
        End Sub

        ''' <summary>
        ''' Writes only the GroupSettings, not the group row fields such as name, location or
        ''' reference. Returns False instead of throwing, so callers check the result.
        ''' </summary>
        Public Function ExportImporterGroup(group As GroupSettings, filename As String, silentMode As Boolean) As Boolean
            EnterMethod2()


            Me._Metrics.TrackEvent("ExportImporterGroup")

            Try
                ' A missing group or file name returns False at once without reporting anything.
                If group Is Nothing OrElse String.IsNullOrEmpty(filename) Then Return False

                ' IgnoreAndPopulate leaves out members whose value equals their default, so the
                ' file holds only the settings that differ from defaults.
                Dim serializedGroupSettings As String = JsonConvert.SerializeObject(
                    group,
                    New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})

                ' Any existing file at this path is overwritten.
                System.IO.File.WriteAllText(filename, serializedGroupSettings)

                Return True

            Catch ex As Exception
                ' Errors such as an invalid path or a denied write are reported, with silentMode
                ' passed through to ReportError, and the method returns False.
                ReportError($"exporting the Importer Group setings to the file '{filename}'", ex, silentMode)
                Return False
            Finally
                ExitMethod2()
            End Try
        End Function

        ''' <summary>
        ''' Saves the group row, then replaces its AutoImporter notification subscriptions and
        ''' refreshes the notification cache. Returns the row write's result, or False if the group
        ''' is missing or any step throws.
        ''' </summary>
        Public Async Function WriteImporterGroupAsync(group As ImporterGroup, silentMode As Boolean) As Task(Of Boolean)
            EnterMethod()
            Dim result As Boolean
            ' A missing group is rejected before any connection is opened.
            If group Is Nothing Then

                ExitMethod("no station information supplied")
                Return False
            End If
            Try
                ' The connection is obtained synchronously, unlike the other methods, and is
                ' disposed in the Finally below whether the write succeeds or throws.
                Dim cn As SqlConnection = Me._MyriadDatabase.GetNewDbConnection(False)
                Try
                    ' The row is written first so that a newly inserted group already carries its
                    ' database Reference when the subscriptions below are keyed to it.
                    result = Await Me.WriteImporterGroupInternalAsync(cn, group, silentMode)

                    ' Subscriptions are saved only when the row write succeeded and the group has
                    ' a subscription collection; an empty collection is still passed on to be
                    ' written.
                    If result AndAlso group.NotificationSubscriptions IsNot Nothing Then

                        Dim storageNotification = Me._MyriadDatabase.NotificationManager.Storage

                        For Each subscription In group.NotificationSubscriptions
                            ' Each subscription is keyed by the invariant-culture text of the
                            ' group's Reference. For a group just inserted with identity 42, every
                            ' subscription gets the reference "42".
                            subscription.NotificationReference = ToInvariantString(group.Reference)
                        Next

                        ' Subscriptions are written for the AutoImporter notification class. The
                        ' trailing False is passed in place of silentMode.
                        Await storageNotification.WriteSubscriptionsAsync(NotificationClassEnum.AutoImporter, group.NotificationSubscriptions.ToList, False)

                        ' Reloads the notification cache from the database so the subscriptions
                        ' just written take effect; the first argument is passed as True.
                        Await Me._MyriadDatabase.NotificationManager.CheckUpdateNotificationCacheFromDbAsync(True, silentMode)
                    End If

                Finally
                    ' Disposing here closes the connection on both the success and the exception
                    ' paths.
                    If cn IsNot Nothing Then
                        cn.Dispose()
                    End If
                End Try
            Catch ex As Exception
                ReportError($"getting a database connection to write the importer Group {group.GroupName.ToString}", ex, silentMode)
                ExitMethod("failed")

                Return False
            End Try



            ExitMethod($"result: {result.ToString}")
            Return result

        End Function

        ''' <summary>
        ''' Writes the row on a connection the caller owns and leaves it open. The existing row with
        ''' this Reference is updated; if no row was affected, a new row is inserted and its
        ''' identity is written back into group.Reference. Returns True on either path and False
        ''' after reporting any exception.
        ''' </summary>
        Friend Async Function WriteImporterGroupInternalAsync(cn As SqlConnection, group As ImporterGroup, silentMode As Boolean) As Task(Of Boolean)


            Dim GroupToAdd = group
            ' The timestamp is set before the SQL runs, so the object and the row carry the same
            ' LastModifiedDateUtc value on both the update and the insert path.
            GroupToAdd.LastModifiedDateUtc = DateTime.UtcNow

            Dim reportString As String = $"Trying to update Group '{GroupToAdd.ToString}'"
            [Append](reportString, DebugMode.Normal)

            Dim SQLText As String

            ' Matches the row only by Reference; GroupName, location, enabled flag and settings
            ' JSON are all overwritten from the object.
            SQLText = "UPDATE [dbo].[ImporterGroups] 
                                 SET [GroupName] = @GroupName,[LocationId] = @LocationId,[IsEnabled] = @IsEnabled,[Settings] = @Settings,LastModifiedDateUtc = @LastModifiedDateUtc
                                WHERE Reference=@Reference"


            ' The command is disposed at End Using. The insert path builds a second command on the
            ' same connection inside this block.
            Using cmd As New SqlCommand(SQLText, cn)

                cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = GroupToAdd.Reference
                cmd.Parameters.Add("@GroupName", SqlDbType.NVarChar).Value = GroupToAdd.GroupName
                cmd.Parameters.Add("@LocationId", SqlDbType.Int).Value = GroupToAdd.LocationID
                cmd.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = GroupToAdd.IsEnabled

                ' Settings are stored with the same IgnoreAndPopulate rule as the file export, so
                ' default-valued members are left out of the column text.
                cmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(GroupToAdd.Settings, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
                cmd.Parameters.Add("@LastModifiedDateUtc", SqlDbType.DateTime).Value = GroupToAdd.LastModifiedDateUtc

                Try

                    ' The number of affected rows decides the branch: 1 means an existing group
                    ' was updated, and 0 means no row has this Reference.
                    Dim AddedRows As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 10)

                    ' A Reference that matches no row, such as one for a group that has never been
                    ' saved, falls through to the insert.
                    If AddedRows = 0 Then 'try adding

                        reportString = $"failed to update/insert Group information somehow"
                        [Append](reportString, DebugMode.Normal)

                        ' The insert omits Reference because the table generates it.
                        ' SCOPE_IDENTITY returns the identity created by this insert, cast to int
                        ' so the scalar converts cleanly with CInt.
                        SQLText =
                                 "BEGIN 
    INSERT INTO [dbo].[ImporterGroups]
           ([GroupName],[LocationId],[IsEnabled],[Settings],[LastModifiedDateUtc])
     VALUES
           (@GroupName, @LocationId, @IsEnabled, @Settings, @LastModifiedDateUtc)
    SELECT CAST(SCOPE_IDENTITY() AS int)
  END
"



                        Using newCmd As New SqlCommand(SQLText, cn)
                        newCmd.Parameters.Add("@GroupName", SqlDbType.NVarChar).Value = GroupToAdd.GroupName
                        newCmd.Parameters.Add("@LocationId", SqlDbType.Int).Value = GroupToAdd.LocationID
                        newCmd.Parameters.Add("@IsEnabled", SqlDbType.Bit).Value = GroupToAdd.IsEnabled
                        newCmd.Parameters.Add("@Settings", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(GroupToAdd.Settings, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
                        newCmd.Parameters.Add("@LastModifiedDateUtc", SqlDbType.DateTime).Value = GroupToAdd.LastModifiedDateUtc


                        ' The scalar result is the new row's identity value.
                        Dim id = Await DatabaseFn.ExecuteScalarRetryAsync(newCmd, 5, 250)
                        ' From here on the caller's group carries the new Reference, and
                        ' WriteImporterGroupAsync uses it to key the notification subscriptions.
                        group.Reference = CInt(id)
                        End Using

                    End If


                    ' Reached after either a successful update or a successful insert.
                    Return True

                Catch ex As Exception
                    ReportError($"adding the new Group information {GroupToAdd.ToString} to the database", ex, silentMode)
                    Return False
                End Try

            End Using

        End Function

        ''' <summary>
        ''' Deletes the group row and then its AutoImporter subscriptions. Returns True whenever
        ''' neither step throws, even if no row had this Reference, because the affected-row count
        ''' is not checked.
        ''' </summary>
        Public Async Function DeleteImporterGroupAsync(reference As Integer, silentMode As Boolean) As Task(Of Boolean)

            EnterMethod2()
            Try

                ' Opened asynchronously and disposed in the Finally below.
                Dim cn As SqlConnection = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                Try 'sqlconnection
                    Dim sqltext As String = "DELETE FROM  [dbo].[ImporterGroups] WHERE Reference=@Reference"
                    Using cmd As New SqlCommand(sqltext, cn)

                        cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = reference
                        Try
                            ' The affected-row count is kept but never inspected, so a reference
                            ' with no row still goes on to the subscription delete.
                            Dim result = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 10)
                            ' Subscriptions are removed by the same invariant-culture reference
                            ' text that WriteImporterGroupAsync stores. They run only after the
                            ' row delete has succeeded.
                            Await Me._MyriadDatabase.NotificationManager.Storage.DeleteSubscriptionsAsync(NotificationClassEnum.AutoImporter, ToInvariantString(reference), silentMode)
                            Return True
                        Catch ex As Exception
                            ReportError($"deleting importer Group {reference}", ex, silentMode)
                            Return False
                        End Try

                    End Using
                Finally
                    If cn IsNot Nothing Then
                        cn.Dispose()
                    End If
                End Try
            Catch ex As Exception
                ReportError($"getting a database connection to delete  importer Group {reference}", ex, silentMode)
                Return False

            Finally
                ExitMethod2()
            End Try

        End Function

        ''' <summary>
        ''' Builds a new group from a settings file written by ExportImporterGroup, asks for
        ''' credentials when the file calls for it, and saves the group through
        ''' WriteImporterGroupAsync. Returns the group, or Nothing on cancel or error.
        ''' </summary>
        Public Async Function ImportImporterGroupAsync(filename As String, silentMode As Boolean) As Task(Of ImporterGroup)
            EnterMethod2()

            Me._Metrics.TrackEvent("ImportImporterGroup")

            Try
                ' A missing database or file name returns Nothing without reporting anything.
                If Me._MyriadDatabase Is Nothing OrElse
                    String.IsNullOrEmpty(filename) Then Return Nothing

                Dim serializedStationSettings As String = System.IO.File.ReadAllText(filename)

                ' An empty file is reported as an error rather than parsed.
                If String.IsNullOrEmpty(serializedStationSettings) Then
                    ReportError($"reading the settings from the file '{filename}'", "the file was empty.", silentMode)
                    Return Nothing
                End If
                Dim group As New ImporterGroup(Me._MyriadDatabase)
                ' The group is named after the file. For example, "Feeds\Morning News.json" gives
                ' the name "Morning News".
                group.GroupName = System.IO.Path.GetFileNameWithoutExtension(filename)

                Try

                    ' Only the settings come from the file; reference, location and enabled state
                    ' keep whatever the new ImporterGroup starts with.
                    group.Settings = JsonConvert.DeserializeObject(Of GroupSettings)(serializedStationSettings)

                    Dim importerSettings As GroupSettings = group.Settings
                    ' Credentials are considered only for FTP sources, and for HTTP sources that
                    ' require credentials.
                    If importerSettings.SourceType = GroupSettings.SourceTypeEnum.FTP OrElse (importerSettings.SourceType = GroupSettings.SourceTypeEnum.HTTP AndAlso importerSettings.RequiresCredentials) Then

                        With importerSettings
                            ' The literal "<PROMPT>" in the username, compared without regard to
                            ' case, marks a file whose credentials must be entered at import time.
                            ' Any other username, including an empty one, is kept as stored.
                            If String.Equals(.Username, "<PROMPT>", StringComparison.InvariantCultureIgnoreCase) Then
                                Dim username As String = ""
                                If Not GoodInputbox.Show("What is the username to login to the remote location?",
                                                             username,
                                                             "",
                                                             "Import AutoImporter Group",
                                                             Nothing) Then
                                    ' Cancelling either input box abandons the import before
                                    ' anything is written to the database.
                                    Return Nothing
                                End If
                                .Username = username
                                Dim pw As String = ""
                                If Not GoodInputbox.Show("What is the Password to login to the remote location?",
                                                             pw,
                                                             "",
                                                             "Import AutoImporter Group",
                                                             Nothing) Then
                                    Return Nothing
                                End If
                                .Password = pw
                            End If
                        End With
                    End If

                    ' The group is saved with the update-or-insert logic, so it normally becomes a
                    ' new row with a fresh Reference.
                    Dim result As Boolean = Await Me.WriteImporterGroupAsync(group, silentMode)
                    [Append]($"result: '{result.ToString}'")

                    ' The group is returned even when the save reported False; the result is only
                    ' logged on the line above.
                    Return group

                Catch ex As Exception
                    ReportError($"importing the Importer group settings from the file '{filename}'", ex, silentMode)
                    Return Nothing

                End Try

            Catch ex As Exception
                ReportError($"importing the Importer Group setings to the file '{filename}'", ex, False)
                Return Nothing

            Finally
                ExitMethod2()
            End Try

        End Function

        ''' <summary>
        ''' Returns every group with a positive Reference, optionally limited to one location.
        ''' Group-wide entries are included, returns an empty list when no rows match, and returns
        ''' Nothing after reporting any failure.
        ''' </summary>
        Public Async Function ReadImporterGroupsAsync(locationId As Integer?,
                silentMode As Boolean) As Task(Of List(Of ImporterGroup))

            EnterMethod2()
            Try
                Dim cn As SqlConnection = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                Try

                    Dim result As New List(Of ImporterGroup)

                    ' Rows whose Reference is 0 or negative are never returned.
                    Dim sqltext As String = $"SELECT  Reference,GroupName,LocationID,IsEnabled,Settings,LastCheckedDateUtc,LastSuccessfulImportDateUtc,LastSuccessfulImportMediaId,LastModifiedDateUtc FROM ImporterGroups WHERE Reference>0"
                    ' With a location given, rows with LocationID 0 are returned too. For example,
                    ' locationId 3 yields groups whose LocationID is 0 or 3, while Nothing yields
                    ' groups for every location.
                    If locationId IsNot Nothing Then
                        sqltext &= $" AND (LocationID=0 OR LocationID=@LocationId)"
                    End If


                    Using cmd As New SqlCommand(sqltext, cn)

                        If locationId IsNot Nothing Then
                            ' The parameter is added only when the filter clause that uses it was
                            ' appended.
                            cmd.Parameters.AddWithValue("@locationId", locationId.Value)
                        End If

                        Try
                            Dim drf As SqlDataReader = Await cmd.ExecuteReaderAsync
                            Using dr As SqlDataReader = drf

                                ' Each row becomes an ImporterGroup. SafeItem supplies the stated
                                ' default for each field, such as 0, "", True or Nothing, in place
                                ' of a missing value.
                                While Await dr.ReadAsync

                                    'add values from each row to the import group as appicable

                                    Dim group As New ImporterGroup(Me.MyriadDatabase) With {
                                        .Reference = SafeItem(Of Integer)(dr, "Reference", 0),
                                        .GroupName = SafeItem(dr, "GroupName", ""),
                                        .IsEnabled = SafeItem(Of Boolean)(dr, "IsEnabled", True),
                                         .LocationID = SafeItem(Of Integer)(dr, "LocationId", 0),
                                        .LastCheckedDateUtc = SafeItem(Of DateTime)(dr, "LastCheckedDateUtc", Nothing),
                                        .LastSuccessfulImportDateUtc = SafeItem(Of DateTime)(dr, "LastSuccessfulImportDateUtc", Nothing),
                                        .LastSuccessfulImportMediaId = SafeItem(Of Integer)(dr, "LastSuccessfulImportMediaId", 0),
                                        .LastModifiedDateUtc = SafeItem(Of DateTime)(dr, "LastModifiedDateUtc", Nothing)}

                                    ' An empty Settings column leaves the group's Settings
                                    ' untouched, and the legacy category step is skipped.
                                    Dim serializedGroupSettings = SafeItem(dr, "Settings", "")
                                    ' The string comparison is true for any non-empty text, so
                                    ' only stored JSON is deserialized.
                                    If serializedGroupSettings > "" Then
                                        group.Settings = JsonConvert.DeserializeObject(Of GroupSettings)(serializedGroupSettings)
                                        group.ImportLegacyCategorySettings()
                                    End If
                                    result.Add(group)


                                End While
                            End Using


                            Return result

                        Catch ex As Exception
                            ReportError("reading the Importer Group from the database", ex, silentMode)
                            Return Nothing
                        End Try

                    End Using
                Catch ex As Exception
                    ReportError("creating a SQL Command to read the Importer Group from the database", ex, silentMode)
                    Return Nothing

                Finally
                    If cn IsNot Nothing Then
                        cn.Dispose()
                    End If
                End Try
            Catch ex As Exception
                ReportError("opening a connection to the database to read the Importer Group ", ex, silentMode)
                Return Nothing
            Finally
                ExitMethod2()
            End Try
        End Function
        ''' <summary>
        ''' Loads one group by Reference and can attach its full AutoImporter subscription list.
        ''' Returns Nothing when no row matches or when any step fails; a failed subscription read
        ''' still returns the group.
        ''' </summary>
        Public Async Function ReadImporterGroupAsync(reference As Integer,
                                                readNotifications As Boolean,
                                                silentMode As Boolean) As Task(Of ImporterGroup)
            EnterMethod2(DebugMode.Normal, $"stationid:{reference.ToString}")
            Try
                Dim cn As SqlConnection = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                Try 'sqlconnection

                    ' TOP 1 with an exact Reference match gives at most one row; unlike
                    ' ReadImporterGroupsAsync, references of 0 or less are not excluded.
                    Dim sqltext As String = "SELECT TOP 1 Reference,GroupName,LocationID,IsEnabled,Settings,LastCheckedDateUtc,LastSuccessfulImportDateUtc,LastSuccessfulImportMediaId,LastModifiedDateUtc FROM ImporterGroups WHERE Reference=@Reference"
                    Using cmd As New SqlCommand(sqltext, cn)
                        cmd.Parameters.AddWithValue("@reference", reference)
                        Try


                            Dim drf As SqlDataReader = Await cmd.ExecuteReaderAsync
                            Using dr As SqlDataReader = drf

                                ' The loop body ends in a Return, so it runs at most once and acts
                                ' as a check that a row exists.
                                While Await dr.ReadAsync

                                    'add values from each row to the import group as appicable

                                    Dim Group As New ImporterGroup(Me.MyriadDatabase)


                                    Group.Reference = SafeItem(Of Integer)(dr, "Reference", 0)
                                    Group.GroupName = SafeItem(dr, "GroupName", "")
                                    Group.IsEnabled = SafeItem(Of Boolean)(dr, "IsEnabled", True)
                                    Group.LocationID = SafeItem(Of Integer)(dr, "LocationId", 0)

                                    Group.LastCheckedDateUtc = SafeItem(Of DateTime)(dr, "LastCheckedDateUtc", Nothing)
                                    Group.LastSuccessfulImportDateUtc = SafeItem(Of DateTime)(dr, "LastSuccessfulImportDateUtc", Nothing)
                                    Group.LastSuccessfulImportMediaId = SafeItem(Of Integer)(dr, "LastSuccessfulImportMediaId", 0)

                                    Group.LastModifiedDateUtc = SafeItem(Of DateTime)(dr, "LastModifiedDateUtc", Nothing)


                                    Dim serializedGroupSettings = SafeItem(dr, "Settings", "")
                                    If serializedGroupSettings > "" Then
                                        Group.Settings = JsonConvert.DeserializeObject(Of GroupSettings)(serializedGroupSettings)
                                        Group.ImportLegacyCategorySettings()
                                    End If

                                    ' Subscriptions are read only on request, which lets list
                                    ' screens skip the extra query.
                                    If readNotifications Then

                                        Dim result As ObjectResult(Of List(Of Subscription)) = Await Me._MyriadDatabase.NotificationManager.Storage.ReadSubscriptionsAsync(NotificationClassEnum.AutoImporter, ToInvariantString(reference))

                                        If result IsNot Nothing Then
                                            ' A result without a list leaves
                                            ' NotificationSubscriptions unchanged. Its message is
                                            ' shown in a message box only when there is one and
                                            ' silentMode is off.
                                            If result.Result Is Nothing Then
                                                If result.FailOrExceptionMessage > "" And Not silentMode Then
                                                    MessageBox.Show(result.FailOrExceptionMessage, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                End If
                                            Else
                                                Dim subscriptions = result.Result
                                                ' Every AutoImporter notification type with no
                                                ' stored subscription gets an empty Subscription
                                                ' keyed to this reference, so the list covers each
                                                ' type. Afterwards any entry whose class is not
                                                ' AutoImporter is removed.
                                                For Each t In [Enum].GetValues(GetType(NotificationTypeEnum))
                                                    Dim tt As NotificationTypeEnum = CType(t, NotificationTypeEnum)
                                                    ' Value 0, types that belong to other notification
                                                    ' classes, and values that are a multiple of 1000
                                                    ' are skipped.
                                                    If tt <> 0 AndAlso Subscription.GetNotificationClassForType(tt) = NotificationClassEnum.AutoImporter AndAlso tt Mod 1000 <> 0 Then
                                                        ' A stored subscription for a type wins, so a
                                                        ' placeholder is added only when none of that type
                                                        ' exists.
                                                        If Not subscriptions.Any(Function(s) s.NotificationType = tt) Then
                                                            subscriptions.Add(New Subscription With {.NotificationType = tt, .NotificationReference = ToInvariantString(reference)})
                                                        End If
                                                    End If
                                                Next
                                                'The reason why the order By cahnnel and then type is that th i0ndividual notificaiton types don't have a ChannelIndex set, so won't sort alphabetically on the subscription screen so i made each enum case an incremented whole number so the channels all appear alphabetically there
                                                subscriptions.RemoveAll(Function(s) s.NotificationClass <> NotificationClassEnum.AutoImporter)
                                                Group.NotificationSubscriptions = subscriptions.OrderBy(Function(s) s.ChannelReference).ThenBy(Function(s) s.NotificationType).ToList
                                            End If
                                        End If

                                    End If


                                    [Append]($"Returning: '{Group.ToString}'") 'so we can read the debug information in the console output


                                    Return Group


                                End While
                            End Using

                            'if we get here then no records were found matching the listref. 
                            [Append]($"failed: No Importer Group Info found for Group reference {reference}")
                            ' Reached only when the reader returned no row.
                            Return Nothing

                        Catch ex As Exception
                            ReportError("reading the Importer Group from the database", ex, silentMode)
                            Return Nothing
                        End Try

                    End Using
                Catch ex As Exception
                    ReportError("creating a SQL Command to read the Importer Group from the database", ex, silentMode)
                    Return Nothing

                Finally
                    If cn IsNot Nothing Then
                        cn.Dispose()
                    End If
                End Try
            Catch ex As Exception
                ReportError("opening a connection to the database to read the Importer Group ", ex, silentMode)
                Return Nothing
            Finally
                ExitMethod2()
            End Try

        End Function


        ''' <summary>
        ''' Stamps the time a group was last checked. As an Async Sub it cannot be awaited, so
        ''' callers continue at once and learn nothing about the outcome; failures only reach
        ''' ReportError.
        ''' </summary>
        Public Async Sub WriteImporterLastCheckedAsync(reference As Integer,
                lastCheckedDateTimeUtc As DateTime,
                silentMode As Boolean)
            EnterMethod2()
            Try

                Dim cn As SqlConnection = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                Try 'sqlconnection

                    Dim sqltext As String =
                    "UPDATE [dbo].[ImporterGroups] SET [LastCheckedDateUtc] = @lastCheckedUtc WHERE Reference=@Reference"

                    Using cmd As New SqlCommand(sqltext, cn)

                        cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = reference
                        ' ToUniversalTime leaves a value whose Kind is Utc as it is, but converts
                        ' Local and Unspecified values from local time. An unspecified value of
                        ' 10:00 on a machine at UTC+2 is therefore stored as 08:00.
                        cmd.Parameters.Add("@lastCheckedUtc", SqlDbType.DateTime).Value = lastCheckedDateTimeUtc.ToUniversalTime

                        Try

                            ' The affected-row count is not checked, so an unknown reference
                            ' silently changes nothing.
                            Dim AddedRows As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 10)

                        Catch ex As Exception
                            ReportError($"updating the Last Checked Date for the importer Group {reference}", ex, silentMode)
                        End Try
                    End Using
                Finally
                    If cn IsNot Nothing Then
                        cn.Dispose()
                    End If
                End Try


            Catch ex As Exception
                ReportError($"getting a database connection to update the Last Checked Date for the importer Group {reference}", ex, silentMode)
            Finally
                ExitMethod2()
            End Try

        End Sub

        ''' <summary>
        ''' Records the time and media id of a group's last successful import in one statement. As
        ''' an Async Sub it cannot be awaited, and errors reach only ReportError.
        ''' </summary>
        Public Async Sub WriteImporterLastSuccessfulImportAsync(reference As Integer,
                importDateTimeUtc As Date,
                mediaId As Integer,
                silentMode As Boolean)
            EnterMethod2()

            Try

                Dim cn As SqlConnection = Await Me._MyriadDatabase.GetNewDbConnectionAsync(False)
                Try 'sqlconnection

                    Dim sqltext As String =
                    "UPDATE [dbo].[ImporterGroups] SET [LastSuccessfulImportDateUtc] = @importDateUtc, [LastSuccessfulImportMediaId]=@mediaId WHERE Reference=@Reference"

                    Using cmd As New SqlCommand(sqltext, cn)

                        cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = reference
                        ' The same ToUniversalTime rule applies, so the caller should pass a
                        ' Utc-kind value to have it stored unchanged.
                        cmd.Parameters.Add("@importDateUtc", SqlDbType.DateTime).Value = importDateTimeUtc.ToUniversalTime
                        cmd.Parameters.Add("@mediaId", SqlDbType.Int).Value = mediaId

                        Try
                            Dim AddedRows As Integer = Await DatabaseFn.ExecuteNonQueryRetryAsync(cmd, 5, 10)


                        Catch ex As Exception
                            ReportError($"updating the Last imported Date/MediaID for the importer Group {reference}", ex, silentMode)
                        End Try

                    End Using
                Finally
                    If cn IsNot Nothing Then
                        cn.Dispose()
                    End If
                End Try

            Catch ex As Exception
                ReportError($"getting a database connection to update the Last imported Date/MediaID for the importer Group {reference}", ex, silentMode)
            Finally
                ExitMethod2()
            End Try

        End Sub

    End Class


End Namespace
