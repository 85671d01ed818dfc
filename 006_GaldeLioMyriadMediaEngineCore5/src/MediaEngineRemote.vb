Imports System.ServiceModel
Imports System.Timers
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Logging.Debug
Imports Prism.Commands
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine
Imports GaldeLio.SmoothStream5

''' <summary>
''' Keeps a WCF duplex session to a remote media engine and mirrors its state in bindable
''' properties. Connect builds the channel, probes it, subscribes to events and sets up a local
''' MediaPlayerRemote for each remote player, then starts a 20-second ping. A channel fault, a
''' failed ping or a failed setup call marks the state Faulted and schedules a one-shot reconnect,
''' for as long as _ShouldBeConnected stays set; Disconnect clears that flag and the address. Engine
''' callbacks arrive reentrantly on WCF threads rather than the UI context. Ping, unsubscribe and
''' play-log retrieval share _SendInProgressLock.
''' </summary>
<CallbackBehavior(AutomaticSessionShutdown:=False, ConcurrencyMode:=ConcurrencyMode.Reentrant, UseSynchronizationContext:=False)>
Public Class MediaEngineRemote
    Implements IMediaEngineServerCallback
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Required to support INotifyPropertyChanged
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The event is raised on the calling thread, and callbacks and timer ticks here run off the UI
    ''' context, so bound handlers can be invoked from worker threads.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Const DEFAULT_ENGINE_PORT As Integer = 9191

