Imports System.ServiceModel

Imports GaldeLio.SmoothStream5.AudioPlayer
Imports GaldeLio.SmoothStream5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine

''' <summary>
''' Stands in for a media player hosted by a remote engine. It forwards playback, seek, fade and
''' volume commands over a WCF duplex net.tcp channel and rebuilds local player state from the
''' callbacks the engine sends back. Connect builds the channel factory and retries the event
''' subscription every 100 ms until it succeeds or is stopped; Disconnect unsubscribes and tears the
''' channel down. Commands share _SendInProgressLock and must pass CheckChannelState, which rejects
''' everything until InitialisePlayer has set _Initialised and schedules a reconnect through a
''' one-shot timer when the channel is faulted. Between engine position updates, a 50 ms timer
''' interpolates played and remaining time, and callbacks run reentrantly without a synchronization
''' context.
''' </summary>
<CallbackBehavior(AutomaticSessionShutdown:=False, ConcurrencyMode:=ConcurrencyMode.Reentrant, UseSynchronizationContext:=False, IncludeExceptionDetailInFaults:=True)>
Public Class MediaPlayerRemote
    Inherits MediaPlayerBase
    Implements IMediaEngineServerPlayerCallback

    ''' <summary>
    ''' Rebuilt on each connect attempt with this object passed as the callback instance, so the
    ''' engine's calls arrive on the Implements methods below; Disconnect closes it and sets it to
    ''' Nothing.
    ''' </summary>
    Private _RemotePlayerChannelFactory As DuplexChannelFactory(Of IMediaEngineServerPlayer)
    ''' <summary>
    ''' Proxy for the remote player. It is Nothing whenever no subscription is in place, and
    ''' CheckChannelState treats that as not connected.
    ''' </summary>
    Private _RemotePlayerChannel As IMediaEngineServerPlayer
    ''' <summary>
    ''' Held around each command sent to the remote player and around unsubscribing, so only one
    ''' request goes over the channel at a time. The callback methods do not take it themselves,
    ''' though Action can reach it through the PreviewMode setter.
    ''' </summary>
    Private ReadOnly _SendInProgressLock As New Object

    ''' <summary>
    ''' Same object as _RemotePlayerChannel, viewed as ICommunicationObject. Because it is declared
    ''' WithEvents, each assignment unhooks the Closed and Faulted handlers from the old channel and
    ''' hooks them to the new one.
    ''' </summary>
    Private WithEvents _RemotePlayerIComm As ICommunicationObject

    Private _ConnectionState As MediaEngineRemote.ConnectionStateEnum
    ''' <summary>
    ''' Connect moves this through Connecting and Retrying to Connected. A failed call or a cancel
    ''' sets Faulted, and Disconnect or a channel close sets Closed. Change notification fires only
    ''' when the value actually differs.
    ''' </summary>
    Public Property ConnectionState As MediaEngineRemote.ConnectionStateEnum
        Get
            Return _ConnectionState
        End Get
        Set(value As MediaEngineRemote.ConnectionStateEnum)
            If Not _ConnectionState.Equals(value) Then
                _ConnectionState = value
                NotifyPropertyChanged("ConnectionState")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When set, indicates that the current connect attempt should be abandoned
    ''' </summary>
    Private _CancelConnect As Boolean
    ''' <summary>
    ''' Connect clears it on entry and checks it on each pass of its retry loop; setting it to True
    ''' during that loop ends the attempt as Faulted with Cancelled returned.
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


    ''' <summary>
    ''' Raised by Connect after a successful subscription, while the connect lock is still held.
    ''' </summary>
    Public Event ConnectedEvent(sender As MediaPlayerRemote, e As EventArgs)
    Public Event DisconnectedEvent(sender As MediaPlayerRemote, e As EventArgs)
    ''' <summary>
    ''' Raised by the channel's Faulted handler and by each command whose remote call throws, before
    ''' any reconnect is scheduled.
    ''' </summary>
    Public Event FaultedEvent(sender As MediaPlayerRemote, e As EventArgs)

    Private _EnginePlayerUri As Uri
    ''' <summary>
    ''' Address of this particular player, built by Connect from the engine base address plus the
    ''' player reference. Disconnect sets it to Nothing, which makes a later timer-driven Connect
    ''' return Cancelled. The setter notifies whenever the current value is Nothing, even if Nothing
    ''' is assigned again.
    ''' </summary>
    Public Property EnginePlayerUri As Uri
        Get
            Return _EnginePlayerUri
        End Get
        Set(value As Uri)
            If _EnginePlayerUri Is Nothing OrElse Not _EnginePlayerUri.Equals(value) Then
                _EnginePlayerUri = value
                NotifyPropertyChanged("EnginePlayerUri")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates the state object up front, so callbacks and the interpolation timer find a non-null
    ''' _State.
    ''' </summary>
    Public Sub New()
        State = New MediaPlayerState
    End Sub

