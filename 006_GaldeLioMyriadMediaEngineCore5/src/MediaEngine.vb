' Sits between an application and its media players and recorders. Settings must be loaded first.
' CreatePlayersAsync then either builds local players from those settings or connects to a remote
' engine, whose player list and player settings replace the local ones. Players and recorders
' enter and leave through AddPlayer/RemovePlayer and AddRecorder/RemoveRecorder. These hook and
' unhook the handlers that relay device events, tally play and record counts and durations, and
' forward local play logs into PlayLogs. SendMetricsStatistics and SendMetrics report those
' figures through the metrics watcher, and TerminatePlayersAsync tears everything down.
#Region "Imports"
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5.Connections.EngineHost.Interfaces
Imports GaldeLio.MyriadMediaEngineCore5.Connections.EngineHost.SignalR
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory
Imports GaldeLio.SmoothStream5
#End Region

<LicenseProvider(GetType(MediaEngineLicenseProvider))>
Partial Public Class MediaEngine
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter below calls this only after comparing the old and new values, so subscribers
    ''' hear only of real changes. The name passed must match the property name for bindings to
    ''' react.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Calling and Metrics Properties"
    ''' <summary>
    ''' Receives every TrackEvent and TrackMetric call made in this class and is constructed with a
    ''' reference to this engine.
    ''' </summary>
    ReadOnly _MetricsWatcher As New ObjectWatcher(Me)

    ''' <summary>
    ''' Defaults to -1 until a caller sets it.
    ''' </summary>
    Public Property StationId As Integer = -1

#End Region

    ''' <summary>
    ''' Each engine object starts with its own random Guid. When a remote engine reports its player
    ''' configuration, its InstanceGuid overwrites this one.
    ''' </summary>
    Private _InstanceGuid As Guid = Guid.NewGuid()
    Public Property InstanceGuid As Guid
        Get
            Return _InstanceGuid
        End Get
        Set(value As Guid)
            If Not _InstanceGuid.Equals(value) Then
                _InstanceGuid = value
                NotifyPropertyChanged("InstanceGuid")
            End If
        End Set
    End Property

    Public Const MIN_LOOPSTART_SECONDS As Integer = 4

    Private _Settings As MediaEngineSettings
    Public Property Settings As MediaEngineSettings
        Get
            Return _Settings
        End Get
        Set(value As MediaEngineSettings)
            ' The Nothing test lets the first assignment raise PropertyChanged and avoids calling
            ' Equals on a missing object. Assigning an equal object raises nothing. LoadProfile
            ' assigns a brand-new object on every successful load, so earlier references go stale.
            If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                _Settings = value
                NotifyPropertyChanged("Settings")
            End If
        End Set
    End Property
    ''' <summary>
    ''' This flag is shared by all engines in the process. The first CreateLocalPlayers or
    ''' CreateLocalRecorders call copies its own SmoothStream debug mode into
    ''' SmoothStreamSettings.Current. Later calls from any engine leave that value alone.
    ''' </summary>
    Private Shared SSDebugModeBeenSet As Boolean

    ReadOnly Property SMXVersion As SmoothStream5.AudioPlayer.SmxVersionEnum
        Get
            ' Reads the shared AudioPlayer value on every access instead of keeping a per-engine
            ' copy.
            Return SmoothStream5.AudioPlayer.SMXVersion
        End Get
    End Property

    Private _ProfileName As String
    Public Property ProfileName As String
        Get
            Return _ProfileName
        End Get
        Set(value As String)
            ' LoadProfile sets this only after its new settings loaded, so after a successful load
            ' it names the profile held in Settings.
            If _ProfileName Is Nothing OrElse Not _ProfileName.Equals(value) Then
                _ProfileName = value
                NotifyPropertyChanged("ProfileName")
            End If
        End Set
    End Property

    Private _ApplicationGuid As Guid
    Public Property ApplicationGuid() As Guid
        Get
            Return _ApplicationGuid
        End Get
        Set(value As Guid)
            ' Starts as Guid.Empty. ConnectToRemoteEngineAsync replaces an empty value with a new
            ' Guid and sends it as the connection reference, so an engine keeps the same reference
            ' across reconnects unless a caller sets another.
            If Not _ApplicationGuid.Equals(value) Then
                _ApplicationGuid = value
                NotifyPropertyChanged("ApplicationGuid")
            End If
        End Set
    End Property

#Region "Function to Load a Profile (so we can start playing)"
    ''' <summary>
    ''' Load the current profile (NOTE: this also replaces the Settings object with a new object---if you have any current copies then refresh them)
    ''' </summary>
    ''' <param name="applicationType">The type of application wishing to load a profile (the user must have granted access to this type when they created it)</param>
    ''' <param name="loadProfileName">The name of the profile to be loaded</param>
    ''' <param name="settingsFilenameSuffix">an optional suffix to append to the filename to make this profile unique from any other .config files with the same profile name</param>
    ''' <param name="silentMode">set to TRUE to prevent any messageboxes popping up if something goes wrong</param>
    Public Function LoadProfile(applicationType As MediaEngineSettings.LoadProfileAppTypeEnum, loadProfileName As String, settingsFilenameSuffix As String, silentMode As Boolean) As Boolean
        ' Passing 0 for both player limits makes the full overload use the default
        ' MediaEngineSettings constructor.
        Return LoadProfile(applicationType, loadProfileName, settingsFilenameSuffix, 0, 0, silentMode)
    End Function

    ''' <summary>
    ''' Load the current profile (NOTE: this also replaces the Settings object with a new object---if you have any current copies then refresh them)
    ''' </summary>
    ''' <param name="applicationType">The type of application wishing to load a profile (the user must have granted access to this type when they created it)</param>
    ''' <param name="loadProfileName">The name of the profile to be loaded</param>
    ''' <param name="settingsFilenameSuffix">an optional suffix to append to the filename to make this profile unique from any other .config files with the same profile name</param>
    ''' <param name="minPlayers">Override the minimum number of players to have in the collection</param>
    ''' <param name="maxPlayers">Override the maximum number of players to have in the collection</param>
    ''' <param name="silentMode">set to TRUE to prevent any messageboxes popping up if something goes wrong</param>
    Public Function LoadProfile(applicationType As MediaEngineSettings.LoadProfileAppTypeEnum, loadProfileName As String, settingsFilenameSuffix As String, minPlayers As Integer, maxPlayers As Integer, silentMode As Boolean) As Boolean
        Dim reason As DebugMode = DebugMode.Normal
        EnterMethod2(reason, String.Format("loadProfileName:{0}, suffix:{1}", loadProfileName, If(settingsFilenameSuffix, "")), "LoadProfile")

        ' In VB, comparing a string to "" with = is also True for Nothing. A missing name and an
        ' empty name are therefore both refused here, before any settings object is built.
        If loadProfileName = "" Then
            ReportError("loading the Media Engine Profile because no profileName was supplied", Nothing, silentMode)

            ExitMethod2(DebugMode.Normal, "no profilename specified", "LoadProfile")
            Return False
        End If

        Dim newSetting As MediaEngineSettings
        ' Limits are applied only when maxPlayers is positive, and minPlayers is ignored
        ' otherwise. For example, (2, 0) builds default settings while (2, 8) builds settings with
        ' those limits.
        If maxPlayers > 0 Then
            newSetting = New MediaEngineSettings(minPlayers, maxPlayers)
        Else
            newSetting = New MediaEngineSettings()
        End If

        ' Loading runs on a separate object, so a failed load leaves the engine's previous
        ' Settings and ProfileName untouched.
        If Not newSetting.LoadProfile(applicationType, loadProfileName, settingsFilenameSuffix, silentMode) Then
            ExitMethod2(DebugMode.Normal, "Engine settings could not be loaded", "LoadProfile")

            Return False
        End If

        ' Settings is replaced before ProfileName, and each raises its own PropertyChanged.
        ' Nothing here rebuilds players that already exist.
        Settings = newSetting
        ProfileName = loadProfileName

        ExitMethod2(DebugMode.Normal, "", "LoadProfile")

        Return True
    End Function