#Region "Engine properties"

    Private _RemoteMediaPlayers As MediaPlayers
    ''' <summary>
    ''' A reference to media players on the remote Media Engine
    ''' </summary>
    Public Property RemoteMediaPlayers As MediaPlayers
        Get
            Return _RemoteMediaPlayers
        End Get
        Set(value As MediaPlayers)
            ' Notifies only on a real change, but a null current value always counts as a change,
            ' so assigning Nothing twice notifies twice.
            If _RemoteMediaPlayers Is Nothing OrElse Not _RemoteMediaPlayers.Equals(value) Then
                _RemoteMediaPlayers = value
                NotifyPropertyChanged("RemoteMediaPlayers")
            End If
        End Set
    End Property

#End Region 'Engine properties

    Public Event PlayLogsAvailableEvent(remotePlayLogs As List(Of PlayHistory.PlayLogItem))
    ''' <summary>
    ''' The interval is 20,000 ms. Connect starts the timer; each tick stops it and restarts it only
    ''' after a successful ping round, so ticks never overlap.
    ''' </summary>
    Private WithEvents _PingTimer As Timer = New Timer(20000)

    Private _FallbackMediaListIsRunning As Boolean
    Public Property FallbackMediaListIsRunning As Boolean
        Get
            Return _FallbackMediaListIsRunning
        End Get
        Private Set(value As Boolean)
            If Not _FallbackMediaListIsRunning.Equals(value) Then
                _FallbackMediaListIsRunning = value
                NotifyPropertyChanged("FallbackMediaListIsRunning")
            End If
        End Set
    End Property


    ''' <summary>
    ''' A server callback that pushes the engine's fallback-list state through the private setter so
    ''' that bindings update.
    ''' </summary>
    Public Sub FallbackMediaListRunningChanged(isListRunning As Boolean) Implements IMediaEngineServerCallback.FallbackMediaListRunningChanged
        FallbackMediaListIsRunning = isListRunning
    End Sub

    Public Property StopAndClearFallbackListCommand As DelegateCommand = New DelegateCommand(AddressOf StopAndClearFallbackList)
    Public Sub StopAndClearFallbackList()
        ' Does nothing unless connected, and a failed remote call is swallowed. The running flag
        ' changes only through the engine's callback or the next Connect.
        If ConnectionState = ConnectionStateEnum.Connected Then
            Try
                RemoteEngineChannel.StopAndClearFallbackList()
            Catch
            End Try
        End If
    End Sub

    Private _MediaEngineSettings As MediaEngineSettings
    Public Property MediaEngineSettings As MediaEngineSettings
        Get
            Return _MediaEngineSettings
        End Get
        Private Set(value As MediaEngineSettings)
            If _MediaEngineSettings Is Nothing OrElse Not _MediaEngineSettings.Equals(value) Then
                _MediaEngineSettings = value
                NotifyPropertyChanged("MediaEngineSettings")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns False when there is no channel, when the call throws or when the engine returns
    ''' Nothing; on True the settings are stored and notified. Each connect attempt calls this and
    ''' ignores the result.
    ''' </summary>
    Public Function GetRemoteMediaEngineSettings() As Boolean
        If _RemoteEngineChannel Is Nothing Then Return False

        Try
            Dim s As MediaEngineSettings = _RemoteEngineChannel.GetMediaEngineSettings

            If s Is Nothing Then
                Return False
            Else
                MediaEngineSettings = s
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private _RemoteEngineChannelFactory As DuplexChannelFactory(Of IMediaEngineServer)
    Private _RemoteEngineChannel As IMediaEngineServer
    ''' <summary>
    ''' Serialises outgoing calls from the ping timer, the unsubscribe and the play-log fetch so
    ''' that they never run at the same time on the one channel.
    ''' </summary>
    Private _SendInProgressLock As Object = New Object

    ''' <summary>
    ''' Because this is WithEvents, assigning a new object detaches the Closed/Faulted handlers from
    ''' the old one and attaches them to the new one; assigning Nothing only detaches.
    ''' </summary>
    Private WithEvents _RemoteEngineIComm As ICommunicationObject
    Public ReadOnly Property RemoteEngineChannel As IMediaEngineServer
        Get
            Return _RemoteEngineChannel
        End Get
    End Property

    ''' <summary>
    ''' Encompasses a critical question - Is this computer connected 
    ''' </summary>
    Private _ConnectionState As ConnectionStateEnum
    ''' <summary>
    ''' Retrying is set after each failed attempt in the connect loop. Faulted follows a broken
    ''' channel, a failed ping or a cancelled connect. Closed is set by Disconnect and by the
    ''' channel's Closed event.
    ''' </summary>
    Public Enum ConnectionStateEnum
        Closed
        Connecting
        Retrying 'attempting to reconnect
        Connected
        Faulted
    End Enum

    Public Property ConnectionState As ConnectionStateEnum
        Get
            Return _ConnectionState
        End Get
        Set(value As ConnectionStateEnum)
            If Not _ConnectionState.Equals(value) Then
                _ConnectionState = value
                NotifyPropertyChanged("ConnectionState")
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Set to true if the user wants to abandon the connection process
    ''' </summary>
    Private _CancelConnect As Boolean
    ''' <summary>
    ''' The connect loop checks this between attempts. Setting it True from another thread ends a
    ''' blocking Connect, which then returns Cancelled and leaves the state Faulted.
    ''' </summary>
    Public Property CancelConnect As Boolean
        Get
            Return _CancelConnect
        End Get
        Set(value As Boolean)
            If Not _CancelConnect.Equals(value) Then
                _CancelConnect = value
                NotifyPropertyChanged("CancelConnect")
            End If
        End Set
    End Property

    Public Event ConnectedEvent(sender As MediaEngineRemote, e As EventArgs)
    Public Event DisconnectedEvent(sender As MediaEngineRemote, e As EventArgs)
    Public Event FaultedEvent(sender As MediaEngineRemote, e As EventArgs)

    Private _EngineUri As Uri
    Public Property EngineUri As Uri
        Get
            Return _EngineUri
        End Get
        Private Set(value As Uri)
            If _EngineUri Is Nothing OrElse Not _EngineUri.Equals(value) Then
                _EngineUri = value
                NotifyPropertyChanged("EngineUri")
            End If
        End Set
    End Property

    Private _ConnectionReference As String
    Public Property ConnectionReference As String
        Get
            Return _ConnectionReference
        End Get
        Set(value As String)
            If _ConnectionReference Is Nothing OrElse Not _ConnectionReference.Equals(value) Then
                _ConnectionReference = value
                NotifyPropertyChanged("ConnectionReference")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True from Connect until Disconnect. It gates every automatic reconnect, and clearing it ends
    ''' the retry loop.
    ''' </summary>
    Private _ShouldBeConnected As Boolean = False
    Private _SilentMode As Boolean
    ''' <summary>
    ''' Created on the first Connect. It serialises Connect calls, including those started by the
    ''' reconnect timer.
    ''' </summary>
    Private _ConnectSyncLockObject As Object

    ''' <summary>
    ''' Establishes a WCF connection with the remote Media Engine Service
    ''' </summary>
    ''' <param name="engineBaseAddress">the Hostname/IPAddress of the engine,with optional port suffix e.g. as localhost:9191</param>
    ''' <remarks>Does not return until connection has completed or an error occurs</remarks>
    Public Overloads Function Connect(engineBaseAddress As String, silentMode As Boolean) As IMediaEngineServer.ReturnCodeEnum
        EnterMethod2(DebugMode.Normal, $"engineBaseAddress: '{engineBaseAddress}'")


        ' An empty or whitespace address returns InvalidParameter and changes no state.
        If String.IsNullOrWhiteSpace(engineBaseAddress) Then
            ExitMethod2(DebugMode.Normal, "invalid parameter")
            Return IMediaEngineServer.ReturnCodeEnum.InvalidParameter
        End If

        CancelConnect = False
        _SilentMode = silentMode

        Dim s As String = ""
        Try
            ' For example "localhost:9191" becomes a net.tcp URI with that host and port plus the
            ' fixed service path. A malformed host makes the Uri constructor throw, which leaves
            ' the state Faulted.
            s = $"net.tcp://{engineBaseAddress}/MyriadMediaEngine5/"
            EngineUri = New Uri(s)
        Catch ex As Exception
            ConnectionState = ConnectionStateEnum.Faulted
            ReportError($"creating the base address for the Media Engine to connect to ('{s}')", ex, _SilentMode)
            ExitMethod2(DebugMode.Normal, "failed to create address")
            Return IMediaEngineServer.ReturnCodeEnum.InvalidParameter
        End Try

        ' The rest of the work, including the blocking retry loop, runs in the parameterless
        ' overload, which uses the stored EngineUri.
        Dim result As IMediaEngineServer.ReturnCodeEnum = Connect()
        ExitMethod2(DebugMode.Normal, "result:" & result.ToString)

        Return result

    End Function

    Public Overloads Function Connect() As IMediaEngineServer.ReturnCodeEnum
        EnterMethod2(DebugMode.Normal, $"engineBaseAddress: '{If(_EngineUri Is Nothing, "nothing", _EngineUri.AbsoluteUri)}'")
        ' This only logs; the call goes on, and the check inside the lock is what returns
        ' Cancelled.
        If EngineUri Is Nothing Then ExitMethod2(DebugMode.Normal, "No Engine address specified")

        ' Marks the session as wanted. Disconnect clears this flag, which ends the retry loop
        ' below and suppresses automatic reconnects.
        _ShouldBeConnected = True
        If _ConnectSyncLockObject Is Nothing Then _ConnectSyncLockObject = New Object
        SyncLock _ConnectSyncLockObject
            ' A caller that waited on the lock while another Connect succeeded returns Ok here
            ' without connecting again.
            If ConnectionState = ConnectionStateEnum.Connected Then
                ExitMethod2(DebugMode.Normal, "Already connected")
                Return IMediaEngineServer.ReturnCodeEnum.Ok
            End If
            ' Reached when Disconnect has cleared the address, for example when a reconnect timer
            ' fires after Disconnect.
            If EngineUri Is Nothing Then
                ExitMethod2(DebugMode.Normal, "no longer anything to connect to")
                Return IMediaEngineServer.ReturnCodeEnum.Cancelled
            End If


            ' Any cancel requested before the lock was taken is discarded here.
            Me.CancelConnect = False

            ConnectionState = ConnectionStateEnum.Connecting
            Dim remoteEngineAddress As New EndpointAddress(EngineUri)
            ' Retries every 100 ms with no attempt limit until an attempt succeeds, CancelConnect
            ' is set or _ShouldBeConnected is cleared.
            While Not (_CancelConnect Or Not _ShouldBeConnected)

                Try

                    ' Uses unsecured TCP with reliable session enabled; both timeouts come from
                    ' application settings.
                    Dim binding As NetTcpBinding = New NetTcpBinding(SecurityMode.None, True)

                    binding.CloseTimeout = My.Settings.RemoteEngineCloseTimeout
                    binding.OpenTimeout = My.Settings.RemoteEngineOpenTimeout
                    ' The old object is detached from the WithEvents field before Abort, so its
                    ' Closed event does not reach _RemoteEngineIComm_Closed and report a
                    ' disconnect in the middle of retrying.
                    Dim oldComm As ICommunicationObject = _RemoteEngineIComm
                    _RemoteEngineIComm = Nothing
                    If oldComm IsNot Nothing Then oldComm.Abort()
                    If _RemoteEngineChannelFactory IsNot Nothing Then _RemoteEngineChannelFactory.Abort()
                    ' Me is passed as the callback instance, so the engine's callbacks land on
                    ' this object's IMediaEngineServerCallback methods.
                    _RemoteEngineChannelFactory = New DuplexChannelFactory(Of IMediaEngineServer)(Me, binding, remoteEngineAddress)
                    _RemoteEngineChannel = _RemoteEngineChannelFactory.CreateChannel
                    ' Attaches the Closed and Faulted handlers to the new channel.
                    _RemoteEngineIComm = _RemoteEngineChannel

                    Dim connected As Boolean = False
                    With _RemoteEngineChannel
                        Try
                            Append("Connected: Retrieving Profilename", DebugMode.Normal)
                            ' The first call on the channel opens it, and its result is unused, so
                            ' it serves as a reachability probe; a throw here tears the attempt
                            ' down.
                            _RemoteEngineChannel.GetProfileName()

                            GetRemoteMediaEngineSettings()

                            Dim smse As String = $"Myriad ({My.Computer.Name})"
                            ' An unset or empty reference defaults to the same machine-based label
                            ' that is sent as the first argument.
                            If ConnectionReference = "" Then ConnectionReference = smse
                            Append("Connected: Subscribing to Engine Service events")
                            ' The attempt counts as connected only once the subscription succeeds,
                            ' because from then on the engine can push callbacks.
                            .SubscribeToEngineEvents(smse, ConnectionReference)
                            connected = True
                        Catch ex As Exception
                            Try
                                ' Teardown errors are swallowed so that the loop can try again.
                                If _RemoteEngineIComm IsNot Nothing Then _RemoteEngineIComm.Abort()
                                If _RemoteEngineIComm IsNot Nothing Then _RemoteEngineIComm.Close() : _RemoteEngineIComm = Nothing
                                _RemoteEngineChannel = Nothing
                                If _RemoteEngineChannelFactory IsNot Nothing Then _RemoteEngineChannelFactory.Close() : _RemoteEngineChannelFactory = Nothing

                            Catch ex1 As Exception

                            End Try
                        End Try

                    End With

                    If connected Then Exit While
                    ConnectionState = ConnectionStateEnum.Retrying
                    Threading.Thread.Sleep(100)
                Catch ex As Exception
                    ConnectionState = ConnectionStateEnum.Retrying
                    Threading.Thread.Sleep(100)
                End Try
            End While


            ' A cleared _ShouldBeConnected is checked before a cancel. After Disconnect the call
            ' returns Cancelled and keeps the state Disconnect set; a cancel instead sets Faulted.
            If Not _ShouldBeConnected Then
                ExitMethod2(DebugMode.Normal, "ShouldBeConnected=false")
                Return IMediaEngineServer.ReturnCodeEnum.Cancelled
            End If

            If _CancelConnect Then
                ConnectionState = ConnectionStateEnum.Faulted
                ExitMethod2(DebugMode.Normal, "Cancelled")
                Return IMediaEngineServer.ReturnCodeEnum.Cancelled
            End If


            ' Pinging begins as soon as the session exists, before the players and the fallback
            ' state are loaded.
            _PingTimer.Start()

            With _RemoteEngineChannel

                '*** Media Players on the remote controller are just dumb
                '*** players. They chat with the remote controller but
                '*** don't initiate any contact

                If RemoteMediaPlayers Is Nothing Then RemoteMediaPlayers = New MediaPlayers


                'Fetch the list of remote media player(s)
                Dim mediaPlayerSummaries As List(Of MediaPlayerSummaryState)
                Try
                    ' If this throws, the method marks the state Faulted, schedules a reconnect
                    ' and still returns Ok. Reconnect(False) only starts the timer, and the
                    ' Connect it triggers waits for this lock.
                    mediaPlayerSummaries = .GetPlayersState
                Catch ex2 As Exception
                    ReportError("calling the remote media engine to check the state of teh Fallback List", ex2)
                    ConnectionState = ConnectionStateEnum.Faulted
                    RaiseEvent FaultedEvent(Me, Nothing)
                    If Me._ShouldBeConnected Then
                        Append("Calling reconnect", DebugMode.Normal)
                        Reconnect(False)
                    End If
                    ExitMethod2(DebugMode.Normal, "Exception")
                    Return IMediaEngineServer.ReturnCodeEnum.Ok

                End Try

                'Add any remote players that are not present in the list
                Dim n As Integer = mediaPlayerSummaries.Count
                ' Remote players are numbered from 1 by list position. With three summaries,
                ' references 1, 2 and 3 map to indexes 0, 1 and 2, and a local player already
                ' holding reference 2 is reused. Local players with higher references are left as
                ' they are.
                For i As Integer = 1 To n
                    Dim mps As MediaPlayerSummaryState = mediaPlayerSummaries(i - 1)
                    Dim mp As MediaPlayerRemote = _RemoteMediaPlayers.Players.Values.Where(Function(p) p.Reference = i).Select(Function(p) p).FirstOrDefault
                    Dim addPlayer As Boolean = False
                    If mp Is Nothing Then 'Don't have a 'local' player cell for this remote player, so add one
                        mp = New MediaPlayerRemote
                        addPlayer = True
                    End If
                    mp.SetFromSummaryState(mps)

                    With mps
                        If addPlayer Then _RemoteMediaPlayers.AddPlayer(i, mp)
                        ' Every player, new or reused, is re-initialised from its summary and
                        ' connected to the same engine URI with the stored silent mode.
                        mp.InitialisePlayer(i, .Settings, .DeviceContentType, .DefaultVolume, Nothing)
                        mp.SetCurrentVolume(.CurrentVolume)
                        mp.Connect(i, _EngineUri, _SilentMode)
                    End With

                Next

                Try
                    ' A failure here is handled the same way as a failure of the players query
                    ' above.
                    Me.FallbackMediaListIsRunning = .GetFallbackListRunningState
                Catch ex2 As Exception
                    ReportError("calling the remote media engine to check the state of teh Fallback List", ex2)
                    ConnectionState = ConnectionStateEnum.Faulted
                    RaiseEvent FaultedEvent(Me, Nothing)
                    If Me._ShouldBeConnected Then
                        Append("Calling reconnect", DebugMode.Normal)
                        Reconnect(False)
                    End If
                    ExitMethod2(DebugMode.Normal, "Exception")
                    Return IMediaEngineServer.ReturnCodeEnum.Ok
                End Try

            End With

            ' Connected and ConnectedEvent come only after the players and the fallback state are
            ' loaded. The event is raised while the connect lock is still held.
            ConnectionState = ConnectionStateEnum.Connected
            RaiseEvent ConnectedEvent(Me, Nothing)

        End SyncLock

        ExitMethod2(DebugMode.Normal, "")
        Return IMediaEngineServer.ReturnCodeEnum.Ok
    End Function

    ''' <summary>
    ''' A 50 ms one-shot timer (Reconnect sets AutoReset to False). It runs Connect on a timer
    ''' thread instead of the thread that saw the fault, which may be a WCF callback or the ping
    ''' thread holding _SendInProgressLock.
    ''' </summary>
    Private WithEvents _ReconnectTimer As System.Timers.Timer = New System.Timers.Timer(50)

    Private Sub _ReconnectTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _ReconnectTimer.Elapsed
        _ReconnectTimer.Stop()
        ' Connects to the stored EngineUri and ignores the result; this timer thread stays blocked
        ' for the whole retry loop.
        Connect()
    End Sub

    ''' <summary>
    ''' Disconnects every local player first, then either connects on the calling thread or
    ''' schedules the timer. The scheduled path returns Ok at once, whatever the later outcome, and
    ''' a missing address returns InvalidParameter.
    ''' </summary>
    Private Overloads Function Reconnect(immediateReconnect As Boolean) As IMediaEngineServer.ReturnCodeEnum

        EnterMethod2(DebugMode.Normal, $"ImmediateReconnect {immediateReconnect}")
        If EngineUri Is Nothing Then ExitMethod2(DebugMode.Normal, "No engine URI") : Return IMediaEngineServer.ReturnCodeEnum.InvalidParameter

        If _RemoteMediaPlayers IsNot Nothing Then
            For Each p As MediaPlayerRemote In _RemoteMediaPlayers.Players.Values
                p.Disconnect()
            Next
        End If

        If immediateReconnect Then
            Dim result As IMediaEngineServer.ReturnCodeEnum = Connect()
            Append("Connect result:" & result.ToString)
            Return result
        Else
            _ReconnectTimer.AutoReset = False
            _ReconnectTimer.Start()
            ExitMethod2(DebugMode.Normal, "Reconnect timer started")
            Return IMediaEngineServer.ReturnCodeEnum.Ok
        End If

    End Function

    Public Sub Disconnect()
        EnterMethod2(DebugMode.Normal, "")
        ' Clearing this first stops the fault handler, a failed ping and the retry loop from
        ' reconnecting while the channel is torn down.
        _ShouldBeConnected = False

        ' Clearing the address also makes any pending timer-driven Connect return Cancelled.
        EngineUri = Nothing

        _PingTimer.Stop()

        ConnectionState = ConnectionStateEnum.Closed

        If _RemoteMediaPlayers IsNot Nothing Then
            Append("Disconnecting remote players")
            For Each p As MediaPlayerRemote In _RemoteMediaPlayers.Players.Values
                p.Disconnect()
            Next
        End If

        If _RemoteEngineChannel IsNot Nothing Then

            If _RemoteEngineIComm.State = CommunicationState.Opened Then

                'Unsubscribe from events, otherwise if we need Reconnect, then we won't get additional events from the 
                'remote event
                Append("Unsubscribing from Server Events")
                Try
                    'This call can fail with a NullReferenceException
                    'Therefore we want to ensure that we have exclusive control of the sending mechanism
                    Append("Unsubscribing from Engine Events")
                    ' The lock keeps the unsubscribe from running during a ping or a play-log
                    ' fetch on the same channel, and the channel state is checked again after the
                    ' wait.
                    SyncLock _SendInProgressLock

                        If _RemoteEngineChannel Is Nothing Then ExitMethod2(DebugMode.Normal, "Lost connection toremote engine while waiting for lock")

                        If _RemoteEngineIComm.State = CommunicationState.Opened Then
                            _RemoteEngineChannel.UnSubscribeFromEngineEvents()
                        End If
                    End SyncLock
                Catch ex As Exception
                    ReportError("failed to unsubscribe from engine events", ex)
                    'Ignore
                End Try

            End If

            _RemoteEngineChannel = Nothing
        End If

        Try

            ' WCF's Close throws on a faulted object, so a faulted channel is aborted instead.
            ' Closing or aborting while the channel is still hooked runs
            ' _RemoteEngineIComm_Closed, which sets the state Closed and raises DisconnectedEvent.
            If _RemoteEngineIComm IsNot Nothing AndAlso _RemoteEngineIComm.State = CommunicationState.Faulted Then
                _RemoteEngineIComm.Abort()
            End If
            If _RemoteEngineIComm IsNot Nothing Then
                If _RemoteEngineIComm.State <> CommunicationState.Closed Then _RemoteEngineIComm.Close()
                _RemoteEngineIComm = Nothing
            End If
        Catch ex As Exception
            _RemoteEngineIComm = Nothing
        End Try

        If _RemoteEngineChannelFactory IsNot Nothing Then

            ' The factory is closed only from the Created, Opening or Opened states; in any other
            ' state the reference is kept.
            If _RemoteEngineChannelFactory.State = CommunicationState.Created OrElse
         _RemoteEngineChannelFactory.State = CommunicationState.Opening OrElse
         _RemoteEngineChannelFactory.State = CommunicationState.Opened _
         Then
                Append("Closing Server Channel Factory")
                Try
                    _RemoteEngineChannelFactory.Close()
                Catch ex As Exception
                    ReportError("closing the server channel factory", ex)
                    'This can fail with a timeout, but that might be ok
                End Try
                _RemoteEngineChannelFactory = Nothing

            End If

        End If

        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Fires for any close of the hooked channel, including the close made by Disconnect. Channels
    ''' replaced in the retry loop are detached first and never reach this handler.
    ''' </summary>
    Private Sub _RemoteEngineIComm_Closed(sender As Object, e As EventArgs) Handles _RemoteEngineIComm.Closed
        Append("Remote Engine Closed")
        ConnectionState = ConnectionStateEnum.Closed
        RaiseEvent DisconnectedEvent(Me, e)
    End Sub

    ''' <summary>
    ''' Runs on a WCF thread. It stops pinging and, while the session is still wanted, schedules a
    ''' reconnect instead of reconnecting inline.
    ''' </summary>
    Private Sub _RemoteEngineIComm_Faulted(sender As Object, e As EventArgs) Handles _RemoteEngineIComm.Faulted
        EnterMethod2(DebugMode.Normal, "Remote Engine connection faulted")
        _PingTimer.Stop()
        ConnectionState = ConnectionStateEnum.Faulted
        RaiseEvent FaultedEvent(Me, e)

        If Me._ShouldBeConnected Then
            Append("Calling reconnect", DebugMode.Normal)
            Reconnect(False)
        End If
        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Stopping first means only one ping round runs at a time; the timer is restarted only if
    ''' every ping in the round succeeds.
    ''' </summary>
    Private Sub _PingTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _PingTimer.Elapsed
        _PingTimer.Stop()
        If _RemoteEngineChannel IsNot Nothing Then
            SyncLock _SendInProgressLock
                Try
                    'Ping the managing server
                    _RemoteEngineChannel.Ping()

                    'Ping the send media players
                    For Each mp As MediaPlayerRemote In _RemoteMediaPlayers.Players.Values.ToList
                        ' The players are copied into a list before each is pinged, so slow player
                        ' pings don't hold an enumerator open on the shared collection.
                        mp.Ping()
                    Next
                    _PingTimer.Start()
                Catch ex As Exception
                    ReportError("pinging RemoteEngineServer", ex)
                    ' After a failure the timer stays stopped until a later Connect starts it
                    ' again.
                    ConnectionState = ConnectionStateEnum.Faulted
                    RaiseEvent FaultedEvent(Me, Nothing)
                    If Me._ShouldBeConnected Then
                        ReportError("Calling Reconnect(false)", ex, False)
                        Reconnect(False)
                    Else
                        ReportError("ShouldBeConnected=false, so exit", ex, False)
                    End If

                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Fired when Server Settings are changed on our target
    ''' </summary>
    Public Event ServerSettingsChangedEvent(sender As MediaEngineRemote, settings As MediaEngineSettings)

    ''' <summary>
    ''' Only forwards the pushed settings; the MediaEngineSettings property is not updated here, and
    ''' GetRemoteMediaEngineSettings is what refreshes it.
    ''' </summary>
    Public Sub SettingsChanged(settings As MediaEngineSettings) Implements IMediaEngineServerCallback.SettingsChanged
        RaiseEvent ServerSettingsChangedEvent(Me, settings)
    End Sub

    Public Event ServerTerminatingEvent(sender As MediaEngineRemote)

    Public Sub ServerTerminating() Implements IMediaEngineServerCallback.ServerTerminating
        RaiseEvent ServerTerminatingEvent(Me)
    End Sub

    ''' <summary>
    ''' Fired when play logs are added to the remote media engine
    ''' </summary>
    Public Sub PlayLogsAvailable(logCount As Integer) Implements IMediaEngineServerCallback.PlayLogsAvailable
        'Retrieve all available play logs and announce them,
        'i.e. this does not just retrieve 1 logs set, and additional sets may become available
        'later
        RetrievePlayLogsAsync()

    End Sub

    ''' <summary>
    ''' PlayLogsAvailable calls this and ignores logCount. As an Async Sub, its caller gets no
    ''' result and nothing waits for it; all errors, including those thrown by event handlers, are
    ''' swallowed. The fetch runs on a pool thread under _SendInProgressLock.
    ''' </summary>
    Public Async Sub RetrievePlayLogsAsync()
        Try
            Await Task.Run(Sub()
                               SyncLock _SendInProgressLock
                                   ' This Return leaves only the lambda, so a session without a
                                   ' channel fetches nothing.
                                   If _RemoteEngineChannel Is Nothing Then Return

                                   Dim playLogs = _RemoteEngineChannel.GetPlayLogs(True) 'delegates retrieval
                                   'and raises an event to announce the logs

                                   If playLogs.Count > 0 Then
                                       ' Raised only for a non-empty list, on the pool thread and
                                       ' while the lock is held, so handlers must not wait on
                                       ' another thread that needs that lock.
                                       RaiseEvent PlayLogsAvailableEvent(playLogs)
                                   End If
                               End SyncLock
                           End Sub)

        Catch
        End Try
    End Sub

#Region "Scripting"


#End Region 'Scripting

#Region "Layouts"


#End Region 'Layouts

#Region "Template Preview Methods"


#End Region 'Template Preview Methods

#Region "Asset preview methods"


#End Region 'Asset preview methods

End Class