#Region "Connection management"

    ''' <summary>
    ''' Intent flag: Connect sets it and Disconnect clears it. The retry loop stops once it is
    ''' False, and the fault paths schedule a reconnect only while it is True.
    ''' </summary>
    Private _ShouldBeConnected As Boolean = False
    Private _SilentMode As Boolean

    ''' <summary>
    '''     Use a lock because Connect can be called in the base constructor before sub-class constructors are run
    ''' </summary>
    Private _ConnectSyncLockObject As Object

    ''' <summary>
    ''' Validates and records the player address, then hands off to the parameterless Connect. A
    ''' reference of 0 or less, or no base address, returns InvalidParameter without touching the
    ''' connection.
    ''' </summary>
    Friend Function Connect(playerReference As Integer, engineBaseUri As Uri, silentMode As Boolean) As IMediaEngineServer.ReturnCodeEnum
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("playerReference:{0}, engineBaseAddress: '{1}'",
                                                       _Reference, If(engineBaseUri Is Nothing, "nothing", engineBaseUri.AbsoluteUri)))

        If playerReference <= 0 Or engineBaseUri Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "invalid parameter")
            Return IMediaEngineServer.ReturnCodeEnum.InvalidParameter
        End If

        ' Drops any cancel left over from an earlier attempt before this one starts.
        CancelConnect = False

        _SilentMode = silentMode

        Reference = playerReference
        ' The reference is resolved as a relative path with a trailing slash, so a base path
        ' ending in /engine/ and reference 5 give /engine/5/. A base without the trailing slash
        ' would have its last segment replaced instead.
        EnginePlayerUri = New Uri(engineBaseUri, $"{playerReference.ToString}/")
        Dim result = Connect()
        ___BRDebug.ExitMethod2(DebugMode.Normal, $"result:{result.ToString}")
        Return result
    End Function

    ''' <summary>
    ''' Blocks the calling thread until the subscription succeeds, is cancelled, or Disconnect
    ''' clears _ShouldBeConnected. It retries every 100 ms with no attempt limit. A call made while
    ''' already Connected returns Ok at once. This is also the method the reconnect timer runs.
    ''' </summary>
    Public Function Connect() As IMediaEngineServer.ReturnCodeEnum
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(
            _debugMode,
            String.Format("playerReference:{0}, engineBaseAddress: '{1}'",
                          _Reference, If(_EnginePlayerUri Is Nothing, "nothing", _EnginePlayerUri.AbsoluteUri)))

        If EnginePlayerUri Is Nothing Then Call ___BRDebug.ExitMethod2(DebugMode.Normal, "No Engine address specified")

        _ShouldBeConnected = True

        If _ConnectSyncLockObject Is Nothing Then _ConnectSyncLockObject = New Object
        ' The whole retry loop runs inside this lock. A second Connect, for example from the
        ' reconnect timer, waits until the first finishes and then returns Ok if that one got
        ' connected.
        SyncLock _ConnectSyncLockObject
            If ConnectionState = MediaEngineRemote.ConnectionStateEnum.Connected Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Already connected")
                Return IMediaEngineServer.ReturnCodeEnum.Ok
            End If

            'remote player may have been disposed since this function was called - make sure that doesn't error
            If _EnginePlayerUri Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "no longer anything to connect to")
                Return IMediaEngineServer.ReturnCodeEnum.Cancelled
            End If

            ' A cancel requested while this call was still waiting for the lock is discarded here;
            ' only a cancel set during the loop below stops it.
            CancelConnect = False

            ConnectionState = MediaEngineRemote.ConnectionStateEnum.Connecting
            Dim address = New EndpointAddress(_EnginePlayerUri)

            ' Both flags are read on each pass without a lock, so CancelConnect or Disconnect from
            ' another thread ends the loop at the next check.
            Do Until _CancelConnect Or Not _ShouldBeConnected
                Try
                    ' Unsecured net.tcp binding; the second argument turns on reliable sessions.
                    ' Open and close timeouts come from application settings, so a failed pass can
                    ' take up to the open timeout plus the 100 ms pause.
                    Dim binding = New NetTcpBinding(SecurityMode.None, True) With {
                        .CloseTimeout = My.Settings.RemoteEngineCloseTimeout,
                        .OpenTimeout = My.Settings.RemoteEngineOpenTimeout
                    }

                    ' Aborts the factory from the previous pass or previous connection before a
                    ' fresh one is built, so nothing half-open carries into the next attempt.
                    If _RemotePlayerChannelFactory IsNot Nothing Then _RemotePlayerChannelFactory.Abort()
                    _RemotePlayerChannelFactory = New DuplexChannelFactory(Of IMediaEngineServerPlayer)(Me, binding, address)
                    ' CreateChannel does not open the channel. WCF opens it on the first call,
                    ' which here is the subscribe call, so connection errors surface in the Try
                    ' below.
                    _RemotePlayerChannel = _RemotePlayerChannelFactory.CreateChannel

                    _RemotePlayerIComm = CType(_RemotePlayerChannel, ICommunicationObject)
                    Dim otherChannelIComm As IMediaEngineServerPlayer = _RemotePlayerChannel

                    'the subscription will only work if the local SSEngine has a client proxy available (which it does after invoking this engine)
                    '(if that wasn't the case [ie: another client initiated the remote engine], we would have implemented a callback to provide 
                    'access to the local SSEngine)

                    Dim subscribed = False
                    Try
                        Dim hostName = $"Myriad ({My.Computer.Name})"
                        Dim description = $"Myriad ({My.Computer.Name})"
                        Call ___BRDebug.Append(Of String)($"Connected: Subscribing to player events")
                        Dim options As New IMediaEngineServerPlayer.PlayerSubscriptionOptions
                        ' First real call on the channel. It opens the session and registers this
                        ' client for callbacks, so success here is what counts as connected.
                        otherChannelIComm.SubscribeToPlayerEvents(hostName, description, options)
                        subscribed = True
                    Catch ex As Exception
                        ' On a failed subscribe, everything built in this pass is dismantled and
                        ' set to Nothing, so the next pass starts from scratch. Errors during this
                        ' clean-up are swallowed.
                        Try
                            If _RemotePlayerIComm IsNot Nothing Then _RemotePlayerIComm.Abort()
                            If _RemotePlayerIComm IsNot Nothing Then
                                _RemotePlayerIComm.Close()
                                _RemotePlayerIComm = Nothing
                            End If
                            _RemotePlayerChannel = Nothing
                            If _RemotePlayerChannelFactory IsNot Nothing Then
                                _RemotePlayerChannelFactory.Close()
                                _RemotePlayerChannelFactory = Nothing
                            End If
                        Catch ex2 As Exception
                            'ignore
                        End Try
                    End Try
                    ' Leaving the loop with subscribed True is the only route to Connected below.
                    If subscribed Then Exit Do

                    ' Marks the wait and pauses 100 ms before the next pass. The pause happens
                    ' while still holding the connect lock.
                    ConnectionState = MediaEngineRemote.ConnectionStateEnum.Retrying
                    System.Threading.Thread.Sleep(100)
                    otherChannelIComm = Nothing
                Catch ex As Exception
                    ConnectionState = MediaEngineRemote.ConnectionStateEnum.Retrying
                    System.Threading.Thread.Sleep(100)
                End Try
            Loop

            ' Disconnect ended the loop. The state it set is left alone and Cancelled is returned.
            If Not _ShouldBeConnected Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "ShouldBeConnected=false")
                Return IMediaEngineServer.ReturnCodeEnum.Cancelled
            End If

            ' An explicit cancel leaves the player Faulted rather than Closed.
            If _CancelConnect Then
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Cancelled")
                Return IMediaEngineServer.ReturnCodeEnum.Cancelled
            End If

            ' ConnectedEvent is raised with the connect lock still held. SyncLock is reentrant, so
            ' a handler that calls Connect on the same thread gets straight in and returns Ok from
            ' the Connected check.
            ConnectionState = MediaEngineRemote.ConnectionStateEnum.Connected
            RaiseEvent ConnectedEvent(Me, Nothing)

        End SyncLock

        Call ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        Return IMediaEngineServer.ReturnCodeEnum.OK
    End Function

#End Region

#Region "Reconnect"

    Private WithEvents _ReconnectTimer As New Timers.Timer(50) 'must be operational if the preceding Connect fails and another is required

    ''' <summary>
    ''' Runs on a thread-pool thread. It stops the timer first, then performs a blocking Connect
    ''' whose result is discarded, so the outcome shows only through ConnectionState and the events.
    ''' </summary>
    Private Sub _ReconnectTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _ReconnectTimer.Elapsed
        _ReconnectTimer.Stop()
        Call Connect()
    End Sub

    ''' <summary>
    ''' With True it connects inline and returns Connect's result. With False it arms the one-shot
    ''' timer and returns Ok at once, leaving Connect to run about 50 ms later. With no address it
    ''' returns InvalidParameter in both cases. Every caller in this class passes False.
    ''' </summary>
    Private Function Reconnect(immediateReconnect As Boolean) As IMediaEngineServer.ReturnCodeEnum
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player reference {0},ImmediateReconnect {1}", _Reference, immediateReconnect))

        If _EnginePlayerUri Is Nothing Then
            Call ___BRDebug.ExitMethod2(DebugMode.Normal, "No engine URI")
            Return IMediaEngineServer.ReturnCodeEnum.InvalidParameter
        End If

        If immediateReconnect Then
            Dim result = Connect()
            Call ___BRDebug.ExitMethod2(DebugMode.Normal, $"Connect result:{result.ToString}")
            Return result
        End If

        ' AutoReset False makes each Start fire a single Elapsed, so one reconnect request leads
        ' to one Connect.
        _ReconnectTimer.AutoReset = False
        _ReconnectTimer.Start()
        Call ___BRDebug.ExitMethod2(DebugMode.Normal, "Reconnect timer started")
        Return IMediaEngineServer.ReturnCodeEnum.Ok
    End Function

