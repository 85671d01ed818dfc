' Opens the directory database on the configured SQL Server and prepares it for use, creating it
' first when it is missing and creation is allowed. Any logged-in user is logged out and an open
' database is closed before reopening. If the server settings fail validation, the user may pick a
' new location unless in silent mode. After the connection is validated, the directory application
' area, its events and its permissions are registered when the stored area version is older than
' the current one. Default groups, the last-access stamp, an open event, the settings read and a
' statistics send then follow, and only then is the database marked open.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common5

Partial Public Class DirectoryDatabase
    Implements INotifyPropertyChanged 'this tells visual basic that we are going to "raise" (send out) "PropertyChanged" events

#Region "Open Database"

    ''' <summary>
    ''' Opens the Database - if it does not exist, it is created.
    ''' </summary>
    ''' <returns>True if database was successfully opened</returns>
    Public Async Function OpenDatabaseAsync(ByVal databaseName As String, ByVal autoCreate As AutoCreateEnum, ByVal silentMode As Boolean) As Task(Of Boolean)

        Const METHOD_NAME As String = "OpenDatabaseAsync"

        Dim databasecreated As Boolean
        Dim connectionFailed As Boolean
        Dim settingsChanged As Boolean
        Dim sqlConnect As SqlConnection
        Dim connectionBuilder As SqlConnectionStringBuilder = Nothing

        Debug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME)

        Dim returnValue As Boolean = True
        'Licence and version number check performed during 'ReadSettings'
        If _CurrentUser IsNot Nothing Then
            ' Logout comes before the close below, so the session ends while the database is still
            ' open.
            Await LogoutAsync(silentMode)
        End If
        ' If we are re-opening, ensure the database is closed first
        If _IsOpen Then
            ' The close is awaited before anything else, so a reopen starts from a closed state.
            Await CloseDatabaseAsync(True)
        End If

        Try

            'Connection settings should be already loaded with correct database at startup.
            connectionBuilder = New SqlConnectionStringBuilder(_SqlConnectionSettings.ConnectionString)

        Catch ex As Exception

        End Try

        Try
            ' A validation failure is caught here and only sets connectionFailed, so control
            ' reaches the location prompt below rather than leaving the method.
            Await ValidateSqlServerSettingsAsync(_SqlConnectionSettings, silentMode)

        Catch ex As Exception
            If Not silentMode Then
                MessageBox.Show(ex.Message, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                Debug.Append(ex.Message)
            End If
            connectionFailed = True
        End Try

        ' The name is stored before any early return, so GetDatabaseConnection below uses the
        ' requested database.
        Me.DatabaseName = databaseName
        ' These early returns are outside the main Try, so they must call ExitMethod2 themselves.
        ' The Finally further down does not cover them.
        If connectionFailed Then 'last connection attempt failed
            If silentMode Then
                Debug.Append("No Directory Database, silentmode")
                Debug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
                Return False
            End If

            ' In interactive mode the user gets one chance to change the settings. If ShowLocation
            ' returns False, the open is abandoned.
            If Not ShowLocation(Nothing, _SqlConnectionSettings) Then
                'Need to point to a database or directory server with data
                Debug.Append("No Directory Database, user cancelled setting location")
                Debug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
                Return False
            End If

            Try
                Await ValidateSqlServerSettingsAsync(_SqlConnectionSettings, silentMode)

                ' The builder is rebuilt from the possibly changed settings. settingsChanged makes
                ' the profile get saved after the open succeeds.
                connectionBuilder = New SqlConnectionStringBuilder(SqlConnectionSettings.ConnectionString)
                settingsChanged = True
            Catch ex As Exception
                Debug.Append("Specified SQL Server is below minimum supported version.  User cancelled")
                ' A second validation failure is rethrown to the caller rather than returned as
                ' False.
                Throw 'If we do not connect then throw exception
            End Try
        End If

        Try
            databasecreated = False

            ' The existence check uses the server-level connection string, before InitialCatalog
            ' is set to this database.
            If Not Await CheckDatabaseExistsAsync(connectionBuilder.ConnectionString, databaseName, True) Then
                Select Case autoCreate
                    Case AutoCreateEnum.Prompt
                        Dim serverName As String = connectionBuilder.DataSource
                        If Not silentMode Then
                            ' Choosing No returns False. The Return runs through the outer
                            ' Finally, so the exit trace is still written.
                            If MessageBox.Show(String.Format("A {0} Database has not yet been created on your database server at '{1}'.{2}{3}Would you like it to be created for you now?",
                                                                "GaldeLio Contacts and Users Directory",
                                                                serverName, Environment.NewLine, Environment.NewLine),
                                                  GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                                returnValue = False
                                databasecreated = False
                                Debug.Append("No Directory Database, user declined to auto-create.")
                                Return returnValue
                            Else
                                databasecreated = True
                            End If
                        End If

                    Case AutoCreateEnum.Always
                        databasecreated = True

                    ' Any autoCreate value other than Prompt or Always means a missing database is
                    ' not created, and the method returns False.
                    Case Else
                        Debug.Append("No Directory Database, auto-create not set")
                        returnValue = False
                        Return returnValue

                End Select
            End If

            If databasecreated Then
                If Not Databases.CreateDatabase(connectionBuilder.ConnectionString, databaseName, DatabaseDescription.DatabaseTypeEnum.Directory, "Directory Database", silentMode) Then
                    Debug.Append("Creation of Directory Database failed.")
                    returnValue = False
                    Return returnValue
                End If
                ' The one-second pause gives the newly created database time to settle before the
                ' connection below.
                Await Task.Delay(1000)
            End If

            sqlConnect = SqlConnectionSettings.GetDatabaseConnection(Me.DatabaseName, silentMode)

            ' This inner Try/Finally disposes the connection on every path, including the early
            ' returns and any exception.
            Try
                If sqlConnect Is Nothing Then
                    returnValue = False
                    Return returnValue
                End If

                ' The options check is asked both to verify the owner and to turn AutoClose off. A
                ' False result ends the open.
                If CheckSQLDatabaseOptions(sqlConnect, databaseName, CheckSQLDbOptionsFlags.HasValidOwner Or CheckSQLDbOptionsFlags.SetAutoCloseToOff, silentMode) Then

                    If databasecreated Then
                        'Delay after creating the database
                        Await Task.Delay(1000)
                    End If

                    If Not Await ValidateDatabaseAsync(sqlConnect, silentMode) Then
                        returnValue = False
                        Return returnValue
                    End If

                    'Register application area value using fixed Directory area value and
                    'Application area version value
                    If Await QueryRegisteredApplicationAreaVersionAsync(DIRECTORY_APPAREA_ID, silentMode) < DIRECTORY_APPAREA_VERSION Then
                        ' Each of the three registrations has its own Try, so a failure is only
                        ' logged and neither stops the others nor the open.
                        Try
                            Await RegisterApplicationAreaAsync(DIRECTORY_APPAREA_ID, "Directory v5", DIRECTORY_APPAREA_VERSION, silentMode)
                        Catch ex As Exception
                            Debug.Append("Failed to register the 'Directory Area' in the Directory Database")
                        End Try

                        Try
                            Await RegisterApplicationEventInfosAsync(DIRECTORY_APPAREA_ID, GetType(DirectoryDatabaseEventsEnum), silentMode)
                        Catch ex As Exception
                            Debug.Append("Failed to register application events for the Directory in the Directory Database")
                        End Try

                        'Register required permissions for Directory functions.
                        Try
                            Dim perms = New List(Of ApplicationPermissionInfo)
                            ' One ApplicationPermissionInfo is built per PermissionIdsEnum value,
                            ' taking its description and value type from the enum member.
                            For Each permId As DirectoryPermissions.PermissionIdsEnum In [Enum].GetValues(GetType(DirectoryPermissions.PermissionIdsEnum))
                                perms.Add(New ApplicationPermissionInfo(DIRECTORY_APPAREA_ID, permId, permId.EnumDescription, permId.EnumValueType))
                            Next
                            Await RegisterApplicationPermissionInfosAsync(perms, silentMode)
                        Catch ex As Exception
                            Debug.Append("Failed to register application events for the Directory in the Directory Database")
                        End Try
                    End If
                Else
                    returnValue = False
                    Return returnValue
                End If

            Finally
                If sqlConnect IsNot Nothing Then
                    sqlConnect.Dispose()
                End If
            End Try

            ' From here on the builder targets the named database. SetDatabaseLastAccessedAsync
            ' therefore gets a database-level connection string.
            connectionBuilder.InitialCatalog = Me.DatabaseName

            Await CheckDefaultDatabaseGroupsAsync(silentMode)

            'set database last accessed date if we are using a database connection
            Await SetDatabaseLastAccessedAsync(connectionBuilder.ConnectionString, DatabaseType.Contacts, DateTime.UtcNow, _ProductInfo.ProductName, True)

            ' The open is recorded as a successful system event. It is tagged with the current
            ' user's reference only when a user is set.
            Dim dEvent As New EventItem(DIRECTORY_APPAREA_ID, DirectoryDatabaseEventsEnum.ApplicationOpened) With {.Status = EventItem.DirectoryEventStatusEnum.Success, .IsSystemEvent = True}
            If _CurrentUser IsNot Nothing Then
                dEvent.ContactReference = _CurrentUser.Reference
            End If
            Await AddEventAsync(dEvent)

            'Save the profile if the server settings were changed
            If settingsChanged Then
                Try
                    ' A failure to save the profile is logged and does not fail the open.
                    Me.SaveProfile(silentMode)
                Catch ex As Exception
                    Debug.AppendException(Debug.DebugMode, ex)
                End Try
            End If

            'Read the Directory settings after saved so don't get catch 22 of data types not being registered
            ReadSettings(silentMode)

            'send database statistics information after we have opened database and read settings (licence key)
            Dim data = New Dictionary(Of String, String) From {{"reason", "firstRun"}}

            ' The call is not awaited, so the method continues straight away.
            SendDatabaseStatisticsAsync(data, silentMode)

            returnValue = True
            ' _IsOpen is set only after every step above has succeeded. Any exception leaves it
            ' False.
            _IsOpen = True
            RaiseEvent DirectoryOpened(Me, EventArgs.Empty)

        Catch ex As Exception
            ' The failure is logged and the exception is rethrown, so the caller sees it rather
            ' than a False result.
            Debug.Append("Failed to open db : " & ex.Message)
            returnValue = False
            Throw
        Finally
            ' The exit trace runs for every return and exception inside the main Try.
            Debug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
        End Try

        Return returnValue
    End Function
#End Region

End Class
