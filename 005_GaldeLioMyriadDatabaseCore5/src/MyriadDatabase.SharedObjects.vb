' Manages the objects a database instance shares with its callers: per-station settings and
' playout logs, the media, play log and notification manager links, licence checks at
' construction, On-Air controller reads and writes, and history events. Station settings and
' shared playout logs are created on first request, cached per station ID and returned to every
' later caller. Each has its own lock, and building a shared log takes the log lock and then,
' through GetStationSettings, the settings lock. Every database method opens its own connection
' through GetNewDbConnection, which throws rather than returning Nothing when the connection
' cannot be opened.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.TaskHelper
Imports GaldeLio.Directory5
Imports GaldeLio.Licensing5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

    ''' <summary>
    ''' Receives exceptions from GetNewDbConnection before they are rethrown to the caller.
    ''' </summary>
    Friend ReadOnly MetricsWatcher As New Metrics.ObjectWatcher(Me)
    ''' <summary>
    ''' Base connection string that GetNewDbConnection opens. ReadOnAirController returns Nothing
    ''' without touching the database while this is blank or whitespace.
    ''' </summary>
    Private _DatabaseConnectionString As String = ""
    Private _ServerConnectionString As String = ""

    Private _Stations As Generic.Dictionary(Of Integer, StationInfo) = New Generic.Dictionary(Of Integer, StationInfo)
    ''' <summary>
    ''' A concurrent dictionary, so it can be read and written from several threads without an
    ''' outside lock.
    ''' </summary>
    Private ReadOnly _StationEnablerCodeCache As ConcurrentDictionary(Of Integer, Stations.StationEnablerCodeInfo) = New ConcurrentDictionary(Of Integer, Stations.StationEnablerCodeInfo)

    ''' <summary>
    ''' Setting a media object also points its MyriadDatabase back at this instance. The change
    ''' notification is raised on every set, even when the same object is assigned again.
    ''' </summary>
    Public Property Media As MyriadMedia
        Set(value As MyriadMedia)
            _MyriadMedia = value
            If Not _MyriadMedia Is Nothing Then
                _MyriadMedia.MyriadDatabase = Me
            End If

            NotifyPropertyChanged("Media")
        End Set
        Get
            Return _MyriadMedia
        End Get
    End Property
    ''' <summary>
    ''' Exposes the same media object as Media, typed as the base interface.
    ''' </summary>
    Public Overrides ReadOnly Property MediaBasic As IMedia
        Get
            Return _MyriadMedia
        End Get
    End Property

    ''' <summary>
    ''' Guards _SharedStationSettingsDictionary. SyncLock is re-entrant on the same thread, so
    ''' InitialiseStationSettings can take it again while GetStationSettings already holds it.
    ''' </summary>
    Private ReadOnly _SharedStationSettingsLock As New Object
    Private ReadOnly _SharedStationSettingsDictionary As New Generic.Dictionary(Of Integer, StationSettings)
    ''' <summary>
    ''' One shared playout log per station ID. Access to it is locked on the dictionary object
    ''' itself rather than on a separate lock object.
    ''' </summary>
    Private ReadOnly _SharedPlayoutLogDictionary As New Generic.Dictionary(Of Integer, MyriadLog)
    ''' <summary>Gets the Shared set of Station Settings (reads and caches them if they aren't already cached)</summary>
    ''' <param name="stationId">ID of the Station to get the Settings for.</param>
    ''' <remarks>This places the Settings object into the database for all other users to use</remarks>
    Public Overrides Function GetStationSettings(stationId As Integer, silentMode As Boolean) As StationSettings
        ' The lookup and the creation both run under one lock, so two threads asking for the same
        ' station cannot build two settings objects. Negative IDs and stations missing from
        ' Stations return Nothing and are not cached, so a later call tries again.
        SyncLock _SharedStationSettingsLock
            If _SharedStationSettingsDictionary.ContainsKey(stationId) Then
                Return _SharedStationSettingsDictionary.Item(stationId)
            Else
                If stationId < 0 Then Return Nothing
                Dim sinfo As StationInfo = Nothing
                If Not Stations.TryGetValue(stationId, sinfo) Then
                    Return Nothing
                End If
                Return InitialiseStationSettings(stationId, silentMode)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds, reads and caches a settings object for a station. The object is cached even when
    ''' reading fails, so the cached copy then holds whatever values StationSettings starts with.
    ''' </summary>
    Private Function InitialiseStationSettings(stationId As Integer, silentMode As Boolean) As StationSettings
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim _StationId As Integer = stationId
        Dim station As StationInfo = Nothing
        If Stations.TryGetValue(stationId, station) Then
            ' Settings rows are read for the station's family settings station, but the object is
            ' created and cached under the requested ID. For example, station 7 with
            ' FamilySettingsStationId 3 reads station 3's settings and caches them under key 7.
            _StationId = station.FamilySettingsStationId
        End If
        Dim SS As New StationSettings(Me, stationId)
        Try
            Using connection As SqlConnection = GetNewDbConnection(False)
                If Not connection Is Nothing Then
                    SS.ReadSettings(connection, _StationId, silentMode)
                End If
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"getting a connection to read the Station Settings for Station ID {stationId} from the database", ex, silentMode)
        End Try

        SyncLock _SharedStationSettingsLock
            'Add the SS to our local dictionary of settings
            Try
                ' Add throws if the key already exists. That error is reported and the new object
                ' is still returned, but it is not cached.
                _SharedStationSettingsDictionary.Add(stationId, SS)
            Catch ex As Exception
                ___BRDebug.ReportError($"storing the Station Settings for Station ID {stationId} in memory", ex, silentMode)
            End Try
        End SyncLock

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        Return SS
    End Function

    ''' <summary>
    ''' Re-reads an already cached settings object in place, so every holder of the shared instance
    ''' sees the new values. Returns True when nothing is cached for the station, because there is
    ''' nothing to refresh. Returns False on any failure.
    ''' </summary>
    Public Function RefreshStationSettings(stationId As Integer, silentMode As Boolean) As Boolean
        Dim cachedSS As StationSettings = Nothing
        SyncLock _SharedStationSettingsLock
            ' Only the lookup is locked. The database read afterwards runs outside the lock, so
            ' other callers are not blocked while it runs.
            _SharedStationSettingsDictionary.TryGetValue(stationId, cachedSS)
        End SyncLock
        If cachedSS Is Nothing Then
            Return True
        Else
            Try
                Dim SS As StationSettings = cachedSS

                Using connection As SqlConnection = GetNewDbConnection(False)
                    If Not connection Is Nothing Then
                        ' Reads using the object's own SettingsStationId, which keeps the family
                        ' mapping applied when the object was created.
                        Return SS.ReadSettings(connection, SS.SettingsStationId, silentMode)
                    End If
                End Using
                SS = Nothing
            Catch ex As Exception
                ___BRDebug.ReportError($"refreshing the station settings from the database for Station {stationId}", ex, False)
            End Try
            Return False
        End If

    End Function

    Public Overrides Function GetSharedPlayoutLog(stationId As Integer, silentMode As Boolean) As ILog
        ' The lock is held across creation, so concurrent callers for one station get the same log
        ' instance.
        SyncLock _SharedPlayoutLogDictionary
        If _SharedPlayoutLogDictionary.ContainsKey(stationId) Then
            Return _SharedPlayoutLogDictionary.Item(stationId)
        ElseIf stationId < 0 Then
            Return Nothing
        Else
            Dim sinfo As StationInfo = Nothing
            If Not Stations.TryGetValue(stationId, sinfo) Then
                Return Nothing
            Else
                Return InitialisePlayoutLog(stationId, silentMode)
            End If
        End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Callers must already hold the _SharedPlayoutLogDictionary lock. The log is started before it
    ''' is added, so Add throws on a duplicate key only after a second log has been started.
    ''' </summary>
    Private Function InitialisePlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
        Dim settings As StationSettings = GetStationSettings(stationId, silentMode)
        Dim station As StationInfo = Nothing
        If Not Stations.TryGetValue(stationId, station) Then
            ' A station missing from Stations gets a placeholder holding only its ID.
            ' GetSharedPlayoutLog checks Stations before calling this method, so that caller never
            ' reaches the placeholder.
            station = New StationInfo With {.StationId = stationId}
        End If
        Dim log As New MyriadLog(Me, station, settings, MediaEngineSettings)
        ' Copies the current LocationId onto the new log's On-Air control. Later changes reach it
        ' through the LocationId setter.
        If Not log.OnAirControl Is Nothing Then log.OnAirControl.LocationId = LocationId
        log.Startup(silentMode)
        _SharedPlayoutLogDictionary.Add(stationId, log)
        Return log
    End Function

    ''' <summary>
    ''' Builds and starts a new, uncached log on every call, and the caller owns it. Because it is
    ''' not in the shared dictionary, later LocationId changes are not pushed to it. Negative IDs
    ''' are not rejected here.
    ''' </summary>
    Public Function GetPlayoutLog(stationId As Integer, silentMode As Boolean) As MyriadLog
        Dim settings As StationSettings = GetStationSettings(stationId, silentMode)
        Dim station As StationInfo = Nothing
        If Not Stations.TryGetValue(stationId, station) Then
            station = New StationInfo With {.StationId = stationId}
        End If
        Dim log As New MyriadLog(Me, station, settings, MediaEngineSettings)
        If Not log.OnAirControl Is Nothing Then log.OnAirControl.LocationId = LocationId
        log.Startup(silentMode)
        Return log
    End Function

    Public Property PlayLog As MyriadPlayLog
        Private Set(value As MyriadPlayLog)
            ' Assignment and notification are skipped only when a current play log exists and
            ' equals the new value. Assigning Nothing while the field is already Nothing still
            ' raises the notification.
            If _MyriadPlayLog Is Nothing OrElse Not _MyriadPlayLog.Equals(value) Then
                _MyriadPlayLog = value
                If Not _MyriadPlayLog Is Nothing Then
                    _MyriadPlayLog.MyriadDatabase = Me
                End If

                NotifyPropertyChanged("PlayLog")
            End If
        End Set
        Get
            Return _MyriadPlayLog
        End Get
    End Property

    ''' <summary>
    ''' Uses the same equality test as PlayLog, but sets no back-reference on the manager.
    ''' </summary>
    Public Property NotificationManager As Notifications.Manager
        Private Set(value As Notifications.Manager)
            If _NotificationManager Is Nothing OrElse Not _NotificationManager.Equals(value) Then
                _NotificationManager = value

                NotifyPropertyChanged("NotificationManager")
            End If
        End Set
        Get
            Return _NotificationManager
        End Get
    End Property

    ''' <summary>
    ''' At design time, the evaluation dialog is shown at most once per designer context while the
    ''' component is unlicensed. At run time, an unlicensed build shows an error message box, but
    ''' construction still completes.
    ''' </summary>
    Public Sub New()
        If ComponentModel.LicenseManager.CurrentContext.UsageMode = LicenseUsageMode.Designtime Then
            If Not ComponentModel.LicenseManager.IsLicensed(GetType(MyriadDatabase)) AndAlso ComponentModel.LicenseManager.CurrentContext IsNot _lastDesignContext Then 'Special case so that we get only one designer dialog.

                Dim encryptedLicense As WPF.EncryptedLicense = Nothing
                ' Repeats until a licence is installed. Exit throws, Continue leaves the loop, and
                ' an Install that returns Nothing shows the evaluation dialog again.
                Do While (encryptedLicense Is Nothing)
                    Dim evaluationMonitor As New Licensing5.WPF.RegistryEvaluationMonitor("MDB5CoreEvaluationPassword")
                    Dim result As WPF.EvaluationDialogResult = New Licensing5.WPF.EvaluationDialog(evaluationMonitor, PRODUCT_NAME).ShowDialog()
                    If result = Licensing5.WPF.EvaluationDialogResult.Exit Then
                        Throw New LicenseException(GetType(MyriadDatabase), Me, "GaldeLio Component Not Licensed")
                    ElseIf result = Licensing5.WPF.EvaluationDialogResult.ContinueEvaluation Then
                        Exit Do
                    ElseIf result = Licensing5.WPF.EvaluationDialogResult.Install Then
                        encryptedLicense = New WPF.EncryptedLicenseInstallForm().ShowDialog(New DBCoreLicenseProvider(), encryptedLicense, PRODUCT_NAME)
                    End If
                Loop
                _lastDesignContext = ComponentModel.LicenseManager.CurrentContext
            End If
        Else
            ' _licenseChecked is set True after every construction, in either branch, so once it
            ' is True later instances skip the run-time message.
            If Not _licenseChecked Then
                If Not ComponentModel.LicenseManager.IsLicensed(GetType(MyriadDatabase)) Then
                    MessageBox.Show("This application was created using an unlicensed version of the GaldeLio Myriad Database v5 Component Library" & vbCrLf & vbCrLf & "Please contact support@vendor.example immediately", "Unlicensed Application", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If
        _licenseChecked = True
    End Sub

    ''' <summary>
    ''' Calls the parameterless constructor first, so the licence checks run before the engine
    ''' settings and file locations are stored.
    ''' </summary>
    Public Sub New(mediaEngineSettings As MyriadMediaEngineCore5.MediaEngineSettings, ByVal fileLocations As SharedSettings.FileLocationsClass)
        Me.New()
        Me.MediaEngineSettings = mediaEngineSettings
        Me.FileLocations = fileLocations
    End Sub

    ''' <summary>
    ''' Fills MediaCustomFieldTypes with one row per FieldDefaultTypesEnum value, but only when
    ''' reading the table returns an empty collection. If the read returns Nothing, the Count call
    ''' throws, the outer Catch reports it, and the method returns False.
    ''' </summary>
    Private Function CheckMediaCustomFieldTypesTable(connection As SqlConnection,
                                        silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod()
        If connection Is Nothing Then
            ___BRDebug.ExitMethod("No Connection supplied")
            Return False
        End If
        Try
            If ReadMediaCustomFieldTypes.Count = 0 Then
                ' A single command is reused for every insert. Its two parameters are created once
                ' with placeholder values and then overwritten on each pass.
                Using mcftcommand As New SqlCommand("INSERT INTO [MediaCustomFieldTypes] ([FieldType], [Description]) VALUES(@FieldType,@Description)", connection)
                    mcftcommand.Parameters.Add("@FieldType", SqlDbType.Int).Value = 0
                    mcftcommand.Parameters.Add("@Description", SqlDbType.NVarChar).Value = ""
                    For Each mcftd As MediaCustomFieldType.FieldDefaultTypesEnum In [Enum].GetValues(GetType(MediaCustomFieldType.FieldDefaultTypesEnum))
                        mcftcommand.Parameters("@FieldType").Value = mcftd
                        mcftcommand.Parameters("@Description").Value = EnumFunctions.GetEnumDescription(mcftd)
                        ' A failed insert is reported and the loop moves on to the next value, so
                        ' the method still returns True when some rows were not added.
                        Try
                            mcftcommand.ExecuteNonQuery()
                        Catch ex As Exception
                            ___BRDebug.ReportError($"adding the MediaCustomField type {EnumFunctions.GetEnumDescription(mcftd)} To the database", ex, silentMode)
                        End Try
                    Next
                End Using
                ___BRDebug.ExitMethod("Success")
                Return True
            End If
            ___BRDebug.ExitMethod("Already had at least one")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"creating a query To read the MediaCustomFieldTypes from the database", ex, silentMode)
            ___BRDebug.ExitMethod("Failed To read")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rows come back ordered by FieldType ascending. A missing FieldType becomes 0 and a missing
    ''' Description becomes an empty string.
    ''' </summary>
    Public Function ReadMediaCustomFieldTypes() As ObjectModel.ObservableCollection(Of MediaCustomFieldType)
        Try
            Using connection As SqlConnection = GetNewDbConnection
                Try
                    Dim result As New ObjectModel.ObservableCollection(Of MediaCustomFieldType)
                    Dim st As String = String.Format("Select * FROM [MediaCustomFieldTypes] ORDER BY {0} ASC", "FieldType")
                    Using findCommand As New SqlCommand(st.ToString, connection)
                        Try
                            ' A failure while reading returns Nothing, as does a failure to
                            ' set up the connection or command.
                            Using rdr As SqlDataReader = findCommand.ExecuteReader
                                Do While rdr.Read
                                    Dim msl As New MediaCustomFieldType(
                                                SafeItem(Of MediaCustomFieldType.FieldDefaultTypesEnum)(rdr, "FieldType", 0),
                                                SafeItem(Of String)(rdr, "Description", ""))
                                    result.Add(msl)
                                Loop
                            End Using
                        Catch ex As Exception
                            Return Nothing
                        End Try
                    End Using
                    Return result
                Catch ex As Exception
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The MARS option is appended directly to the stored string. With True, a stored string ending
    ''' in a semicolon gains "MultipleActiveResultSets=True;" after it. A connection that fails to
    ''' open is disposed, recorded in MetricsWatcher and rethrown, so callers receive either an open
    ''' connection or an exception.
    ''' </summary>
    Public Function GetNewDbConnection(Optional allowMultipleActiveResultsSets As Boolean = False) As SqlConnection
        Dim connection As New SqlConnection(_DatabaseConnectionString & IIf(allowMultipleActiveResultsSets, "MultipleActiveResultSets=True;", ""))
        Try
            connection.Open()
            Return connection
        Catch ex As Exception
            MetricsWatcher.TrackException(ex, "gettingNewDbConnection", Nothing, Nothing)
            connection.Dispose()
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the controller columns of one Stations row, with the controlling location's name,
    ''' network name and software type supplied by a left join. If the location does not exist,
    ''' those three fields fall back to Nothing, Nothing and Playout.
    ''' </summary>
    Public Function ReadOnAirController(stationId As Integer, silentMode As Boolean) As OnAirControl.OnAirControllerInformation
        If String.IsNullOrWhiteSpace(_DatabaseConnectionString) Then
            Return Nothing
        End If
        ___BRDebug.EnterMethod(DebugMode.Normal, $"stationId: {stationId}")
        Try
            Using connection As SqlConnection = GetNewDbConnection()
                Dim sql As New StringBuilder("SELECT Stations.OnAirControllerLocationId, Stations.OnAirControllerLockLevel, Stations.OnAirControllerLastUpdatedUtc, Locations.LocationName, Locations.NetworkName as LocationNetworkName,Locations.SoftwareType as LocationSoftwareType")
                sql.AppendLine(" FROM Stations LEFT OUTER JOIN Locations ON Stations.OnAirControllerLocationId = Locations.LocationID")
                sql.AppendLine(" WHERE StationId=@stationId")
                Using findCommand As New SqlCommand(sql.ToString, connection)
                    findCommand.Parameters.AddWithValue("@stationId", stationId)
                    Try
                        ' When no row matches, this empty object is returned rather than Nothing.
                        ' Nothing means the connection string was blank or an error occurred.
                        Dim result As New OnAirControl.OnAirControllerInformation
                        Using rdr As SqlDataReader = findCommand.ExecuteReaderRetry(5, 250)
                            If rdr.Read Then
                                ' Null columns take defaults: location 0, lock level
                                ' ReleaseImmediately and last update Date.MinValue.
                                result = New OnAirControl.OnAirControllerInformation With {
                                    .OnAirControllerLocationId = SafeItem(Of Integer)(rdr, "OnAirControllerLocationId", 0),
                                    .LocationName = SafeItem(Of String)(rdr, "LocationName", Nothing),
                                    .LocationNetworkName = SafeItem(Of String)(rdr, "LocationNetworkName", Nothing),
                                    .LocationSoftwareType = SafeItem(Of LocationInfo.SoftwareTypeEnum)(rdr, "LocationSoftwareType", LocationInfo.SoftwareTypeEnum.Playout),
                                    .OnAirControllerLockLevel = SafeItem(Of OnAirControl.LockLevelEnum)(rdr, "OnAirControllerLockLevel", OnAirControl.LockLevelEnum.ReleaseImmediately),
                                    .OnAirControllerLastUpdatedUtc = SafeItem(Of Date)(rdr, "OnAirControllerLastUpdatedUtc", Date.MinValue)}
                                ___BRDebug.Append($"Found controller id: '{result.OnAirControllerLocationId}'", DebugMode.Normal, DebugIndent.None)
                            End If
                        End Using
                        ___BRDebug.ExitMethod("Success")
                        Return result
                    Catch ex As Exception
                        ___BRDebug.ReportError($"reading the On-Air Controller for Station ID {stationId} from the database", ex, silentMode)
                        ___BRDebug.ExitMethod("Failed to open connection")
                        Return Nothing
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to read the On-Air Controller for Station ID {stationId}", ex, silentMode)
            ___BRDebug.ExitMethod("Failed to open connection")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Records which location holds On-Air control of a station and at what lock level. The
    ''' timestamp comes from the database server's GETUTCDATE, not the local clock.
    ''' </summary>
    Public Function WriteOnAirController(stationId As Integer, locationId As Integer, lockLevel As OnAirControl.LockLevelEnum, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod(DebugMode.Normal, $"stationId: {stationId}, locationId: {locationId}, lockLevel: {lockLevel}")
        Try
            Using connection As SqlConnection = GetNewDbConnection()
                Try
                    Using updatecommand As New SqlCommand("UPDATE Stations SET OnAirControllerLocationId=@OnAirControllerLocationId,OnAirControllerLockLevel=@OnAirControllerLockLevel,  OnAirControllerLastUpdatedUtc=GETUTCDATE() WHERE StationId=@StationId", connection)
                        updatecommand.Parameters.AddWithValue("@StationId", stationId)
                        updatecommand.Parameters.AddWithValue("@OnAirControllerLocationId", locationId)
                        updatecommand.Parameters.AddWithValue("@OnAirControllerLockLevel", lockLevel)
                        Try
                            ' True only when at least one row was updated. An unknown station ID
                            ' updates zero rows, which is reported as an error and returns False.
                            If updatecommand.ExecuteNonQueryRetry(5, 250) > 0 Then
                                ___BRDebug.ExitMethod("Success")
                                Return True
                            End If
                            ___BRDebug.ReportError($"taking On-Air Control", "the On-Air control information was Not written to the database", silentMode)
                            ___BRDebug.ExitMethod("Not written to the DB")
                            Return False
                        Catch ex As Exception
                            ___BRDebug.ReportError($"updating the On-Air Controller information in the database for Station Id {stationId}", ex, silentMode)
                            ___BRDebug.ExitMethod()
                            Return False
                        End Try
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError($"writing the New On-Air Controller for Station ID {stationId} to the database", ex, silentMode)
                    ___BRDebug.ExitMethod("Failed to open command")
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError($"opening a connection to the database to write the New On-Air Controller for Station ID {stationId}", ex, silentMode)
            ___BRDebug.ExitMethod("Failed to open connection")
            Return False
        End Try
    End Function

#Region "History"


    ''' <summary>
    ''' Builds the event from the station name and the two UTC times, then stamps it with the
    ''' current UTC time before raising LogActionEvent.
    ''' </summary>
    Public Sub LogActionToHistory(ByVal appAreaId As SecurityLogging.AppAreaIdsEnum, ByVal eventId As Integer, stationName As String, ByVal dateTime1Utc As Date, ByVal dateTime2Utc As Date, ByVal notes As String, status As EventItem.DirectoryEventStatusEnum)
        Dim eventItem As New EventItem(appAreaId, eventId, stationName, dateTime1Utc, dateTime2Utc, notes, status)
        eventItem.EventDateUtc = DateTime.UtcNow

        RaiseEvent LogActionEvent(Me, eventItem)
    End Sub

    ''' <summary>
    ''' Forwards to the string-reference overload with the station name set to Nothing.
    ''' </summary>
    Public Sub LogActionToHistory(ByVal appAreaId As SecurityLogging.AppAreaIdsEnum, ByVal eventId As Integer, ByVal firstReference As String, ByVal secondReference As String, ByVal notes As String, status As EventItem.DirectoryEventStatusEnum)
        LogActionToHistory(appAreaId, eventId, Nothing, firstReference, secondReference, notes, status)
    End Sub
    ''' <summary>
    ''' Trims both references, treats Nothing as empty and joins the non-empty parts with spaces.
    ''' For example, " A1 ", Nothing and "done" give "A1 done", while "A1" with empty notes gives
    ''' "A1 " with a trailing space. A Nothing notes value compares as empty in VB, so it is
    ''' skipped.
    ''' </summary>
    Public Sub LogActionToHistory(ByVal appAreaId As SecurityLogging.AppAreaIdsEnum, ByVal eventId As Integer, stationName As String, ByVal firstReference As String, ByVal secondReference As String, ByVal notes As String, status As EventItem.DirectoryEventStatusEnum)
        If firstReference Is Nothing Then firstReference = "" Else firstReference = firstReference.Trim
        If secondReference Is Nothing Then secondReference = "" Else secondReference = secondReference.Trim
        Dim _notes As New StringBuilder
        If firstReference > "" Then _notes.Append(firstReference & " ")
        If secondReference > "" Then _notes.Append(secondReference & " ")
        If notes > "" Then _notes.Append(notes)
        Dim eventItem As New EventItem(appAreaId, eventId, stationName, _notes.ToString, status)
        eventItem.EventDateUtc = DateTime.UtcNow
        RaiseEvent LogActionEvent(Me, eventItem)
    End Sub

    ''' <summary>
    ''' Always returns True, whether or not anything handles the event.
    ''' </summary>
    Public Function LogActionToHistory(ByVal appAreaId As SecurityLogging.AppAreaIdsEnum, ByVal eventId As Integer, ByVal notes As String, status As EventItem.DirectoryEventStatusEnum) As Boolean
        Dim eventItem As New EventItem(appAreaId, eventId, notes, status)
        eventItem.EventDateUtc = DateTime.UtcNow
        RaiseEvent LogActionEvent(Me, eventItem)
        Return True
    End Function

#End Region

    ''' <summary>
    ''' An unchanged value does nothing and raises no notification. A new value is pushed to the
    ''' On-Air control of every cached shared playout log, but not to logs from GetPlayoutLog.
    ''' </summary>
    Public Property LocationId As Integer
        Set(value As Integer)
            If Not _LocationId.Equals(value) Then
                _LocationId = value
                For Each log As MyriadLog In _SharedPlayoutLogDictionary.Values
                    If Not log.OnAirControl Is Nothing Then log.OnAirControl.LocationId = value
                Next
                NotifyPropertyChanged("LocationId")
            End If
        End Set
        Get
            Return _LocationId
        End Get
    End Property
    Private _WritingSplitGroupsInProgress As Boolean = False

End Class