#End Region

    ''' <summary>
    ''' Clears the intent flag and the address first, so the retry loop, fault handlers and any
    ''' pending timer stop reconnecting. It then unsubscribes, closes the channel and closes the
    ''' factory. It runs without the connect lock, so it can interrupt a Connect that is still
    ''' retrying.
    ''' </summary>
    Public Sub Disconnect()
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))

        _ShouldBeConnected = False
        EnginePlayerUri = Nothing

        ConnectionState = MediaEngineRemote.ConnectionStateEnum.Closed

        ' Unsubscribing is tried only on an Opened channel; a failure is logged and teardown
        ' carries on.
        If _RemotePlayerChannel IsNot Nothing Then
            If _RemotePlayerIComm.State = CommunicationState.Opened Then
                Try
                    Call ___BRDebug.Append(Of String)($"Unsubscribing from Player Events")
                    ' Taken so the unsubscribe cannot interleave with a command in flight. State
                    ' is checked again inside because it may have changed while waiting.
                    SyncLock _SendInProgressLock
                        If _RemotePlayerChannel Is Nothing Then
                            ___BRDebug.ExitMethod2(_debugMode, "Lost connection to remote player while waiting for lock")
                        End If

                        If _RemotePlayerIComm.State = CommunicationState.Opened AndAlso _RemotePlayerChannel IsNot Nothing Then _RemotePlayerChannel.UnSubscribeFromPlayerEvents()
                    End SyncLock
                Catch ex As Exception
                    ___BRDebug.ReportError("failed to unsubscribe from player events", ex, True)
                End Try
            End If
            _RemotePlayerChannel = Nothing
        End If

        Try
            ' A faulted communication object is aborted rather than closed gracefully. Any
            ' exception from closing still ends with the reference cleared.
            If _RemotePlayerIComm IsNot Nothing AndAlso _RemotePlayerIComm.State = ServiceModel.CommunicationState.Faulted Then _RemotePlayerIComm.Abort()
            If _RemotePlayerIComm IsNot Nothing Then
                If _RemotePlayerIComm.State <> ServiceModel.CommunicationState.Closed Then _RemotePlayerIComm.Close()
                _RemotePlayerIComm = Nothing
            End If
        Catch ex As Exception
            _RemotePlayerIComm = Nothing
        End Try

        ' CommunicationState orders Created, Opening, Opened, Closing, Closed and Faulted as 0 to
        ' 5. Only a factory still at 0 to 2 is closed and cleared here; a factory at Closing,
        ' Closed or Faulted is left as it is.
        If _RemotePlayerChannelFactory IsNot Nothing AndAlso _RemotePlayerChannelFactory.State < ServiceModel.CommunicationState.Closing Then
            Try
                Call ___BRDebug.Append(Of String)($"aborting and closing remote player channel factory")
                _RemotePlayerChannelFactory.Close()
            Catch ex As Exception
                ___BRDebug.ReportError("failed to abort/close remote player channel factory", ex, True)
            End Try
            _RemotePlayerChannelFactory = Nothing
        End If

        Call ___BRDebug.ExitMethod2(_debugMode, "")
    End Sub

#Region "_IComm management"

    ''' <summary>
    ''' Only a Connected player is moved to Closed. A close seen while Connecting, Retrying or
    ''' Faulted leaves that state in place, and no reconnect is started here.
    ''' </summary>
    Private Sub _RemotePlayerIComm_Closed(sender As Object, e As EventArgs) Handles _RemotePlayerIComm.Closed
        Call ___BRDebug.Append(Of String)(String.Format("Closed Player Reference {0}", _Reference))
        If ConnectionState = MediaEngineRemote.ConnectionStateEnum.Connected Then ConnectionState = MediaEngineRemote.ConnectionStateEnum.Closed
    End Sub

    ''' <summary>
    ''' Raised by WCF when the channel faults. It sets Faulted and tells listeners, then schedules a
    ''' reconnect rather than running one, so this handler returns straight away.
    ''' </summary>
    Private Sub _RemotePlayerIComm_Faulted(sender As Object, e As EventArgs) Handles _RemotePlayerIComm.Faulted
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Remote Player connection faulted Reference {0}", _Reference))

        'the channel is faulted, re-create and try again
        ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted
        RaiseEvent FaultedEvent(Me, e)
        If _ShouldBeConnected Then
            Call ___BRDebug.Append(Of String)("Calling reconnect")
            Reconnect(False)
        End If
        Call ___BRDebug.ExitMethod2(_debugMode, "")
    End Sub

