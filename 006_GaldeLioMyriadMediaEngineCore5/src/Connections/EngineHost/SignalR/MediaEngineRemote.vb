Imports System.ComponentModel
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5.Connections.SignalR
Imports Microsoft.AspNet.SignalR.Client

Namespace Connections.EngineHost.SignalR

    ''' <summary>
    ''' A remote Media Engine reached through a SignalR hub connection that another client has
    ''' opened (the playout manager's hub carries the engine calls of IMediaEngineManager): reads the
    ''' engine's settings and its players' states, asks for the engine's events, and passes the
    ''' player callbacks (IRemoteMediaPlayerCallback) on as events, keeping the players' volumes
    ''' up to date.
    ''' </summary>
    Public Class MediaEngineRemote
        Implements IRemoteMediaPlayerCallback, INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' The hub the engine calls go through; set before AttachProxyCallBackHandlers
        ''' </summary>
        Public Property HubProxy As IHubProxy

        Private _MediaEngineSettings As MediaEngineSettings
        Public Property MediaEngineSettings As MediaEngineSettings
            Get
                Return _MediaEngineSettings
            End Get
            Private Set(value As MediaEngineSettings)
                _MediaEngineSettings = value
                NotifyPropertyChanged(NameOf(MediaEngineSettings))
            End Set
        End Property

        ''' <summary>
        ''' Used as the lock for every read and write of the players' states (the PlayersState
        ''' getter, SetupMediaPlayersAsync and PlayerState). It is ReadOnly, so the lock target
        ''' never changes.
        ''' </summary>
        Private ReadOnly _PlayersState As New List(Of MediaPlayerSummaryState)
        ''' <summary>
        ''' A copy of the remote players' states, as last read or updated by a callback
        ''' </summary>
        Public ReadOnly Property PlayersState As List(Of MediaPlayerSummaryState)
            Get
                SyncLock _PlayersState
                    ' ToList returns a new list, so callers can enumerate it without holding the
                    ' lock. The state objects in it are shared with this instance, so later volume
                    ' callbacks change objects a caller already holds.
                    Return _PlayersState.ToList
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Raised once SetupMediaPlayersAsync has read the engine's settings and players
        ''' </summary>
        Public Event MediaPlayersConfigurationUpdatedEvent(sender As MediaEngineRemote, e As EventArgs)

        ''' <summary>
        ''' Each of these events carries this instance, the player reference and the callback's
        ''' payload. It is raised synchronously on whichever thread calls the matching callback
        ''' method.
        ''' </summary>
        Public Event MediaPlayerActionReceived As Action(Of MediaEngineRemote, Integer, MediaPlayerState.PlayerEventArgs)
        Public Event MediaPlayerPreviewActionReceived As Action(Of MediaEngineRemote, Integer, MediaPlayerState.PlayerEventArgs)
        Public Event MediaPlayerMediaItemChangedReceived As Action(Of MediaEngineRemote, Integer, MediaItem)
        Public Event MediaPlayerItemCuedReceived As Action(Of MediaEngineRemote, Integer, ItemCuedEventArgs)
        Public Event MediaPlayerPositionLevelsChangedReceived As Action(Of MediaEngineRemote, Integer, RemoteMediaEngine.PositionLevelChangedEventArgs)
        Public Event MediaPlayerCurrentVolumeChangedReceived As Action(Of MediaEngineRemote, Integer, Single)
        Public Event MediaPlayerDefaultVolumeChangedReceived As Action(Of MediaEngineRemote, Integer, Single)
        Public Event MediaPlayerPositionNotificationReceived As Action(Of MediaEngineRemote, Integer, SmoothStream5.AudioPlayer.PositionNotifyEventArgs)

        ''' <summary>
        ''' Joins the engine's player callbacks, named eventIdPrefix and the callback's name, to
        ''' this instance
        ''' </summary>
        Public Sub AttachProxyCallBackHandlers(eventIdPrefix As String)
            ' HubProxy must already be set or this throws. The prefix lets several engines share
            ' one hub: for example, prefix "E1" registers "E1MediaPlayerAction" for
            ' MediaPlayerAction.
            HubProxy.On(Of Integer, MediaPlayerState.PlayerEventArgs)(eventIdPrefix & "MediaPlayerAction", AddressOf MediaPlayerAction)
            HubProxy.On(Of Integer, MediaPlayerState.PlayerEventArgs)(eventIdPrefix & "MediaPlayerPreviewAction", AddressOf MediaPlayerPreviewAction)
            HubProxy.On(Of Integer, MediaItem)(eventIdPrefix & "MediaPlayerMediaItemChanged", AddressOf MediaPlayerMediaItemChanged)
            HubProxy.On(Of Integer, ItemCuedEventArgs)(eventIdPrefix & "MediaPlayerItemCued", AddressOf MediaPlayerItemCued)
            HubProxy.On(Of Integer, RemoteMediaEngine.PositionLevelChangedEventArgs)(eventIdPrefix & "MediaPlayerPositionLevelsChanged", AddressOf MediaPlayerPositionLevelsChanged)
            HubProxy.On(Of Integer, Single)(eventIdPrefix & "MediaPlayerCurrentVolumeChanged", AddressOf MediaPlayerCurrentVolumeChanged)
            HubProxy.On(Of Integer, Single)(eventIdPrefix & "MediaPlayerDefaultVolumeChanged", AddressOf MediaPlayerDefaultVolumeChanged)
            HubProxy.On(Of Integer, SmoothStream5.AudioPlayer.PositionNotifyEventArgs)(eventIdPrefix & "MediaPlayerPositionNotification", AddressOf MediaPlayerPositionNotification)
        End Sub

        ''' <summary>
        ''' Reads the engine's settings and players through the hub and starts the engine's events.
        ''' False, after reporting why, when any of these fails.
        ''' </summary>
        Public Async Function SetupMediaPlayersAsync(rapidPositionUpdates As Boolean, silentMode As Boolean) As Task(Of Boolean)
            ' With no hub there is nothing to call, and False is returned without the error report
            ' the other failures make.
            If HubProxy Is Nothing Then Return False
            Try
                Dim settingsResult = Await HubProxy.Invoke(Of ObjectResult(Of MediaEngineSettings))("GetMediaEngineSettings")
                ' The ?. covers both a missing response and a missing payload.
                ' FailOrExceptionMessage is Nothing when the response itself is missing.
                If settingsResult?.Result Is Nothing Then
                    ReportError("reading the Media Engine settings", settingsResult?.FailOrExceptionMessage, silentMode)
                    Return False
                End If

                Dim playersResult = Await HubProxy.Invoke(Of ObjectResult(Of List(Of MediaPlayerSummaryState)))("GetPlayersState")
                If playersResult?.Result Is Nothing Then
                    ReportError("reading the Media Players", playersResult?.FailOrExceptionMessage, silentMode)
                    Return False
                End If

                ' rapidPositionUpdates is the only argument passed to the engine's event start.
                Dim eventsResult = Await HubProxy.Invoke(Of BooleanResult)("MediaEngineStartEvents", rapidPositionUpdates)
                If eventsResult Is Nothing OrElse Not eventsResult.Result Then
                    ReportError("starting the Media Engine events", eventsResult?.FailOrExceptionMessage, silentMode)
                    Return False
                End If

                ' Settings and players are stored only after all three calls succeed, so a failure
                ' partway leaves the previous settings and states in place. The engine's events
                ' are started before this point, so a volume callback arriving earlier finds no
                ' state or the old one, and only raises its event.
                MediaEngineSettings = settingsResult.Result
                SyncLock _PlayersState
                    ' Clear and AddRange run under one lock, so PlayersState never returns a
                    ' half-filled list.
                    _PlayersState.Clear()
                    _PlayersState.AddRange(playersResult.Result)
                End SyncLock
                NotifyPropertyChanged(NameOf(PlayersState))

                ' Raised last, once both settings and players are in place for handlers to read.
                RaiseEvent MediaPlayersConfigurationUpdatedEvent(Me, EventArgs.Empty)
                Return True

            Catch ex As Exception
                ' Any exception from the hub calls, such as a dropped connection, ends here and is
                ' reported with the exception itself.
                ReportError("setting up the remote Media Players", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing for an unknown reference, and the first match if references repeat. The
        ''' lock covers only the lookup, and callers change the returned object outside it.
        ''' </summary>
        Private Function PlayerState(playerReference As Integer) As MediaPlayerSummaryState
            SyncLock _PlayersState
                Return _PlayersState.FirstOrDefault(Function(p) p.Reference = playerReference)
            End SyncLock
        End Function

        Public Sub MediaPlayerAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs) Implements IRemoteMediaPlayerCallback.MediaPlayerAction
            RaiseEvent MediaPlayerActionReceived(Me, playerReference, e)
        End Sub

        Public Sub MediaPlayerPreviewAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs) Implements IRemoteMediaPlayerCallback.MediaPlayerPreviewAction
            RaiseEvent MediaPlayerPreviewActionReceived(Me, playerReference, e)
        End Sub

        Public Sub MediaPlayerMediaItemChanged(playerReference As Integer, mediaItem As MediaItem) Implements IRemoteMediaPlayerCallback.MediaPlayerMediaItemChanged
            RaiseEvent MediaPlayerMediaItemChangedReceived(Me, playerReference, mediaItem)
        End Sub

        Public Sub MediaPlayerItemCued(playerReference As Integer, item As ItemCuedEventArgs) Implements IRemoteMediaPlayerCallback.MediaPlayerItemCued
            RaiseEvent MediaPlayerItemCuedReceived(Me, playerReference, item)
        End Sub

        Public Sub MediaPlayerPositionLevelsChanged(playerReference As Integer, e As RemoteMediaEngine.PositionLevelChangedEventArgs) Implements IRemoteMediaPlayerCallback.MediaPlayerPositionLevelsChanged
            RaiseEvent MediaPlayerPositionLevelsChangedReceived(Me, playerReference, e)
        End Sub

        ''' <summary>
        ''' The stored state is updated before the event is raised, so handlers reading PlayersState
        ''' see the new volume. A player with no stored state is still reported.
        ''' </summary>
        Public Sub MediaPlayerCurrentVolumeChanged(playerReference As Integer, newVolume As Single) Implements IRemoteMediaPlayerCallback.MediaPlayerCurrentVolumeChanged
            Dim state = PlayerState(playerReference)
            If state IsNot Nothing Then state.CurrentVolume = newVolume
            RaiseEvent MediaPlayerCurrentVolumeChangedReceived(Me, playerReference, newVolume)
        End Sub

        Public Sub MediaPlayerDefaultVolumeChanged(playerReference As Integer, newVolume As Single) Implements IRemoteMediaPlayerCallback.MediaPlayerDefaultVolumeChanged
            Dim state = PlayerState(playerReference)
            If state IsNot Nothing Then state.DefaultVolume = newVolume
            RaiseEvent MediaPlayerDefaultVolumeChangedReceived(Me, playerReference, newVolume)
        End Sub

        Public Sub MediaPlayerPositionNotification(playerReference As Integer, args As SmoothStream5.AudioPlayer.PositionNotifyEventArgs) Implements IRemoteMediaPlayerCallback.MediaPlayerPositionNotification
            RaiseEvent MediaPlayerPositionNotificationReceived(Me, playerReference, args)
        End Sub

    End Class

End Namespace