#End Region

#Region "Local and Remote (Host) Media Players"
    ''' <summary>
    ''' Being ReadOnly, this keeps one collection for the engine's lifetime; it is only filled and
    ''' emptied. Its backing field _MediaPlayers, used by the lookups and teardown below, is the
    ''' same object.
    ''' </summary>
    Public ReadOnly Property MediaPlayers As MediaPlayers = New MediaPlayers()

    Private _PlayersType As PlayerTypeEnum
    Public Property PlayersType As PlayerTypeEnum
        Get
            Return _PlayersType
        End Get
        Private Set(value As PlayerTypeEnum)
            ' CreatePlayersAsync sets this before it creates players or connects. It therefore
            ' reads RemoteEngine while a connection attempt is in progress, and also after the
            ' attempt fails.
            If Not _PlayersType.Equals(value) Then
                _PlayersType = value
                NotifyPropertyChanged("PlayersType")
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Although marked Flags, CreatePlayersAsync handles only the single values 1 and 2, and a
    ''' combination falls to its Case Else. The Description texts are what
    ''' GetNameFromEnumDescriptionAttribute returns.
    ''' </summary>
    <Flags>
    Public Enum PlayerTypeEnum As Integer
        <Description("Local")>
        Local = 1
        <Description("Remote Engine")>
        RemoteEngine = 2
        ' The names the playout's code (007) gives these values, and the values only it uses.
        SoftwarePlayer = Local
    End Enum

    Private Sub AddPlayer(playerindex As Integer, player As MediaPlayerBase)
        ' Handlers are hooked only when the collection accepts the player, so a refused add leaves
        ' nothing subscribed. Only MediaPlayerLocal play logs are subscribed; remote engine logs
        ' arrive through the remote client's PlayLogsAvailableEvent instead.
        If player IsNot Nothing Then
            If MediaPlayers.AddPlayer(playerindex, player) Then
                AddHandler player.PreviewActionEvent, AddressOf MediaPlayerPreviewActionEventHandler
                AddHandler player.ActionEvent, AddressOf MediaPlayerActionEventHandler
                If TypeOf player Is MediaPlayerLocal Then
                    AddHandler CType(player, MediaPlayerLocal).ItemPlayLogAvailableEvent, AddressOf MediaPlayersItemPlayLogAvailableEventHandler
                End If
            End If
        End If
    End Sub

    Private Sub RemovePlayer(playerindex As Integer)
        Dim player As MediaPlayerBase = MediaPlayers.Players(playerindex)
        ' The same handlers AddPlayer hooked are unhooked before the entry is removed. The removed
        ' player then holds no delegates into this engine, and its later events are not relayed.
        If player IsNot Nothing Then
            RemoveHandler player.PreviewActionEvent, AddressOf MediaPlayerPreviewActionEventHandler
            RemoveHandler player.ActionEvent, AddressOf MediaPlayerActionEventHandler
            If TypeOf player Is MediaPlayerLocal Then
                RemoveHandler CType(player, MediaPlayerLocal).ItemPlayLogAvailableEvent, AddressOf MediaPlayersItemPlayLogAvailableEventHandler
            End If
            MediaPlayers.RemovePlayer(playerindex)
        End If
    End Sub

    Public Event PreviewActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

    Private Sub MediaPlayerPreviewActionEventHandler(ByVal sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        ' Passed straight through with no counting; the tallies are updated only on the
        ' ActionEvent path.
        RaiseEvent PreviewActionEvent(Me, sender, e)
    End Sub

    Public Event ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

    Private Sub MediaPlayerActionEventHandler(ByVal sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        ' On Closing this updates the play tallies that SendMetrics reads. Closed and
        ' PlayingListItemFinished are listed but do nothing. The relay at the end runs even when e
        ' is Nothing.
        If e IsNot Nothing Then
            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closing
                    ' The overall count rises on every Closing, including preview players and
                    ' items with no MediaItem. It can therefore exceed the sum of the per-type
                    ' counts.
                    System.Threading.Interlocked.Increment(_MediaItemsPlayedCount)
                    Try
                        ' Preview players are left out, so preview playback never enters the
                        ' per-type counts or durations.
                        If e.MediaItem IsNot Nothing AndAlso Not sender.PreviewMode Then
                          ' ContainsKey followed by += is two separate dictionary operations. The
                          ' lock stops two Closing events of the same type from both finding no
                          ' key, and from losing an increment.
                          SyncLock _MediaItemsByTypePlayedCount
                            If _MediaItemsByTypePlayedCount.ContainsKey(CType(e.MediaItem.ItemType, MyriadItemTypes)) Then
                                _MediaItemsByTypePlayedCount(CType(e.MediaItem.ItemType, MyriadItemTypes)) += 1
                            Else
                                _MediaItemsByTypePlayedCount.TryAdd(CType(e.MediaItem.ItemType, MyriadItemTypes), 1)
                            End If

                            If sender IsNot Nothing AndAlso sender.State IsNot Nothing Then
                                ' Worked example: two closings of one type with PlayedTimeReported
                                ' of 30 s and 45 s leave that type at count 2 and duration 75 s.
                                If _MediaItemsByTypePlayedDuration.ContainsKey(CType(e.MediaItem.ItemType, MyriadItemTypes)) Then
                                    _MediaItemsByTypePlayedDuration(CType(e.MediaItem.ItemType, MyriadItemTypes)) += sender.State.PlayedTimeReported
                                Else
                                    _MediaItemsByTypePlayedDuration.TryAdd(CType(e.MediaItem.ItemType, MyriadItemTypes), sender.State.PlayedTimeReported)
                                End If
                            End If
                          End SyncLock
                        End If
                    Catch ex As Exception

                    End Try
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.PlayingListItemFinished
            End Select
        End If

        ' Runs whatever happened in the tally step, because exceptions there are swallowed above.
        RaiseEvent ActionEvent(Me, sender, e)
    End Sub

    Private Sub MediaPlayersItemPlayLogAvailableEventHandler(ByVal playLog As PlayLogItem)
        If playLog IsNot Nothing Then
            With playLog
                ' Logs with no positive PlayedDuration, or with StartDateTimeUtc still at
                ' Date.MinValue, are dropped. For example, a log with duration zero is ignored
                ' even when its start time is set.
                If .PlayedDuration > TimeSpan.Zero And .StartDateTimeUtc > Date.MinValue Then
                    AddLocalPlayLog(playLog)
                End If
            End With

        End If
    End Sub

#Region "Recorder Devices"
    ''' <summary>
    ''' ReadOnly like MediaPlayers. Its backing field _MediaRecorders is what the teardown and
    ''' statistics code use.
    ''' </summary>
    Public ReadOnly Property MediaRecorders As MediaDevices = New MediaDevices()
    Public Function CreateRecorders(silentMode As Boolean) As Boolean

        ' silentMode is not used. Recorders are always built locally from the current Settings,
        ' whatever PlayersType is.
        Dim result As Boolean = CreateLocalRecorders
        ' CDbl(True) is -1 in VB, so this metric reads -1 for success and 0 for failure.
        _MetricsWatcher.TrackEvent("CreateRecorders", Nothing, New Dictionary(Of String, Double) From {{"result", CDbl(result)}})
        ' Statistics are sent whether creation succeeded or not, tagged with reason
        ' createRecorders.
        SendMetricsStatistics(GetPropertiesFromPairsArray("reason", "createRecorders"))

        Return result

    End Function

    ''' <summary>
    ''' A local or remote recorder device has been added
    ''' </summary>
    ''' <param name="recorderIndex">the index of the recorder/device (as opposed to the slot number)</param>
    ''' <param name="recorderDevice"></param>
    Private Sub AddRecorder(recorderIndex As Integer, recorderDevice As MediaDeviceBase)
        If recorderDevice IsNot Nothing Then
            If MediaRecorders.AddDevice(recorderIndex, recorderDevice) Then
                ' Every device passed here must be a MediaRecorderAudio, because CType throws
                ' InvalidCastException for any other MediaDeviceBase.
                Dim recorder As MediaRecorderAudio = CType(recorderDevice, MediaRecorderAudio)
                AddHandler recorder.PreviewActionEvent, AddressOf MediaRecorderPreviewActionEventHandler
                AddHandler recorder.ActionEvent, AddressOf MediaRecorderActionEventHandler
            End If
        End If
    End Sub

    ''' <summary>
    ''' A Recorder device has been removed
    ''' </summary>
    ''' <param name="recorderIndex">The index (not slotnumber) of the device to remove</param>
    Private Sub RemoveRecorder(recorderIndex As Integer)
        Dim recorderDevice As MediaDeviceBase = MediaRecorders.Devices(recorderIndex)
        If recorderDevice IsNot Nothing Then
            ' Mirrors AddRecorder: both handlers are unhooked before the device leaves the
            ' collection, and the same MediaRecorderAudio cast applies.
            Dim recorder As MediaRecorderAudio = CType(recorderDevice, MediaRecorderAudio)
            RemoveHandler recorder.PreviewActionEvent, AddressOf MediaRecorderPreviewActionEventHandler
            RemoveHandler recorder.ActionEvent, AddressOf MediaRecorderActionEventHandler
            MediaRecorders.RemoveDevice(recorderIndex)
        End If
    End Sub

    Public Event PreviewRecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)
    Private Sub MediaRecorderPreviewActionEventHandler(ByVal sender As MediaRecorderAudio, e As MediaRecorderAudio.RecorderEventArgs)
        ' Passed through without counting.
        RaiseEvent PreviewRecorderActionEvent(Me, sender, e)
    End Sub
    Public Event RecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)

    Private Sub MediaRecorderActionEventHandler(ByVal sender As MediaRecorderAudio, e As MediaRecorderAudio.RecorderEventArgs)
        ' On Closing this updates the record tallies. There is no preview filter, so every
        ' recorder Closing that carries a MediaItem is counted by type.
        If e IsNot Nothing Then
            Select Case e.Action
                Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.Closing
                    'analytics
                    System.Threading.Interlocked.Increment(_MediaItemsRecordedCount)
                    Try
                        If e.MediaItem IsNot Nothing Then
                            ' Same pattern as for players: the first Closing of a type adds it
                            ' with 1, and later ones add 1 each.
                            If _MediaItemsByTypeRecordedCount.ContainsKey(CType(e.MediaItem.ItemType, MyriadItemTypes)) Then
                                _MediaItemsByTypeRecordedCount(CType(e.MediaItem.ItemType, MyriadItemTypes)) += 1
                            Else
                                _MediaItemsByTypeRecordedCount.TryAdd(CType(e.MediaItem.ItemType, MyriadItemTypes), 1)
                            End If

                            If sender IsNot Nothing Then
                                If _MediaItemsByTypeRecordedDuration.ContainsKey(CType(e.MediaItem.ItemType, MyriadItemTypes)) Then
                                    ' Durations use RecordedTimeActual. For example, recordings of
                                    ' 2 min and 3 min of one type total 5 min.
                                    _MediaItemsByTypeRecordedDuration(CType(e.MediaItem.ItemType, MyriadItemTypes)) += sender.RecordedTimeActual
                                Else
                                    _MediaItemsByTypeRecordedDuration.TryAdd(CType(e.MediaItem.ItemType, MyriadItemTypes), sender.RecordedTimeActual)
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.Closed
            End Select
        End If

        ' Relayed even when e is Nothing or the tally step threw.
        RaiseEvent RecorderActionEvent(Me, sender, e)
    End Sub

#End Region

#Region "Lookup player by items or playertype"
    Public Function GetAvailablePlayerByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemType As PlayerOrderSettings.ItemTypesEnum) As MediaPlayerBase
        ' The shorter overloads fill in defaults, minimum status Closed and
        ' skipPlayersWithLogReference False. They all end in the PlayerOrderSettings overload, or
        ' without settings in a search over every player.
        Return GetAvailablePlayerByItemType(mediaContentType, itemType, MediaPlayerState.StatusEnum.Closed)
    End Function

    Public Function GetAvailablePlayerByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemTypeSettings As PlayerOrderSettings) As MediaPlayerBase
        Return GetAvailablePlayerByItemType(mediaContentType, itemTypeSettings, MediaPlayerState.StatusEnum.Closed)
    End Function

    Public Function GetAvailablePlayerByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemType As PlayerOrderSettings.ItemTypesEnum, minimumStatus As MediaPlayerState.StatusEnum) As MediaPlayerBase
        Return GetAvailablePlayerByItemType(mediaContentType, itemType, minimumStatus, False)
    End Function


    Public Function GetAvailablePlayerByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemType As PlayerOrderSettings.ItemTypesEnum, minimumStatus As MediaPlayerState.StatusEnum, skipPlayersWithLogReference As Boolean) As MediaPlayerBase
        ' With settings, the item type's player order sets the range to search; without settings,
        ' all players from 1 to NumberPlayers are searched. If GetByItemType returns Nothing, the
        ' next overload also searches all players.
        If _Settings IsNot Nothing Then
            Dim playerorder As PlayerOrderSettings = _Settings.PlayerOrders.GetByItemType(itemType)
            Return GetAvailablePlayerByItemType(mediaContentType, playerorder, minimumStatus, skipPlayersWithLogReference)
        Else
            Return _MediaPlayers.GetAvailablePlayer(mediaContentType, minimumStatus, 1, _MediaPlayers.NumberPlayers, skipPlayersWithLogReference)
        End If

    End Function

    Public Function GetAvailablePlayerByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemTypeSettings As PlayerOrderSettings, minimumStatus As MediaPlayerState.StatusEnum) As MediaPlayerBase
        Return GetAvailablePlayerByItemType(mediaContentType, itemTypeSettings, minimumStatus, False)
    End Function

    Public Function GetAvailablePlayerByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemTypeSettings As PlayerOrderSettings, minimumStatus As MediaPlayerState.StatusEnum, skipPlayersWithLogReference As Boolean) As MediaPlayerBase
        ' Returns Nothing instead of throwing when there is no player collection. FirstPlayer and
        ' LastPlayer are passed as given, so a descending order such as 4 to 1 reaches
        ' GetAvailablePlayer as start 4 and end 1.
        If _MediaPlayers Is Nothing Then
            Return Nothing
        ElseIf itemTypeSettings IsNot Nothing Then
            Return _MediaPlayers.GetAvailablePlayer(mediaContentType, minimumStatus, itemTypeSettings.FirstPlayer, itemTypeSettings.LastPlayer, skipPlayersWithLogReference)
        Else
            Return _MediaPlayers.GetAvailablePlayer(mediaContentType, minimumStatus, 1, _MediaPlayers.NumberPlayers, skipPlayersWithLogReference)
        End If
    End Function


    ''' <summary>
    ''' Get a list of players set up for a particular itemType, in the order as specified by the player order settings (normally used at preview to get a list of the available favourite players)
    ''' </summary>
    ''' <param name="mediaContentType">the type of media content to match against</param>
    ''' <param name="itemType">the FavouriteItem or other type to capture list of required players</param>
    Public Function GetPlayersByItemType(mediaContentType As MediaItem.ContentTypesEnum, itemType As PlayerOrderSettings.ItemTypesEnum) As List(Of MediaPlayerBase)
        ' Three cases return Nothing rather than an empty list: no collection, no players, or no
        ' order for the item type.
        If _MediaPlayers Is Nothing Then
            Return Nothing
        Else
            With _MediaPlayers
                If .Players.Count <= 0 Then
                    Return Nothing
                End If

                ' Settings is read without a Nothing check, so a profile must be loaded before
                ' calling this.
                Dim playerorder As PlayerOrderSettings = Settings.PlayerOrders.GetByItemType(itemType)
                If playerorder Is Nothing Then
                    Return Nothing
                End If

                Dim result As New List(Of MediaPlayerBase)

                ' Both ends go through ToRange with 1 and the player count. The step is -1 when
                ' FirstPlayer is greater, so an order of 4 to 2 yields players 4, 3, 2 and 2 to 4
                ' yields 2, 3, 4. Players(i) looks each player up by its number i.
                For i As Integer = playerorder.FirstPlayer.ToRange(1, .Players.Count) To playerorder.LastPlayer.ToRange(1, .Players.Count) Step IIf(playerorder.FirstPlayer > playerorder.LastPlayer, -1, 1)
                    result.Add(.Players(i))
                Next

                Return result
            End With
        End If

    End Function

#End Region

#Region "GetPlayerOrderByItemType"
    Public Function GetPlayerOrderByItemType(itemType As MyriadItemTypes) As PlayerOrderSettings
        ' Falls back to the LogBasicMediaItem order when the item type has none. _Settings is read
        ' directly, so settings must be loaded first.
        With _Settings.PlayerOrders
            Dim result As PlayerOrderSettings = .GetByItemType(itemType)
            If result Is Nothing Then
                result = .GetByItemType(PlayerOrderSettings.ItemTypesEnum.LogBasicMediaItem)
            End If
            Return result

        End With
    End Function

#End Region


    ''' <summary>
    ''' Builds players numbered 1 to NumberPlayers from the loaded settings and registers each
    ''' through AddPlayer. With NumberPlayers 0 it creates none and still returns True.
    ''' </summary>
    Private Function CreateLocalPlayers() As Boolean
        Dim reason As DebugMode = DebugMode.Normal
        EnterMethod2(reason, "", "CreateLocalPlayers")

        If _Settings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "no settings loaded", "CreateLocalPlayers")

            Return False
        End If

        With _Settings
            If Not SSDebugModeBeenSet Then
                SSDebugModeBeenSet = True
                SmoothStreamSettings.Current.DebugMode = .SmoothStream.SSDebugMode
            End If


            ' A player's number is both its index into .Players and its key in MediaPlayers. The
            ' lookups above depend on this when they search from 1 to NumberPlayers.
            For i As Integer = 1 To .NumberPlayers
                Append("creating player " & i, DebugMode.Normal, DebugIndent.None)

                Dim newPlayer As New MediaPlayerLocal
                ' InitialisePlayer runs before InitialiseListPlayer, and both run before
                ' AddPlayer, so handlers attach to a player that is already set up. Each player is
                ' set up for AudioFile content with the loaded SmoothStream settings.
                newPlayer.InitialisePlayer(i, .Players(i), MediaItem.ContentTypesEnum.AudioFile, 100.0F, _Settings.SmoothStream)
                newPlayer.InitialiseListPlayer()

                AddPlayer(i, newPlayer)
            Next
        End With

        ExitMethod2(DebugMode.Normal, "", "CreateLocalPlayers")

        Return True
    End Function


    ''' <summary>
    ''' Builds exactly one recorder, number 1, from .MediaDevices.RecordAudio, and passes the whole
    ''' settings object along. Returns False only when no settings are loaded.
    ''' </summary>
    Private Function CreateLocalRecorders() As Boolean
        Dim reason As DebugMode = DebugMode.Normal
        EnterMethod2(reason, "", "CreateLocalRecorders")

        If _Settings Is Nothing Then
            ExitMethod2(DebugMode.Normal, "no settings loaded", "CreateLocalRecorders")

            Return False
        End If

        With _Settings
            If Not SSDebugModeBeenSet Then
                SSDebugModeBeenSet = True
                SmoothStreamSettings.Current.DebugMode = .SmoothStream.SSDebugMode
            End If

            For i As Integer = 1 To 1
                Append("creating recorder " & i, DebugMode.Normal, DebugIndent.None)

                Dim newRecorder As New MediaRecorderAudio()
                newRecorder.InitialiseRecorder(i, .MediaDevices.RecordAudio, MediaItem.ContentTypesEnum.AudioFile, _Settings)

                AddRecorder(i, newRecorder)
            Next
        End With

        ExitMethod2(DebugMode.Normal, "", "CreateLocalRecorders")

        Return True
    End Function

#Region "Remote Media Engine via SignalR API"
    ''' <summary>
    ''' WithEvents wires the Handles methods below to whatever object this field holds. Assigning a
    ''' new client detaches them from the old one and attaches them to the new one.
    ''' </summary>
    Private WithEvents _RemoteMediaEngineClient As MediaEngineRemote
    Public Property RemoteMediaEngineClient As MediaEngineRemote
        Get
            Return _RemoteMediaEngineClient
        End Get
        Private Set(value As MediaEngineRemote)
            If _RemoteMediaEngineClient Is Nothing OrElse Not _RemoteMediaEngineClient.Equals(value) Then
                _RemoteMediaEngineClient = value
                NotifyPropertyChanged("RemoteMediaEngineClient")
            End If
        End Set
    End Property

    Public Event EngineConnectedEvent(mediaEngine As MediaEngine, engineType As MediaEngine.PlayerTypeEnum)

    Private Sub _RemoteMediaEngineClient_ConnectedEvent(ByVal sender As MediaEngineRemote, e As EventArgs) Handles _RemoteMediaEngineClient.ConnectedEvent
        ' Always reported as RemoteEngine, whatever PlayersType currently holds.
        RaiseEvent EngineConnectedEvent(Me, PlayerTypeEnum.RemoteEngine)
    End Sub

    ''' <summary>
    ''' The remote media engine with host client reports an update
    ''' </summary>
    ''' <param name="sender">the remote media engine host client</param>
    ''' <param name="e">eventargs</param>
    Public Event EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs)
    Private Sub _RemoteMediaEngineClient_MediaPlayersConfigurationUpdatedEvent(ByVal sender As MediaEngineRemote, e As EventArgs) Handles _RemoteMediaEngineClient.MediaPlayersConfigurationUpdatedEvent

        ' Takes on the remote engine's InstanceGuid, which raises PropertyChanged when it differs.
        InstanceGuid = _RemoteMediaEngineClient.InstanceGuid
        'if connected to a remote host then synchronise the players with these ones
        Dim remotePlayers As MediaPlayers = _RemoteMediaEngineClient.RemoteMediaPlayers
        ' Every current player, local or remote, is dropped before the remote set is added. The
        ' keys are copied with ToList first, because RemovePlayer removes from the collection
        ' being enumerated.
        If remotePlayers IsNot Nothing Then
            'remove any prior players
            For Each playerIndex As Integer In MediaPlayers.Players.Keys.ToList
                RemovePlayer(playerIndex)
            Next

            'add the new ones
            For Each player As MediaPlayerBase In remotePlayers.Players.Values
                ' Remote players are keyed by their own Reference, so the local keys follow the
                ' numbering the remote engine reports.
                AddPlayer(player.Reference, player)
            Next
        End If

        Dim remoteSettings As MediaEngineSettings = _RemoteMediaEngineClient.MediaEngineSettings
        ' Only Players, NumberPlayers and PlayerOrders are copied, and they go onto the existing
        ' _Settings object, which must therefore already be loaded. No Settings PropertyChanged is
        ' raised. NumberPlayers comes from the list count, so six remote players give
        ' NumberPlayers 6.
        If remoteSettings IsNot Nothing Then
            'replace the engine settings for ones sent from the remote player (only update the player settings as it's only these that matter)
            With remoteSettings
                _Settings.Players = .Players
                _Settings.NumberPlayers = .Players.Count
                _Settings.PlayerOrders = .PlayerOrders
            End With
        End If

        'tell any interested subscribers that we've potentially rejigged the players collection so it's possible the available countget updated
        RaiseEvent EngineMediaPlayersConfigurationUpdatedEvent(Me, e)
    End Sub

    Public Event EngineDisconnectedEvent(mediaEngine As MediaEngine, engineType As MediaEngine.PlayerTypeEnum)

    Private Sub _RemoteMediaEngineClient_DisconnectedEvent(ByVal sender As MediaEngineRemote, e As EventArgs) Handles _RemoteMediaEngineClient.DisconnectedEvent
        RaiseEvent EngineDisconnectedEvent(Me, PlayerTypeEnum.RemoteEngine)
    End Sub

    Private Sub _RemoteMediaEngineClient_PlayLogsAvailableEvent(remotePlayLogs As List(Of PlayLogItem)) Handles _RemoteMediaEngineClient.PlayLogsAvailableEvent
        Dim reason As DebugMode = DebugMode.Normal
        EnterMethod2(reason, "RemotePlaylogs available: " & If(remotePlayLogs Is Nothing, "nothing", remotePlayLogs.Count), "_RemoteMediaEngineClient_PlayLogsAvailableEvent")

        ' Remote logs are appended under the same PlayLogs lock as AddLocalPlayLog and
        ' GetPlayLogs. Notification always goes through the one-shot timer, so one batch gives one
        ' NewPlayLogsAvailableEvent.
        If remotePlayLogs Is Nothing Then
            ExitMethod2(DebugMode.Normal, "No remote playlogs passed in", "_RemoteMediaEngineClient_PlayLogsAvailableEvent")

            Exit Sub
        End If

        SyncLock PlayLogs

            For Each item As PlayLogItem In remotePlayLogs
                PlayLogs.Add(item)
            Next

            'restart the timer
            _PlayLogNotifyTimer.AutoReset = False
            _PlayLogNotifyTimer.Start()

        End SyncLock

        ExitMethod2(DebugMode.Normal, "", "_RemoteMediaEngineClient_PlayLogsAvailableEvent")
    End Sub

#End Region

#Region "Async connect to remote engine"
    Private Async Function ConnectToRemoteEngineAsync(silentMode As Boolean) As Task(Of MyriadCore5.Connections.Responses.ConnectResultEnum)

        Dim reason As DebugMode = DebugMode.Normal
        EnterMethod2(reason, "", "ConnectToRemoteEngineAsync")

        'enable the listener
        If _RemoteMediaEngineClient Is Nothing Then
            Append("Creating new MediaEngineHost Client", DebugMode.Normal, DebugIndent.None)

            RemoteMediaEngineClient = New MediaEngineRemote
        End If

        With _RemoteMediaEngineClient

            ' An empty ApplicationGuid is replaced only once, so this engine sends the same
            ' reference on every later connect.
            If ApplicationGuid.Equals(System.Guid.Empty) Then
                ApplicationGuid = System.Guid.NewGuid()
            End If
            .ConnectionReference = ApplicationGuid.ToString

            ' The address is read at connect time, so changing RemoteEngineAddress affects only
            ' the next connect. Both branches return the result unchanged; only the trace text
            ' differs.
            Dim result As ConnectResultEnum = Await .ConnectAsync(RemoteEngineAddress, silentMode)
            If result = ConnectResultEnum.ok Then
                ExitMethod2(DebugMode.Normal, "OK", "ConnectToRemoteEngineAsync")

                Return result
            Else
                ExitMethod2(DebugMode.Normal, "less than successful, " & result.ToString, "ConnectToRemoteEngineAsync")
                Return result
            End If

        End With
    End Function


#End Region

#Region "Callers use this to indiciate state of Remote Engine Address String (store in callNow Settings etc.)"
    ''' <summary>
    ''' Defaults to the local machine. ConnectToRemoteEngineAsync reads this value on each connect.
    ''' </summary>
    Private _RemoteEngineAddress As String = "localhost:" & ToInvariantString(9180)
    Public Property RemoteEngineAddress As String
        Get
            Return _RemoteEngineAddress
        End Get
        Set(value As String)
            If _RemoteEngineAddress Is Nothing OrElse Not _RemoteEngineAddress.Equals(value) Then
                _RemoteEngineAddress = value
                NotifyPropertyChanged("RemoteEngineAddress")
            End If
        End Set
    End Property
#End Region

#Region "Terminate Players"
    ''' <summary>
    ''' Players are taken one at a time under the last key, the one that is then removed, so a
    ''' removed player leaves no gap to fail on. The loop ends only when the collection is empty.
    ''' </summary>
    Public Async Function TerminatePlayersAsync() As Task

        'terminate the smoothstream and shutdown queue
        If _MediaPlayers IsNot Nothing Then
            ' Each collection is torn down inside its own Try. An exception ends only that loop
            ' and is swallowed, so the recorder step and the remote disconnect still run.
            Try
                Dim players As MediaPlayers = _MediaPlayers
                While players.Players.Count <> 0
                    Dim player As MediaPlayerBase = players.Players(players.Players.Keys(players.Players.Count - 1))

                    'if player is local
                    If PlayersType = PlayerTypeEnum.Local AndAlso player.State.HasContent Then
                        ' Only local players that hold content are closed first, with System as
                        ' the source. Remote players skip the close and go straight to
                        ' TerminatePlayerAsync.
                        Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
                    End If

                    ' Awaited one at a time, so each player finishes terminating before the next
                    ' one starts.
                    Await player.TerminatePlayerAsync()
                    player = Nothing

                    ' RemovePlayer also unhooks the engine's handlers, so nothing the terminated
                    ' player raises afterwards is relayed.
                    RemovePlayer(players.Players.Keys(players.Players.Count - 1))
                End While

                players = Nothing
            Catch ex As Exception

            End Try
        End If

        'terminate recorder devices
        If _MediaRecorders IsNot Nothing Then
            Try
                Dim recorders As MediaDevices = _MediaRecorders
                While recorders.Devices.Count <> 0
                    Dim recorder As MediaRecorderAudio = CType(recorders.Devices(recorders.Devices.Keys(recorders.Devices.Count - 1)), MediaRecorderAudio)
                    ' A recorder holding a MediaItem has its recording abandoned, with User as the
                    ' source, before it is terminated.
                    If recorder.MediaItem IsNot Nothing Then
                        recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                    End If
                    recorder.TerminateRecorder()
                    recorder = Nothing

                    ' RemoveRecorder unhooks both recorder handlers before the entry goes.
                    RemoveRecorder(recorders.Devices.Keys(recorders.Devices.Count - 1))
                End While

                recorders = Nothing
            Catch ex As Exception

            End Try
        End If

        If _RemoteMediaEngineClient IsNot Nothing Then
            ' Disconnect runs last. The client object stays in RemoteMediaEngineClient, so a later
            ' ConnectToRemoteEngineAsync reuses it.
            _RemoteMediaEngineClient.Disconnect()
        End If
    End Function

#End Region

    ''' <summary>
    ''' Returns the DescriptionAttribute text of an enum member, or the member name when it has
    ''' none. For example, PlayerTypeEnum.RemoteEngine gives "Remote Engine".
    ''' </summary>
    Public Function GetNameFromEnumDescriptionAttribute(enumValue As [Enum]) As String

        Dim type As Type = enumValue.GetType()
        Dim name As String = [Enum].GetName(type, enumValue)
        ' This name-only attribute is the fallback, so a member without a description returns its
        ' own name.
        Dim description As New System.ComponentModel.DescriptionAttribute(name)

        ' GetMember by name finds the member's field so its attributes can be read. Only the first
        ' DescriptionAttribute is used, and inherited attributes are not searched.
        Dim memInfo() As Reflection.MemberInfo = type.GetMember(name)
        If memInfo IsNot Nothing AndAlso memInfo.Length > 0 Then
            Dim attr() As Object = memInfo(0).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
            If attr IsNot Nothing AndAlso attr.Length > 0 Then
                description = CType(attr(0), System.ComponentModel.DescriptionAttribute)
            End If
        End If

        Return description.Description
    End Function

#Region "Setup Players via the engine settings"
    Public Async Function CreatePlayersAsync(playersType As PlayerTypeEnum, silentMode As Boolean) As Task(Of Boolean)
        Dim created As Boolean
        ' PlayersType is set before the work starts, so it shows the requested kind even when
        ' creation fails.
        Select Case playersType
            Case PlayerTypeEnum.Local
                Me.PlayersType = PlayerTypeEnum.Local
                created = CreateLocalPlayers()
            Case PlayerTypeEnum.RemoteEngine
                Me.PlayersType = PlayerTypeEnum.RemoteEngine
                Dim result As ConnectResultEnum = Await ConnectToRemoteEngineAsync(silentMode)
                Select Case result
                    Case ConnectResultEnum.ok
                        created = True
                        SendMetricsStatistics(GetPropertiesFromPairsArray("reason", "createPlayers"))
                    ' tooManyInstancesOfThisModuleRunning still counts as created, but no
                    ' statistics are sent for it.
                    Case ConnectResultEnum.tooManyInstancesOfThisModuleRunning
                        created = True
                    Case Else
                        created = False
                End Select
            ' Any other value, such as the flags combination 3, creates nothing and leaves
            ' PlayersType unchanged.
            Case Else
                created = False
        End Select

        ' CDbl(True) is -1 in VB, so success is tracked as -1 and failure as 0.
        _MetricsWatcher.TrackEvent("CreatePlayers", Nothing, New Dictionary(Of String, Double) From {{"result", CDbl(created)}})

        Return created
    End Function
#End Region

    ''' <summary>
    ''' The MediaEngine 'singleton' instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        'Licencing bits
        If LicenseManager.CurrentContext.UsageMode = LicenseUsageMode.Designtime Then
            'we're in the designer

            If Not LicenseManager.IsLicensed(GetType(MediaEngine)) Then
                'we're not licenced

                'only allow one evaluation dialog...its ugly to have a 15 of these up at once :-)
                If LicenseManager.CurrentContext IsNot _lastDesignContext Then
                    ' This runs at design time, when the type is unlicensed and the designer
                    ' context differs from the one remembered. The loop ends when a license is
                    ' installed or the user chooses to continue. Choosing abort throws
                    ' LicenseException out of the constructor, so the component is not created.
                    Dim installedlicense As EncryptedLicense = Nothing
                    While installedlicense Is Nothing
                        Dim reg As New RegistryEvaluationMonitor("ME5EvaluationPassword")
                        Dim result As EvaluationDialogResult = New EvaluationDialog(reg, PRODUCT_NAME).ShowDialog()
                        If result = EvaluationDialogResult.abort Then
                            Throw New LicenseException(GetType(MediaEngine), Me, "GaldeLio Component Not Licensed")
                        ElseIf result = EvaluationDialogResult.cont Then
                            'evaluation will continue for this user
                            Exit While
                        ElseIf result = EvaluationDialogResult.licensekey Then
                            'allow the user to input a license key
                            Dim installlicenseform As New EncryptedLicenseInstallForm()
                            ' A returned license ends the loop. If the install form returns
                            ' Nothing, the evaluation dialog is shown again on the next pass.
                            installedlicense = installlicenseform.ShowDialog(New MediaEngineLicenseProvider(), installedlicense, PRODUCT_NAME)

                            'return to the start of the datecheck
                        End If
                    End While

                    ' Reached only when the loop ends without throwing. Remembering the context in
                    ' the shared field stops later constructions in the same designer context from
                    ' prompting again; a new context prompts afresh.
                    _lastDesignContext = LicenseManager.CurrentContext
                End If
            End If
        ElseIf Not _licenseChecked Then
            ' At run time only the first engine constructed in the process checks the license,
            ' because the shared _licenseChecked is set below on both the design-time and run-time
            ' paths.
            If Not LicenseManager.IsLicensed(GetType(MediaEngine)) Then
                ' The message box only warns; construction carries on and the engine is still
                ' created.
                System.Windows.MessageBox.Show("This application was created using an unlicensed version of the GaldeLio Media Engine v5 Component Library" & vbCrLf & vbCrLf & "Please contact support@vendor.example immediately", "Unlicensed Application", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            End If
        End If

        'report that this has been checked at the least
        _licenseChecked = True

    End Sub

    ''' <summary>
    ''' Player orders are included only when settings are loaded. sharedProps is copied into each
    ''' dictionary, so the caller's dictionary is not modified.
    ''' </summary>
    Public Sub SendMetricsStatistics(sharedProps As Dictionary(Of String, String))

        'Metrics - generic statistics following this "io" boot
        With _MediaPlayers

            'we've started up, send out counts of our players (per player type with total too), maybe each player device and whatever else is possible
            Dim playersProps As New Dictionary(Of String, String)(sharedProps) From {{"playersType", PlayersType.ToString}}
            ' Set by indexer, so a smxVersion key already in sharedProps is overwritten.
            ' playersType and the playerOrder keys are added with Add, and Add throws
            ' ArgumentException if sharedProps already holds them.
            playersProps("smxVersion") = SmoothStream5.AudioPlayer.SMXVersion.ToString
            ' playersCount counts every entry in the collection, local or remote.
            Dim playersMetrics As New Dictionary(Of String, Double) From {{"playersCount", .Players.Count}}

            If _Settings IsNot Nothing Then
                ' Reported as Ascending unless FirstPlayer is greater than LastPlayer, under the
                ' key playerOrder.<ItemType>. For example, an order of 1 to 4 is Ascending and 4
                ' to 1 is Descending.
                For Each playerOrder In _Settings.PlayerOrders.MediaTypes.Select(Function(p) New With {.order = If(p.FirstPlayer > p.LastPlayer, "Descending", "Ascending"), .playerType = p.ItemType})
                    playersProps.Add(String.Format("playerOrder.{0}", playerOrder.playerType.ToString), playerOrder.order)
                Next
            End If

            ' Players are grouped by DeviceContentType. Three AudioFile players and one of another
            ' type give two playerTypeCount metrics, 3 and 1.
            Dim playerTypes = .Players.Values.
                GroupBy(Function(p) p.DeviceContentType,
                        Function(p) p,
                        Function(dType, a) New With {dType, .Group = a}).
                Select(Function(a) New With {.playerType = a.dType, .playerCount = a.Group.Count})
            For Each playerType In playerTypes
                playersMetrics.Add(String.Format("playerTypeCount.{0}", playerType.playerType.ToString), playerType.playerCount)
            Next

            ' Only the first player's sound device is reported, and only when it is a
            ' MediaPlayerLocal whose SinglePlayer is a MediaPlayerAudio. With no players,
            ' firstPlayer is Nothing and the TypeOf test is False. A missing SmoothPlayer or
            ' device name gives an empty string.
            Dim firstPlayer As MediaPlayerBase = .Players.Values.FirstOrDefault
            If TypeOf firstPlayer Is MediaPlayerLocal Then
                Dim localPlayer As MediaPlayerLocal = CType(firstPlayer, MediaPlayerLocal)
                If TypeOf localPlayer.SinglePlayer Is MediaPlayerAudio Then
                    Dim audioPlayer As MediaPlayerAudio = CType(localPlayer.SinglePlayer, MediaPlayerAudio)
                    playersProps("firstSoundDeviceName") = If(audioPlayer.SmoothPlayer?.DeviceName, "")
                    audioPlayer = Nothing
                End If
                localPlayer = Nothing
            End If

            _MetricsWatcher.TrackEvent("MediaPlayers.Statistics", playersProps, playersMetrics)
        End With

        'send statistics for the recording devices
        With _MediaRecorders
            'we've started up, send out counts of our recorders (per player type with total too), maybe each player device and whatever else is possible
            Dim recordersProps As New Dictionary(Of String, String)(sharedProps) From {{"recordersType", PlayersType.ToString}}
            ' recordersType carries the engine's PlayersType, the same value the players section
            ' reports.
            Dim recordersMetrics As New Dictionary(Of String, Double) From {{"recordersCount", .Devices.Count}}

            ' Recorders are grouped by DeviceContentType the same way as players, giving one
            ' recorderTypeCount metric per content type present.
            Dim recorderTypes = .Devices.Values.
                GroupBy(Function(p) p.DeviceContentType,
                        Function(p) p,
                        Function(deviceType, a) New With {deviceType, .Group = a}).
                Select(Function(a) New With {.recorderType = a.deviceType, .recorderCount = a.Group.Count})
            For Each recorderType In recorderTypes
                recordersMetrics.Add(String.Format("recorderTypeCount.{0}", recorderType.recorderType.ToString), recorderType.recorderCount)
            Next

            ' With no recorders this still sends recordersCount 0, with no per-type metrics.
            _MetricsWatcher.TrackEvent("MediaRecorders.Statistics", recordersProps, recordersMetrics)
        End With
    End Sub


    ''' <summary>
    ''' Send the metrics statistics around how many items were played, by player type, and their total duration
    ''' </summary>
    ''' <param name="clearCounters">Reset the counters that have been held since the last time this executed</param>
    ''' <param name="sharedProps"></param>
    Public Sub SendMetrics(clearCounters As Boolean, sharedProps As Dictionary(Of String, String))
        ' Per-type metrics are sent with no properties; only the four totals carry sharedProps.
        Dim playedTotalDuration As TimeSpan
        For Each item In _MediaItemsByTypePlayedCount
            _MetricsWatcher.TrackMetric("ItemsPlayedCount." & item.Key.ToString, item.Value, Nothing)
        Next
        ' With clearCounters, Interlocked.Exchange reads and zeroes the overall count in one step,
        ' so a Closing counted at that moment goes into either this report or the next. The total
        ' includes preview and itemless closings.
        _MetricsWatcher.TrackMetric("ItemsPlayedCount", If(clearCounters, Threading.Interlocked.Exchange(_MediaItemsPlayedCount, 0), _MediaItemsPlayedCount), sharedProps)

        For Each timeItem In _MediaItemsByTypePlayedDuration
            _MetricsWatcher.TrackMetric("ItemsPlayedDuration." & timeItem.Key.ToString, timeItem.Value.TotalMilliseconds, Nothing)
            ' The played total is summed from the per-type durations. For example, 10 min for one
            ' type and 2 min for another are reported as 720000 ms.
            playedTotalDuration += timeItem.Value
        Next
        _MetricsWatcher.TrackMetric("ItemsPlayedDuration", playedTotalDuration.TotalMilliseconds, sharedProps)

        Dim recordedTotalDuration As TimeSpan
        For Each item In _MediaItemsByTypeRecordedCount
            _MetricsWatcher.TrackMetric("ItemsRecordedCount." & item.Key.ToString, item.Value, Nothing)
        Next
        ' Same read-and-zero step for recordings as for plays above.
        _MetricsWatcher.TrackMetric("ItemsRecordedCount", If(clearCounters, Threading.Interlocked.Exchange(_MediaItemsRecordedCount, 0), _MediaItemsRecordedCount), sharedProps)

        For Each timeItem In _MediaItemsByTypeRecordedDuration
            _MetricsWatcher.TrackMetric("ItemsRecordedDuration." & timeItem.Key.ToString, timeItem.Value.TotalMilliseconds, Nothing)
            ' The recorded total is built the same way, by summing the per-type durations.
            recordedTotalDuration += timeItem.Value
        Next
        _MetricsWatcher.TrackMetric("ItemsRecordedDuration", recordedTotalDuration.TotalMilliseconds, sharedProps)

        ' The per-type dictionaries are cleared only after every metric has been sent. The overall
        ' counts were already zeroed above through Interlocked.Exchange.
        If clearCounters Then
            _MediaItemsByTypePlayedCount.Clear()
            _MediaItemsByTypePlayedDuration.Clear()

            _MediaItemsByTypeRecordedCount.Clear()
            _MediaItemsByTypeRecordedDuration.Clear()
        End If
    End Sub

End Class