#End Region

    ''' <summary>
    ''' Gate used by Ping and the commands. It returns False when the player is not initialised or
    ''' has no channel. A Faulted channel, or a Closed one while a connection is still wanted, also
    ''' schedules a reconnect before returning False, so this command fails now and a later one may
    ''' succeed.
    ''' </summary>
    Private Function CheckChannelState() As Boolean
        If Not _Initialised Then Return False

        If _RemotePlayerChannel Is Nothing Then Return False

        If _RemotePlayerIComm.State = ServiceModel.CommunicationState.Faulted Or (
                _RemotePlayerIComm.State = ServiceModel.CommunicationState.Closed AndAlso _ShouldBeConnected) Then
            Reconnect(False)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Liveness check over the channel. An unusable channel gives CommunicationError. A failed call
    ''' gives the result of Reconnect(False), which is Ok while an address is set because the
    ''' reconnect is only scheduled.
    ''' </summary>
    Public Function Ping() As IMediaEngineServer.ReturnCodeEnum
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then Return IMediaEngineServer.ReturnCodeEnum.CommunicationError
            Try
                _RemotePlayerChannel.Ping()
                Return IMediaEngineServer.ReturnCodeEnum.Ok
            Catch ex As Exception
                ___BRDebug.ReportError($"pinging the remote player engine ({_Reference}) ", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    ___BRDebug.ReportError($"Calling Reconnect(false)", ex, False)
                    Return Reconnect(False)
                Else
                    ___BRDebug.ReportError($"ShouldBeConnected=false, so exit", ex, False)
                    Return IMediaEngineServer.ReturnCodeEnum.OK
                End If
            End Try
        End SyncLock


    End Function

    ''' <summary>
    ''' Callback for a change of item on the engine. Clearing the last update time pauses
    ''' interpolation until the next PositionLevelsChanged supplies a fresh baseline.
    ''' </summary>
    Public Sub MediaItemChanged(mediaItem As MediaItem) Implements IMediaEngineServerPlayerCallback.MediaItemChanged
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))

        _LastPositionUpdateRecievedUtc = Nothing

        _State.MediaItem = mediaItem
        Call ___BRDebug.ExitMethod2(_debugMode, "")
    End Sub

    ''' <summary>
    ''' Callback after the engine cues an item. It copies the cued item, segment, play mode, volume,
    ''' list settings, references and preview mode into local state. Item, segment and play mode are
    ''' taken only when the event carries a MediaItem; a Nothing argument is ignored.
    ''' </summary>
    Public Sub ItemCued(ByVal item As MediaPlayerLocal.ItemCuedEventClass) Implements IMediaEngineServerPlayerCallback.ItemCued
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        If item Is Nothing Then
            Call ___BRDebug.ExitMethod2(_debugMode, "No item param")
            Return
        End If

        With item
            If .MediaItem IsNot Nothing Then
                ' The stored item object is replaced only when IsSameMediaId returns False for the
                ' incoming MediaId and LogReference; otherwise the existing object is kept.
                If Not IsSameMediaId(.MediaItem.MediaId, .LogReference) Then
                    _State.MediaItem = .MediaItem
                End If

                _State.MediaSegmentToPlay = .MediaSegmentToPlay
                _State.PlayMode = .PlayMode
            End If

            _LastPositionUpdateRecievedUtc = Nothing

            ' SetCurrentVolume, SetPreviewMode and the _ListHookMode field change only local
            ' values. Going through the CurrentVolume or PreviewMode setters instead would send
            ' the value straight back to the engine.
            Call SetCurrentVolume(.CurrentVolume)

            ListMode = .ListMode
            _ListHookMode = .ListHookMode

            Call SetReferences(.PlayMediaSource, .LogReference, .ExtSchedulerReference, .PositionIndex)

            MediaSegmentType = .MediaSegmentType
            SetPreviewMode(.PreviewMode)
        End With
        Call ___BRDebug.ExitMethod2(_debugMode, "")
    End Sub

    ''' <summary>
    ''' Two-way callback, so the engine receives this return value. Local PreviewAction handlers run
    ''' synchronously, and whatever they leave in Handled is what goes back. A Nothing argument
    ''' returns False.
    ''' </summary>
    Public Function PreviewAction(playerEventArgs As MediaPlayerState.PlayerEventArgs) As Boolean Implements IMediaEngineServerPlayerCallback.PreviewAction
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))

        If playerEventArgs Is Nothing Then
            Call ___BRDebug.ExitMethod2(_debugMode, "No PlayerEventArgs")
            Return False
        End If

        Call ___BRDebug.Append(Of String)("PlayerEventArgs:" & playerEventArgs.ToString)

        TriggerPreviewActionEvent(Me, playerEventArgs)
        Dim result = playerEventArgs.Handled

        Call ___BRDebug.ExitMethod2(_debugMode, "result:" & result.ToString)
        Return result
    End Function

    ''' <summary>
    ''' Callback for each player action. Local state and the interpolation timer are updated first,
    ''' and then TriggerActionEvent forwards the same arguments, so listeners already see the new
    ''' status. A Nothing argument is ignored.
    ''' </summary>
    Public Sub Action(ByVal playerEventArgs As MediaPlayerState.PlayerEventArgs) Implements IMediaEngineServerPlayerCallback.Action
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))

        If playerEventArgs Is Nothing Then
            Call ___BRDebug.ExitMethod2(_debugMode, "No PlayerEventArgs")
            Return
        End If

        Call ___BRDebug.Append(Of String)("PlayerEventArgs:" & playerEventArgs.ToString)

        With playerEventArgs
            Select Case .Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                    ' Closed resets the status, fade, list, caption and reference fields, and
                    ' clears the interpolation baseline.
                    _InterpolationTimer.Stop()

                    With _State
                        .Status = MediaPlayerState.StatusEnum.Closed
                    End With
                    _LastPositionUpdateRecievedUtc = Nothing
                    FadingOutNotifyLevel = -1
                    IsFadeOutClosing = False
                    IsFadeOutClosingNotified = False
                    MediaSegmentType = MediaPlayerState.SegmentTypeEnum.None

                    ForceOverlayCaption = Nothing
                    ListMode = False

                    ' Assigning PreviewMode here goes through the overriding setter, so a changed
                    ' value is also sent to the remote engine under _SendInProgressLock.
                    If RequestPreviewMode Then
                        PreviewMode = True
                    Else
                        PreviewMode = False
                    End If

                    ' Zeroes the four values that ItemCued last set through SetReferences.
                    Call SetReferences(0, 0, 0, 0)

                    FirstPlayStartDate = Nothing

                ' Closing, Cued and Paused stop interpolation and only Playing starts it; Open
                ' leaves the timer as it is.
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closing
                    _InterpolationTimer.Stop()
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued
                    _InterpolationTimer.Stop()
                    _State.Status = MediaPlayerState.StatusEnum.Cued
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Open
                    _State.Status = MediaPlayerState.StatusEnum.Open
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Paused
                    _InterpolationTimer.Stop()
                    _State.Status = MediaPlayerState.StatusEnum.Paused
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Playing
                    _State.Status = MediaPlayerState.StatusEnum.Playing
                    _InterpolationTimer.Start()
                ' NewValue is the zero-based list position and NewValue2 the count, so NewValue 2
                ' with NewValue2 7 gives "List Item 3 of 7". Only the title is copied onto the
                ' stored item.
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.PlayingListItemChange
                    'playing item in a list has changed
                    If .MediaItem IsNot Nothing Then
                        With _State
                            .MediaItem.ItemTitle = playerEventArgs.MediaItem.ItemTitle
                            .ListPlaySummary = $"List Item {playerEventArgs.NewValue + 1} of {playerEventArgs.NewValue2}"
                        End With
                    End If
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.PreviewModeChange
                    ' Sets the local value only, so the engine's own change is not echoed back to
                    ' it.
                    SetPreviewMode(CBool(.NewValue))

                Case MediaPlayerState.PlayerEventArgs.ActionEnum.LoopActivated
                    ' NewValue is a one-based loop number, with 0 meaning no loop, so NewValue 1
                    ' selects Loops(0). NewValue2 is stored as the done count.
                    If .NewValue > 0 Then
                        _State.ActiveLoop = _State.MediaItem.Loops(CInt(.NewValue - 1))
                        _State.ActiveLoopDoneCount = CInt(.NewValue2)
                    End If
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.LoopRestarted
                    If .NewValue > 0 Then
                        _State.ActiveLoop = _State.MediaItem.Loops(CInt(.NewValue - 1))
                        _State.ActiveLoopDoneCount = CInt(.NewValue2)
                    End If
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.LoopCompleted,
                     MediaPlayerState.PlayerEventArgs.ActionEnum.LoopDiscarded
                    ' A done count of -1 goes with no active loop.
                    _State.ActiveLoop = Nothing
                    _State.ActiveLoopDoneCount = -1
                ' Locked and PlayingListItemFinished change no local state but are still forwarded
                ' below.
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Locked

                Case MediaPlayerState.PlayerEventArgs.ActionEnum.PlayingListItemFinished

            End Select
        End With

        TriggerActionEvent(Me, playerEventArgs)

        Call ___BRDebug.ExitMethod2(_debugMode, "")
    End Sub

    ''' <summary>
    ''' Engine-reported volume is applied locally only. The Equals check in SetCurrentVolume means a
    ''' matching value raises no further notification.
    ''' </summary>
    Public Sub CurrentVolumeChanged(newVolume As Single) Implements IMediaEngineServerPlayerCallback.CurrentVolumeChanged
        SetCurrentVolume(newVolume)
    End Sub

    ''' <summary>
    ''' Engine-reported default volume, applied locally only, so it is not sent back.
    ''' </summary>
    Public Sub DefaultVolumeChanged(newVolume As Single) Implements IMediaEngineServerPlayerCallback.DefaultVolumeChanged
        SetDefaultVolume(newVolume)
    End Sub

    ''' <summary>
    ''' One-shot 50 ms timer that is restarted at the end of each tick while playing, so ticks never
    ''' overlap and it winds down by itself once playback stops.
    ''' </summary>
    Private WithEvents _InterpolationTimer As New Timers.Timer(50) With {.AutoReset = False}

    ''' <summary>
    ''' Time of the last engine position update. Nothing means there is no baseline yet, and
    ''' interpolation waits.
    ''' </summary>
    Private _LastPositionUpdateRecievedUtc As DateTime
    Private _LastPositionPlayed As TimeSpan
    Private _LastPositionRemaining As TimeSpan

    ''' <summary>
    ''' Fills the gaps between engine position updates by adding the wall-clock time since the last
    ''' update to played time and subtracting it from remaining time.
    ''' </summary>
    Private Sub _InterpolationTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _InterpolationTimer.Elapsed
        If _State Is Nothing OrElse Not _State.IsPlaying OrElse _State.MediaItem Is Nothing Then Return

        ' For a DateTime, Nothing is DateTime.MinValue, so this is True only after a real update
        ' has been recorded.
        If _LastPositionUpdateRecievedUtc > Nothing Then
            Dim elapsedSinceLastNotification = DateTime.UtcNow - _LastPositionUpdateRecievedUtc

            With _State
                'calculate played and remaining time based on last postion update raised by remote engine
                Dim interpolatedPlayedTime = _LastPositionPlayed.Add(elapsedSinceLastNotification)
                Dim interpolatedRemaining = _LastPositionRemaining.Subtract(elapsedSinceLastNotification)
                Dim overallPercent As Double

                If .PlayMode = MediaPlayerState.PlayModeEnum.PlaySegment Then
                    ' Example: the last update said 10 s played and 50 s remaining, and 0.2 s have
                    ' passed, giving 10.2 s and 49.8 s. For a 60 s item the percent is 100 × 10.2
                    ' / 60 = 17. In PlaySegment mode the segment length is the divisor instead.
                    ' ToRange is given 0 and 100 as bounds.
                    overallPercent = ToRange(100 * (interpolatedPlayedTime.TotalSeconds / .MediaSegmentToPlay.Length.TotalSeconds), 0, 100)
                Else
                    overallPercent = ToRange(100 * (interpolatedPlayedTime.TotalSeconds / .MediaItem.TotalLength.TotalSeconds), 0, 100)
                End If

                _State.SetPlayedPositions(interpolatedPlayedTime, interpolatedRemaining, overallPercent)
            End With
        End If

        'only restart timer if state is still playing
        If _State IsNot Nothing AndAlso _State.IsPlaying Then
            Try
                _InterpolationTimer.Start()
            Catch ex As Exception
                'may fail if the timer is disposed
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Callback carrying the engine's own position and levels. It resets the interpolation baseline
    ''' to now, so the next tick starts from these exact values. A Nothing argument is ignored.
    ''' </summary>
    Public Sub PositionLevelsChanged(e As PositionLevelChangedEventArgs) Implements IMediaEngineServerPlayerCallback.PositionLevelsChanged
        If e Is Nothing Then Return

        'up the total position for interpolation
        'save copies of params in case of unexpected manipulation from calling engine
        With e
            _LastPositionUpdateRecievedUtc = DateTime.UtcNow
            _LastPositionPlayed = .PlayedTime
            _LastPositionRemaining = .RemainingTime
            _State.SetPlayedPositions(.PlayedTime, e.RemainingTime, e.Percent)

            CurrentLevels = .Levels
        End With
    End Sub

    ''' <summary>
    ''' Pattern that most commands below follow. Take the send lock, pass CheckChannelState, forward
    ''' the call to the engine and return its answer. On an exception the player is marked Faulted,
    ''' FaultedEvent is raised, a reconnect is scheduled while a connection is wanted, and False is
    ''' returned; the command itself is not retried.
    ''' </summary>
    Public Overrides Function AddPositionNotification(position As PositionNotification) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, position: {1}", _Reference, position.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.AddPositionNotification(position)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to add a position notification: {position.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The notification is identified by eventReference together with userData, both passed on
    ''' unchanged.
    ''' </summary>
    Public Overrides Function RemovePositionNotification(eventReference As Long, userData As Long) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, eventReference:{1}", _Reference, eventReference.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.RemovePositionNotification(eventReference, userData)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to remove a position notification: {eventReference}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes the base value only and never contacts the engine; used by callbacks and by
    ''' SetFromSummaryState.
    ''' </summary>
    Private Sub SetPreviewMode(value As Boolean)
        MyBase.PreviewMode = value
    End Sub

    ''' <summary>
    ''' The local value changes first, before the channel is checked, so it stays changed even when
    ''' no channel exists or the send fails. Assigning the current value returns at once and sends
    ''' nothing.
    ''' </summary>
    Public Overrides Property PreviewMode As Boolean
        Get
            Return MyBase.PreviewMode
        End Get
        Set(value As Boolean)
            If value = MyBase.PreviewMode Then Return
            Call SetPreviewMode(value)

            Const _debugMode As DebugMode = DebugMode.Normal
            ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, value:{1}", _Reference, value.ToString))
            SyncLock _SendInProgressLock
                If Not CheckChannelState() Then
                    ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                    Return
                End If

                Try
                    _RemotePlayerChannel.SetPreviewMode(value)
                    ___BRDebug.ExitMethod2(_debugMode, "")
                    Return
                Catch ex As Exception
                    ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to set the preview mode: {value.ToString}", ex, True)
                    ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                    'the channel is faulted, re-create and try again
                    RaiseEvent FaultedEvent(Me, Nothing)
                    If _ShouldBeConnected Then
                        Call ___BRDebug.Append(Of String)("Calling reconnect")
                        Reconnect(False)
                    End If
                    Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                End Try
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Asks the engine to close the item. This method changes no local state; the Closing and
    ''' Closed action callbacks do that.
    ''' </summary>
    Public Overrides Function Close(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, actionSource:{1}", _Reference, actionSource.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.ClosePlayer(actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to close the item", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Cues through the engine. The local item, segment and play mode are filled in by the ItemCued
    ''' callback, not here.
    ''' </summary>
    Public Overrides Function CueItem(newMediaItem As MediaItem, Optional ByVal params As ItemParams = Nothing) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, "Player Reference" & CStr(_Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.CueItem(newMediaItem, params)
                ___BRDebug.ExitMethod2(_debugMode, "Result:" & result.ToString)
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to cue an item: {newMediaItem.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Failed")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Forwards only the action source; the engine decides what to recue.
    ''' </summary>
    Public Overrides Function ReCue(Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.ReCue(actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to recue the current item", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The local Paused status and stopped interpolation come from the Paused action callback, not
    ''' from this return value.
    ''' </summary>
    Public Overrides Function Pause(Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, "Player Reference" & CStr(_Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.Pause(actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to pause the current item", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function


    ''' <summary>
    ''' Interpolation starts only when the Playing action arrives, not when this call returns True.
    ''' </summary>
    Public Overrides Function Play(Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, "Player Reference" & CStr(_Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.Play(actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to play the current item", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Forwards the item and params unchanged; params left as Nothing is sent as Nothing.
    ''' </summary>
    Public Overrides Function PlayItem(newMediaItem As MediaItem, Optional ByVal params As ItemParams = Nothing) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, "Player Reference" & CStr(_Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.PlayItem(newMediaItem, params)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to play an item: {newMediaItem.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends item and start position in one call rather than cueing and then seeking.
    ''' </summary>
    Public Overrides Function SeekItem(newMediaItem As MediaItem, newPosition As TimeSpan, Optional ByVal params As ItemParams = Nothing) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, newPosition:{1}", _Reference, newPosition.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.SeekItem(newMediaItem, newPosition, params)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to seek an item: {newMediaItem.ToString} to {newPosition.ToString}",
                                     ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike SeekPercent, this sends the request without first comparing it with the reported
    ''' position.
    ''' </summary>
    Public Overrides Function SeekActualPercent(seekPercentage As Double,
                                     Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, seekPercentage: {1}", _Reference, seekPercentage.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.SeekActualPercent(seekPercentage, actionSource)
                ___BRDebug.ExitMethod2(_debugMode, "Result:" & result.ToString)
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to seek (actual) the current item to: {seekPercentage.ToString}%", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Forwards the target position and action source as given.
    ''' </summary>
    Public Overrides Function SeekActualPosition(newPosition As TimeSpan,
                                      Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, newPosition: {1}", _Reference, newPosition.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.SeekActualPosition(newPosition, actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to seek (actual) the current item to: {newPosition.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The only seek that can answer without contacting the engine.
    ''' </summary>
    Public Overrides Function SeekPercent(seekPercentage As Double, Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, seekPercentage: {1}", _Reference, seekPercentage.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            ' Compares the last reported percent with the target using IsNumberNear and a 0.05
            ' margin. When that answers True, the seek is treated as done and True is returned
            ' with no remote call.
            If IsNumberNear(_State.OverallPercentPlayedReported, seekPercentage, 0.05) Then
                ___BRDebug.ExitMethod2(_debugMode, "already thereabouts")
                Return True
            End If

            Try
                Dim result = _RemotePlayerChannel.SeekPercent(seekPercentage, actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to seek the current item to: {seekPercentage.ToString}%", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Forwards the position as given; the interpolation baseline moves only when the next
    ''' PositionLevelsChanged arrives.
    ''' </summary>
    Public Overrides Function SeekPosition(newPosition As TimeSpan, Optional ByVal actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, newPosition: {1}", _Reference, newPosition.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.SeekPosition(newPosition, actionSource)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to seek the current item to: {newPosition.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The segment and its type go to the engine; local MediaSegmentType and segment are set later
    ''' by ItemCued.
    ''' </summary>
    Public Overrides Function CueItemSegment(ByVal newMediaItem As MediaItem, ByVal segment As MediaTiming, ByVal segmentType As MediaPlayerState.SegmentTypeEnum, Optional ByVal params As ItemParams = Nothing) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.CueItemSegment(newMediaItem, segment, segmentType, params)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to cue an item segment: {newMediaItem.ToString},{segment.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Same forwarding as CueItemSegment, with the engine asked to start playback as well.
    ''' </summary>
    Public Overrides Function PlayItemSegment(ByVal newMediaItem As MediaItem, ByVal segment As MediaTiming, ByVal segmentType As MediaPlayerState.SegmentTypeEnum, Optional ByVal params As ItemParams = Nothing) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.PlayItemSegment(newMediaItem, segment, segmentType, params)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to play an item segment: {newMediaItem.ToString},{segment.ToString}",
                                     ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function


    ''' <summary>
    ''' Forwards the whole list. ListMode and the list hook mode come back later through ItemCued.
    ''' </summary>
    Public Overrides Function CueList(ByVal mediaList As MediaList, Optional ByVal params As ItemParams = Nothing) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.CueList(mediaList, params)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to cue an list: {mediaList.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Has no return value, so a failure shows only through ConnectionState and FaultedEvent.
    ''' </summary>
    Public Overrides Sub ListClearItems()
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return
            End If

            Try
                _RemotePlayerChannel.ListClearItems()
                ___BRDebug.ExitMethod2(_debugMode, "")
                Return
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to clear the List", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "")
                Return
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates the local value first and then sends the stored field. The engine's later
    ''' DefaultVolumeChanged carries the same value and so raises nothing. Assigning an equal value
    ''' sends nothing.
    ''' </summary>
    Public Overrides Property DefaultVolume As Single
        Get
            Return _DefaultVolume
        End Get
        Set(value As Single)
            If Not _DefaultVolume.Equals(value) Then
                Const _debugMode As DebugMode = DebugMode.Normal
                ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, value:{1}", _Reference, value.ToString))
                SetDefaultVolume(value)
                SyncLock _SendInProgressLock
                    If Not CheckChannelState() Then
                        ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                        Return
                    End If

                    Try
                        _RemotePlayerChannel.SetDefaultVolume(_DefaultVolume)
                        ___BRDebug.ExitMethod2(_debugMode, "")
                        Return
                    Catch ex As Exception
                        ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to set the default volume to {_DefaultVolume.ToString}%", ex, True)
                        ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                        'the channel is faulted, re-create and try again
                        RaiseEvent FaultedEvent(Me, Nothing)
                        If _ShouldBeConnected Then
                            Call ___BRDebug.Append(Of String)("Calling reconnect")
                            Reconnect(False)
                        End If
                        Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                        Return
                    End Try
                End SyncLock
            End If
        End Set
    End Property

    ''' <summary>
    ''' Local-only update used by callbacks and InitialisePlayer; it notifies only on a real change.
    ''' </summary>
    Public Sub SetDefaultVolume(newVolume As Single)
        If Not _DefaultVolume.Equals(newVolume) Then
            _DefaultVolume = newVolume
            NotifyPropertyChanged("DefaultVolume")
        End If
    End Sub

    ''' <summary>
    ''' Local copy of the current volume that backs the overriding property below.
    ''' </summary>
    Private _CurrentVolume As Single

    ''' <summary>
    ''' Same pattern as DefaultVolume: local first, then sent to the engine. A failed send leaves
    ''' the local value changed.
    ''' </summary>
    Public Overrides Property CurrentVolume As Single
        Get
            Return _CurrentVolume
        End Get
        Set(value As Single)
            If Not _CurrentVolume.Equals(value) Then
                Const _debugMode As DebugMode = DebugMode.Normal
                ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, value:{1}", _Reference, value.ToString))
                SetCurrentVolume(value)
                SyncLock _SendInProgressLock
                    If Not CheckChannelState() Then
                        ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                        Return
                    End If

                    Try
                        _RemotePlayerChannel.SetCurrentVolume(_CurrentVolume)
                        ___BRDebug.ExitMethod2(_debugMode, "")
                        Return
                    Catch ex As Exception
                        ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to set the current volume to {_CurrentVolume.ToString}%", ex, True)
                        ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                        'the channel is faulted, re-create and try again
                        RaiseEvent FaultedEvent(Me, Nothing)
                        If _ShouldBeConnected Then
                            Call ___BRDebug.Append(Of String)("Calling reconnect")
                            Reconnect(False)
                        End If
                        Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                        Return
                    End Try
                End SyncLock
            End If
        End Set
    End Property

    ''' <summary>
    ''' Local-only counterpart used by ItemCued and the CurrentVolumeChanged callback.
    ''' </summary>
    Public Sub SetCurrentVolume(newVolume As Single)
        If Not _CurrentVolume.Equals(newVolume) Then
            _CurrentVolume = newVolume
            NotifyPropertyChanged("CurrentVolume")
        End If
    End Sub

    ''' <summary>
    ''' AddOrUpdateVolumeChange maps to the engine's AddVolumeChange.
    ''' </summary>
    Public Overrides Function AddOrUpdateVolumeChange(change As VolumeChange) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.AddVolumeChange(change)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to add a volume change : {change.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The change to remove is identified by its reason value.
    ''' </summary>
    Public Overrides Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}, changeReference:{1}", _Reference, changeReference.ToString))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.RemoveVolumeChange(changeReference)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to remove a volume change: {changeReference}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the channel is unusable or the call fails, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Overrides Function GetVolumeChangeReferences() As List(Of Integer)
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return Nothing
            End If

            Try
                Dim result = _RemotePlayerChannel.GetVolumeChangeReferences()
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.Count} items")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to get a list of volume change event references", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Follows the same Nothing-on-failure convention as GetVolumeChangeReferences.
    ''' </summary>
    Public Overrides Function GetVolumeChanges() As List(Of VolumeChange)
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return Nothing
            End If

            Try
                Dim result = _RemotePlayerChannel.GetVolumeChanges()
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.Count} items")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to get a list of volume change events", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return Nothing
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends notifyVolume with the start time, duration and reason; the engine carries out the
    ''' fade.
    ''' </summary>
    Public Overrides Function Fade(ByVal startTime As TimeSpan, ByVal duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode,
                             $"Player Reference {_Reference}, startTime:{startTime.ToString}, duration:{duration.ToString}, changeReference:{changeReference.ToString}")
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.Fade(startTime, duration, notifyVolume, changeReference)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to add a Fade instruction: Start at {startTime.ToString}," &
                                     $" over {duration.ToString}, Reference {changeReference.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike Fade, this sends toVolume as the target level.
    ''' </summary>
    Public Overrides Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode,
                             $"Player Reference {_Reference}, startTime:{startTime.ToString}, duration:{duration.ToString}, toVolume:{toVolume}, changeReference:{changeReference.ToString}")
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.FadeTo(startTime, duration, toVolume, changeReference)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to add a FadeTo instruction: Start at {startTime.ToString}," &
                                     $" over {duration.ToString}, Reference {changeReference.ToString}", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The local ActiveLoop is cleared later, when the LoopCompleted or LoopDiscarded action
    ''' arrives.
    ''' </summary>
    Public Overrides Function CompleteActiveLoop(ByVal jumpToLoopEnd As Boolean) As Boolean
        Const _debugMode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(_debugMode, String.Format("Player Reference {0}", _Reference))
        SyncLock _SendInProgressLock
            If Not CheckChannelState() Then
                ___BRDebug.ExitMethod2(_debugMode, "Bad channelstate")
                Return False
            End If

            Try
                Dim result = _RemotePlayerChannel.CompleteActiveLoop(jumpToLoopEnd)
                ___BRDebug.ExitMethod2(_debugMode, $"Result:{result.ToString}")
                Return result
            Catch ex As Exception
                ___BRDebug.ReportError($"calling the remote player engine ({_Reference}) to exit the current loop", ex, True)
                ConnectionState = MediaEngineRemote.ConnectionStateEnum.Faulted

                'the channel is faulted, re-create and try again
                RaiseEvent FaultedEvent(Me, Nothing)
                If _ShouldBeConnected Then
                    Call ___BRDebug.Append(Of String)("Calling reconnect")
                    Reconnect(False)
                End If
                Call ___BRDebug.ExitMethod2(_debugMode, "Exception")
                Return False
            End Try
        End SyncLock
    End Function

#Region "Intialisation"

    ''' <summary>
    ''' Must run before any command, because it sets _Initialised and CheckChannelState rejects
    ''' every call until then. It only stores values locally; nothing is sent to the engine and no
    ''' connection is made.
    ''' </summary>
    Public Overrides Sub InitialisePlayer(newReference As Integer, settings As PlayerSettings, newPlayerType As MediaItem.ContentTypesEnum, defaultVolume As Single, myriadSmoothStreamSettings As MyriadSmoothStreamSettings)
        Reference = newReference
        Me.Settings = settings

        DeviceContentType = newPlayerType
        Call SetDefaultVolume(defaultVolume)

        _Initialised = True
    End Sub

    ''' <summary>
    ''' Clears _Initialised so each later command fails at CheckChannelState; the connection itself
    ''' is left open.
    ''' </summary>
    Public Overrides Sub TerminatePlayer()
        _Initialised = False
    End Sub

#End Region

    ''' <summary>
    ''' Seeds local state from an engine snapshot. A Nothing argument is ignored. Volumes go through
    ''' the overriding setters, so a differing value is also sent to the engine when the channel is
    ''' usable. It ends with TriggerMediaItemChangedEvent, so listeners see the complete state at
    ''' once.
    ''' </summary>
    Friend Sub SetFromSummaryState(summary As MediaPlayerSummaryState)
        If summary Is Nothing Then Return
        With summary
            Reference = .Reference
            CurrentVolume = .CurrentVolume
            DefaultVolume = .DefaultVolume

            ' Replaces the state object wholesale with the snapshot's.
            State = .State

            _LastPositionPlayed = .State.PlayedTimeActual
            _LastPositionRemaining = .State.RemainingTimeActual
            ' Stamping the baseline with the current time lets interpolation continue from the
            ' snapshot's actual times straight away.
            _LastPositionUpdateRecievedUtc = DateTime.UtcNow

            Settings = .Settings
            DeviceContentType = .DeviceContentType
            Call SetPreviewMode(.PreviewMode)

            IsFadeOutClosing = .IsFadingOut
            IsFadeOutClosingNotified = .IsFadingOutNotified
            FadingOutNotifyLevel = .FadingOutNotifyLevel
            FirstPlayStartDate = .FirstPlayStartDate
            ListMode = .ListMode

            _ListHookMode = .ListHookMode
            MediaSegmentType = .MediaSegmentType
            ForceOverlayCaption = .ForceOverlayCaption
            PositionIndex = .PositionIndex

            LogReference = .LogReference
            ExtSchedulerReference = .ExtSchedulerReference

            TriggerMediaItemChangedEvent()
        End With
    End Sub

    ''' <summary>
    ''' Read-only auto-property. ItemCued and SetFromSummaryState write its backing field
    ''' _ListHookMode directly.
    ''' </summary>
    Public Overrides ReadOnly Property ListHookMode As Boolean

    Public Overrides Sub SetReportErrors(value As Boolean)

    End Sub

End Class
