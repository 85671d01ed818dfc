Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory
Imports GaldeLio.SmoothStream5

''' <summary>
''' A media player on this machine. It drives a single player for its content type
''' (MediaPlayerAudio for audio files), plays items, segments of items and media lists, and hands a
''' play log on whenever an item that played is closed.
''' </summary>
Public Class MediaPlayerLocal
    Inherits MediaPlayerBase

    ''' <summary>
    ''' What a player has cued, as sent to the clients of a remote engine.
    ''' </summary>
    Public Class ItemCuedEventClass
        Inherits ItemCuedEventArgs

        Public Sub New()
        End Sub

        Public Sub New(player As MediaPlayerBase)
            MyBase.New(player)
        End Sub
    End Class

    Public Event ItemPlayLogAvailableEvent(playLog As PlayLogItem)

    ''' <summary>
    ''' Nothing until InitialisePlayer runs for an audio type, and again after TerminatePlayerAsync;
    ''' most members check it first and do nothing or return False while it is Nothing. Because the
    ''' field is WithEvents, assigning it hooks the Handles methods below to the new player and
    ''' setting it to Nothing unhooks them.
    ''' </summary>
    Private WithEvents _SinglePlayer As MediaSinglePlayerBase
    Public ReadOnly Property SinglePlayer As MediaSinglePlayerBase
        Get
            Return _SinglePlayer
        End Get
    End Property

    ''' <summary>
    ''' The state made here is also placed in _StateEvents, and that assignment hooks
    ''' _State_PropertyChanged to it; the audio player made later is handed _State, so this player
    ''' and its single player work on one state.
    ''' </summary>
    Public Sub New()
        State = New MediaPlayerState
        _StateEvents = State
    End Sub

#Region "Initialisation"
    ''' <summary>
    ''' Makes the single player for the content type (audio files only) and initialises it with
    ''' the player's settings.
    ''' </summary>
    Public Overrides Sub InitialisePlayer(newReference As Integer, settings As PlayerSettings, newPlayerType As MediaItem.ContentTypesEnum, defaultVolume As Single, myriadSmoothStreamSettings As MyriadSmoothStreamSettings)
        EnterMethod2(DebugMode.Normal, $"reference:{newReference}, type:{newPlayerType}", "InitialisePlayer")
        ' A second call does nothing, and any new settings are ignored, until TerminatePlayerAsync
        ' clears _Initialised.
        If _Initialised Then
            ExitMethod2(DebugMode.Normal, "Already Initialised", "InitialisePlayer")
            Return
        End If
        Select Case newPlayerType
            Case MediaItem.ContentTypesEnum.AudioFile
                _SinglePlayer = New MediaPlayerAudio(_State)
            ' Any other content type leaves _SinglePlayer Nothing and _Initialised False, so the
            ' player stays inert and a later call may still initialise it.
            Case Else
                ExitMethod2(DebugMode.Normal, "No player for this content type", "InitialisePlayer")
                Return
        End Select
        ' This player's own fields are set before the single player is initialised. _Initialised
        ' becomes True only if that call returns, so a throw leaves the player open to another
        ' attempt.
        Reference = newReference
        Me.Settings = settings
        DeviceContentType = newPlayerType
        _DefaultVolume = defaultVolume
        _SinglePlayer.InitialisePlayer(newReference, settings, defaultVolume, myriadSmoothStreamSettings)
        _Initialised = True
        ExitMethod2(DebugMode.Normal, "", "InitialisePlayer")
    End Sub

    ''' <summary>
    ''' Makes the player ready to play media lists: no list, list mode off.
    ''' </summary>
    Public Sub InitialiseListPlayer()
        ' -1 marks that no list entry is cued. The item now loaded is not touched here.
        _MediaList = Nothing
        _ListIndex = -1
        _ListParams = Nothing
        ListMode = False
    End Sub

    Public Overrides Sub SetReportErrors(value As Boolean)
        ' With no single player the setting is dropped, not kept for a later one.
        _SinglePlayer?.SetReportErrors(value)
    End Sub

    Public Overrides Function TerminatePlayerAsync() As Task
        ' Clearing the field also unhooks the event handlers, so nothing more arrives from the old
        ' player. Clearing _Initialised lets InitialisePlayer build a fresh one. The work is
        ' synchronous, so the returned task is already complete.
        If _SinglePlayer IsNot Nothing Then _SinglePlayer.TerminatePlayer()
        _SinglePlayer = Nothing
        _Initialised = False
        Return Task.CompletedTask
    End Function
#End Region

#Region "Volume"
    Public Overrides Property DefaultVolume As Single
        Get
            Return MyBase.DefaultVolume
        End Get
        Set(value As Single)
            ' The value is kept in the base and pushed to the single player, so a player made
            ' later still starts from it through InitialisePlayer.
            MyBase.DefaultVolume = value
            If _SinglePlayer IsNot Nothing Then _SinglePlayer.DefaultVolume = value
        End Set
    End Property

    Public Overrides Property CurrentVolume As Single
        Get
            ' With no single player the default volume is reported, and a value set then is
            ' ignored.
            Return If(_SinglePlayer Is Nothing, _DefaultVolume, _SinglePlayer.CurrentVolume)
        End Get
        Set(value As Single)
            If _SinglePlayer IsNot Nothing Then _SinglePlayer.CurrentVolume = value
        End Set
    End Property

    Public Overrides Function AddOrUpdateVolumeChangeAsync(change As VolumeChange) As Task(Of Boolean)
        ' AndAlso short-circuits, so with no player the result is False and the call is never
        ' made.
        Return Task.FromResult(_SinglePlayer IsNot Nothing AndAlso _SinglePlayer.AddVolumeChange(change))
    End Function

    Public Overrides Function RemoveVolumeChangeAsync(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
        Return Task.FromResult(_SinglePlayer IsNot Nothing AndAlso _SinglePlayer.RemoveVolumeChange(changeReference))
    End Function

    Public Overrides Function GetVolumeChangeReferencesAsync() As Task(Of List(Of Integer))
        ' With no player the task's result is Nothing, not an empty list, so callers must check
        ' for it.
        Return Task.FromResult(_SinglePlayer?.GetVolumeChangeReferences())
    End Function

    Public Overrides Function GetVolumeChangesAsync() As Task(Of List(Of VolumeChange))
        Return Task.FromResult(_SinglePlayer?.GetVolumeChanges())
    End Function

    Public Overrides Function AddPositionNotificationAsync(position As AudioPlayer.PositionNotification) As Task(Of Boolean)
        Return Task.FromResult(_SinglePlayer IsNot Nothing AndAlso _SinglePlayer.AddPositionNotification(position))
    End Function

    Public Overrides Function RemovePositionNotificationAsync(notifyReference As Long, userData As Long) As Task(Of Boolean)
        Return Task.FromResult(_SinglePlayer IsNot Nothing AndAlso _SinglePlayer.RemovePositionNotification(notifyReference, userData))
    End Function

    Public Overrides Async Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)
        If _SinglePlayer Is Nothing Then Return False
        Return Await _SinglePlayer.CompleteActiveLoopAsync(jumpToLoopEnd)
    End Function
#End Region

#Region "Cue and play"
    ''' <summary>
    ''' Asks the preview handlers first; True when one of them took the action over.
    ''' </summary>
    Private Function PreviewHandled(action As MediaPlayerState.PlayerEventArgs.ActionEnum, item As MediaItem, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean
        ' The args carry the current play mode and log reference. A handler sets Handled to take
        ' the action over, and the callers then stop and return False without touching the single
        ' player.
        Dim args As New MediaPlayerState.PlayerEventArgs(action, item, _State.PlayMode, actionSource) With {.LogReference = LogReference}
        TriggerPreviewActionEvent(Me, args)
        Return args.Handled
    End Function

    ''' <summary>
    ''' Closes whatever is loaded, then opens and cues the item in the given mode.
    ''' </summary>
    Private Async Function CueAsync(newMediaItem As MediaItem, params As ItemParams, playMode As MediaPlayerState.PlayModeEnum, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum) As Task(Of Boolean)
        If newMediaItem Is Nothing OrElse _SinglePlayer Is Nothing Then Return False
        If params Is Nothing Then params = New ItemParams
        ' The preview is asked before anything is closed, so a handled cue leaves the loaded item
        ' as it was.
        If PreviewHandled(MediaPlayerState.PlayerEventArgs.ActionEnum.Cue, newMediaItem, params.ActionSource) Then Return False
        Dim itemToPlay As MediaItem = newMediaItem

        ' The flag spans the close and the cue. Finally clears it on every exit, including the
        ' early False return and any exception.
        IsSlowAsyncActionActive = True
        Try
            ' The close is awaited before SetReferences, so events raised while the old item
            ' closes still see the old references.
            If _State.HasContent Then Await CloseItemAsync(params.ActionSource)
            SetReferences(params.PlayMediaSource, params.LogReference, params.SchedulerReference, PositionIndex)
            _State.PlayMode = playMode
            _State.MediaSegmentToPlay = segment
            MediaSegmentType = segmentType
            ' A negative StartVolume means "use the default": -1 gives _DefaultVolume, while 0.5
            ' stays 0.5.
            Dim startVolume As Single = If(params.StartVolume < 0, _DefaultVolume, params.StartVolume)
            ' If the cue fails, the previous item is already closed and the play mode and segment
            ' are already set, yet False is returned and no change event is raised.
            If Not Await _SinglePlayer.CueNewItemAsync(itemToPlay, New CueNewItemParams(startVolume, 1.0!, True), params.ActionSource) Then Return False
            TriggerMediaItemChangedEvent()
            Return True
        Finally
            IsSlowAsyncActionActive = False
        End Try
    End Function

    ''' <summary>
    ''' A media list item (list, rotator, random list) is first resolved to what plays now: one
    ''' item is cued as it is, several are cued as a list.
    ''' </summary>
    Public Overrides Async Function CueItemAsync(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        If newMediaItem Is Nothing Then Return False
        Select Case newMediaItem.ContentType
            Case MediaItem.ContentTypesEnum.MediaListAll, MediaItem.ContentTypesEnum.MediaListRotate, MediaItem.ContentTypesEnum.MediaListRandom
                ' The list is resolved for the current UTC time. An ItemsList result is cued entry
                ' by entry in list mode; otherwise the single ItemToPlay is cued, and if that is
                ' Nothing CueAsync returns False.
                Dim resolved = MediaEngCoreShared.ResolveActualMediaToPlay(newMediaItem, Date.UtcNow, 0)
                If resolved.ItemsList IsNot Nothing Then Return Await CueListAsync(resolved.ItemsList, params)
                newMediaItem = resolved.ItemToPlay
        End Select
        ' Cueing a single item ends list mode, but _MediaList is not cleared here.
        ListMode = False
        Return Await CueAsync(newMediaItem, params, MediaPlayerState.PlayModeEnum.PlayAll, Nothing, MediaPlayerState.SegmentTypeEnum.None)
    End Function

    Public Overrides Async Function PlayItemAsync(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        ' The item plays only if the cue succeeded. With no params the action source defaults to
        ' System.
        Return Await CueItemAsync(newMediaItem, params) AndAlso Await PlayAsync(If(params?.ActionSource, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System))
    End Function

    Public Overrides Function CueItemSegmentAsync(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        ' Without a segment the whole item is cued, list types included. With a segment, list
        ' types are not resolved.
        If segment Is Nothing Then Return CueItemAsync(newMediaItem, params)
        ListMode = False
        Return CueAsync(newMediaItem, params, MediaPlayerState.PlayModeEnum.PlaySegment, segment, segmentType)
    End Function

    Public Overrides Async Function PlayItemSegmentAsync(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        Return Await CueItemSegmentAsync(newMediaItem, segment, segmentType, params) AndAlso Await PlayAsync(If(params?.ActionSource, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System))
    End Function

    Public Overrides Async Function ReCueAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        If _SinglePlayer Is Nothing Then Return False
        Return Await _SinglePlayer.ReCueAsync(actionSource)
    End Function

    ''' <summary>
    ''' Plays the cued item; the first play of an item records its start and calls OnFirstPlay.
    ''' </summary>
    Public Overrides Async Function PlayAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        ' The preview runs only once there is content, and only after the single player's play
        ' succeeds is the first start recorded.
        If _SinglePlayer Is Nothing OrElse Not _State.HasContent Then Return False
        If PreviewHandled(MediaPlayerState.PlayerEventArgs.ActionEnum.Play, _State.MediaItem, actionSource) Then Return False
        If Not Await _SinglePlayer.PlayAsync(actionSource) Then Return False
        ' A Date compared with Nothing tests for the default value, so only the first successful
        ' play of an item sets the start. Resuming after a pause keeps it, so the play log is
        ' measured from the first play.
        If FirstPlayStartDate = Nothing Then
            FirstPlayStartDate = Date.UtcNow
            ' OnFirstPlay is called only when a handler is assigned.
            OnFirstPlay?.Invoke(Me, _State.MediaItem)
        End If
        Return True
    End Function

    Public Overrides Async Function PauseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        If _SinglePlayer Is Nothing OrElse Not _State.HasContent Then Return False
        If PreviewHandled(MediaPlayerState.PlayerEventArgs.ActionEnum.Pausing, _State.MediaItem, actionSource) Then Return False
        Return Await _SinglePlayer.PauseAsync(actionSource)
    End Function

    Public Overrides Async Function CloseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        If _SinglePlayer Is Nothing OrElse Not _State.HasContent Then Return False
        If PreviewHandled(MediaPlayerState.PlayerEventArgs.ActionEnum.Closing, _State.MediaItem, actionSource) Then Return False
        ' An explicit close ends any list, so the play log made at Closing records ListMode as
        ' False. _ListIndex and _ListParams are left as they are.
        ListMode = False
        _MediaList = Nothing
        IsSlowAsyncActionActive = True
        Try
            Return Await CloseItemAsync(actionSource)
        Finally
            IsSlowAsyncActionActive = False
        End Try
    End Function

    ''' <summary>
    ''' No preview check and no list reset here. Callers must have checked that _SinglePlayer is not
    ''' Nothing.
    ''' </summary>
    Private Function CloseItemAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
        Return _SinglePlayer.CloseAsync(True, actionSource)
    End Function
#End Region

#Region "Seek"
    ''' <summary>
    ''' The span a relative seek is measured in: the segment in segment mode, else the item's
    ''' playable length.
    ''' </summary>
    Private Function PlayRange() As MediaTiming
        ' Example: with a segment starting at 10 s and lasting 20 s, a 50% relative seek goes to
        ' 10 s + 10 s = 20 s into the file. Without a segment the item's MediaLength is used, and
        ' with no item the result is Nothing.
        If _State.PlayMode = MediaPlayerState.PlayModeEnum.PlaySegment AndAlso _State.MediaSegmentToPlay IsNot Nothing Then Return _State.MediaSegmentToPlay
        Return _State.MediaItem?.MediaLength
    End Function

    Public Overrides Async Function SeekActualPositionAsync(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        If _SinglePlayer Is Nothing Then Return False
        ' The position is absolute within the file, not relative to the play range.
        Return Await _SinglePlayer.SeekAsync(newPosition, actionSource)
    End Function

    Public Overrides Function SeekActualPercentAsync(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        If _State.MediaItem Is Nothing Then Return Task.FromResult(False)
        ' This uses the item's TotalLength, not the play range: 50% of a 3-minute item is 90 s.
        ' CLng rounds the tick count to a whole number.
        Return SeekActualPositionAsync(TimeSpan.FromTicks(CLng(_State.MediaItem.TotalLength.Ticks * seekPercentage / 100)), actionSource)
    End Function

    ''' <summary>
    ''' Seeks to a position measured from the start of the play range.
    ''' </summary>
    Public Overrides Function SeekPositionAsync(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Dim range As MediaTiming = PlayRange()
        If range Is Nothing Then Return Task.FromResult(False)
        ' Example: a range starting at 5 s plus 2 s seeks to 7 s. There is no clamp to the range
        ' end here.
        Return SeekActualPositionAsync(range.Start + newPosition, actionSource)
    End Function

    Public Overrides Function SeekPercentAsync(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Dim range As MediaTiming = PlayRange()
        If range Is Nothing Then Return Task.FromResult(False)
        ' With no range, for example when nothing is loaded, the seek is refused with False.
        Return SeekActualPositionAsync(range.Start + TimeSpan.FromTicks(CLng(range.Length.Ticks * seekPercentage / 100)), actionSource)
    End Function

    Public Overrides Async Function SeekItemAsync(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        ' The seek runs only if the cue succeeded and nothing is played. CueItemAsync cues the
        ' whole item, so the position is measured from the start of MediaLength.
        Return Await CueItemAsync(newMediaItem, params) AndAlso Await SeekPositionAsync(newPosition, If(params?.ActionSource, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System))
    End Function
#End Region

#Region "Media lists"
    ''' <summary>
    ''' The list being played while in list mode, or Nothing when there is none.
    ''' </summary>
    Private _MediaList As MediaList
    ''' <summary>
    ''' The index of the cued entry, or -1 when no entry is cued.
    ''' </summary>
    Private _ListIndex As Integer = -1
    ''' <summary>
    ''' These params are reused for every later entry, so each entry gets the same references, start
    ''' volume and action source.
    ''' </summary>
    Private _ListParams As ItemParams

    Public Overrides ReadOnly Property ListHookMode As Boolean
        Get
            ' False when no list is held.
            Return _MediaList IsNot Nothing AndAlso _MediaList.HookMode
        End Get
    End Property

    ''' <summary>
    ''' Cues the first entry of the list; when an entry ends the next one plays (pauses stop the
    ''' list, cued at the next entry).
    ''' </summary>
    Public Overrides Async Function CueListAsync(mediaList As MediaList, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        ' An empty list is refused. Only the first entry is cued and nothing plays, even if that
        ' entry is marked as a pause.
        If mediaList Is Nothing OrElse mediaList.Items.Count = 0 Then Return False
        If Not Await CueAsync(mediaList.Items(0).MediaItem, params, MediaPlayerState.PlayModeEnum.PlayAll, Nothing, MediaPlayerState.SegmentTypeEnum.None) Then Return False
        ' The list fields are set only after the first entry cues, so a failed cue leaves them as
        ' they were.
        _MediaList = mediaList
        _ListParams = params
        _ListIndex = 0
        ListMode = True
        UpdateListSummary()
        Return True
    End Function

    Public Overrides Function ListClearItemsAsync() As Task
        ' The item now loaded goes on playing, but with _MediaList cleared, its end closes the
        ' player instead of moving on.
        _MediaList?.ClearItems()
        InitialiseListPlayer()
        Return Task.CompletedTask
    End Function

    Private Sub UpdateListSummary()
        ' The count shown is 1-based: index 0 of a three-entry list gives "List Item 1 of 3".
        _State.ListPlaySummary = $"List Item {_ListIndex + 1} of {_MediaList.Items.Count}"
        TriggerActionEvent(Me, New MediaPlayerState.PlayerListItemChangedEventArgs(_MediaList.Items(_ListIndex), _ListIndex, _MediaList.Items.Count, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) With {.LogReference = LogReference})
    End Sub

    ''' <summary>
    ''' The item ended: in list mode the next entry is cued (and played unless it is a pause);
    ''' otherwise, or at the end of the list, the player closes.
    ''' </summary>
    Private Async Sub _SinglePlayer_EndReachedEvent(sender As MediaSinglePlayerBase, e As EventArgs) Handles _SinglePlayer.EndReachedEvent
        ' As an Async Sub, this handler returns control to the single player at its first Await,
        ' without waiting for the next cue to finish.
        If ListMode AndAlso _MediaList IsNot Nothing Then
            ' The finished entry's index is reported before the list moves on.
            TriggerActionEvent(Me, New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.PlayingListItemFinished, _ListIndex, _State.MediaItem, MediaPlayerState.PlayModeEnum.PlayAll, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System))
            Dim nextIndex As Integer = _ListIndex + 1
            ' The list is held locally, and _MediaList and ListMode are set again after the cue,
            ' so the list goes on even if closing the finished item during CueAsync changed those
            ' fields.
            Dim list As MediaList = _MediaList
            If nextIndex < list.Items.Count AndAlso Await CueAsync(list.Items(nextIndex).MediaItem, _ListParams, MediaPlayerState.PlayModeEnum.PlayAll, Nothing, MediaPlayerState.SegmentTypeEnum.None) Then
                _MediaList = list
                _ListIndex = nextIndex
                ListMode = True
                UpdateListSummary()
                ' A pause entry is cued but not played, and the list waits there. When it is
                ' played and reaches its end, this handler continues with the entry after it.
                ' HasFlag also matches flags combined with Pause.
                If Not list.Items(nextIndex).ListItemType.HasFlag(MediaListItem.ListItemTypeEnum.Pause) Then Await PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
                Return
            End If
        End If
        ' This runs outside list mode, after the last entry (index 2 of 3 gives nextIndex 3, which
        ' is not below 3), or when the next cue fails. CloseAsync still asks the preview handlers
        ' and needs content.
        Await CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
    End Sub
#End Region

#Region "Single player events"
    ''' <summary>
    ''' Passes the single player's actions on. At Closing a play log is made for an item that
    ''' played; at Closed the play details are cleared.
    ''' </summary>
    Private Sub _SinglePlayer_ActionEvent(sender As MediaSinglePlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _SinglePlayer.ActionEvent
        ' Every forwarded event is stamped with this player's references, whatever the single
        ' player put in them.
        e.LogReference = LogReference
        e.ExtSchedulerReference = ExtSchedulerReference
        e.PlayMediaSource = PlayMediaSource
        Select Case e.Action
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closing
                ' The start is set only by a successful play, so an item that was cued but never
                ' played yields no play log.
                If FirstPlayStartDate > Nothing AndAlso e.MediaItem IsNot Nothing Then RaiseEvent ItemPlayLogAvailableEvent(CreatePlayLog(e.MediaItem))
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.LoopActivated, MediaPlayerState.PlayerEventArgs.ActionEnum.LoopRestarted
                ' NewValue is a 1-based loop number: 2 selects Loops(1). A value of 0 or past the
                ' end leaves ActiveLoop unchanged, but the done count is still taken from
                ' NewValue2.
                If e.NewValue > 0 AndAlso e.MediaItem IsNot Nothing AndAlso e.NewValue <= e.MediaItem.Loops.Count Then _State.ActiveLoop = e.MediaItem.Loops(CInt(e.NewValue - 1))
                _State.ActiveLoopDoneCount = CInt(e.NewValue2)
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.LoopCompleted, MediaPlayerState.PlayerEventArgs.ActionEnum.LoopDiscarded
                _State.ActiveLoop = Nothing
                ' A count of -1 marks that no loop is active.
                _State.ActiveLoopDoneCount = -1
        End Select
        ' Events are forwarded after the loop state is updated, so handlers see the new loop.
        TriggerActionEvent(Me, e)
        If e.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.Closed Then
            ' The reset comes after forwarding, so handlers of Closed still see the play details.
            ResetAfterClose()
            TriggerMediaItemChangedEvent()
        End If
    End Sub

    ''' <summary>
    ''' The play log of an item closing now: when and how long it played, and how.
    ''' </summary>
    Private Function CreatePlayLog(playedItem As MediaItem) As PlayLogItem
        ' The duration is wall-clock time since the first play, so time spent paused is included.
        Return New PlayLogItem(playedItem) With {
            .StartDateTimeUtc = FirstPlayStartDate,
            .EndDateTimeUtc = Date.UtcNow,
            .PlayedDuration = Date.UtcNow - FirstPlayStartDate,
            .PlayRate = _State.PlayRate,
            .PlayerNumber = Reference,
            .ListMode = ListMode,
            .PlayMode = _State.PlayMode,
            .SegmentType = MediaSegmentType,
            .PreviewMode = PreviewMode,
            .PositionIndex = PositionIndex,
            .LogReference = LogReference,
            .ExtSchedulerReference = ExtSchedulerReference}
    End Function

    Private Sub _SinglePlayer_CurrentVolumeChangedEvent(sender As MediaSinglePlayerBase, newVolume As Single) Handles _SinglePlayer.CurrentVolumeChangedEvent
        ' The new volume is not stored here. Listeners re-read CurrentVolume, which comes from the
        ' single player.
        NotifyPropertyChanged("CurrentVolume")
    End Sub

    Private Sub _SinglePlayer_LevelsChangedEvent(sender As MediaSinglePlayerBase, levels As Multimedia5.LevelsStructure) Handles _SinglePlayer.LevelsChangedEvent
        CurrentLevels = levels
    End Sub

    Private Sub _SinglePlayer_VolumeChangedNotificationEvent(sender As MediaSinglePlayerBase, e As AudioPlayer.VolumeNotifyEventArgs) Handles _SinglePlayer.VolumeChangedNotificationEvent
        TriggerVolumeChangedNotification(e)
    End Sub

    Private Sub _SinglePlayer_PlayerErrorEvent(sender As MediaSinglePlayerBase, e As AudioPlayer.PlayerErrorEventArgs) Handles _SinglePlayer.PlayerErrorEvent
        ' e may be Nothing, and then no detail text is passed.
        ReportError($"playing in player {Reference}", e?.ToString, True)
    End Sub

    ''' <summary>
    ''' The positions go to the state's handlers as the played position changes.
    ''' </summary>
    Private Sub _State_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _StateEvents.PropertyChanged
        ' Only changes to PlayedTimeActual are passed on. The remaining time and percent are read
        ' from the state at the same moment.
        If e.PropertyName = "PlayedTimeActual" Then
            TriggerActualPositionChangedEvent(New AudioPlayer.PositionChangedEventArgs(_State.PlayedTimeActual, _State.RemainingTimeActual, _State.OverallPercentPlayedActual))
        End If
    End Sub
    ''' <summary>
    ''' This holds the same object as State, assigned in the constructor, so that its
    ''' PropertyChanged can be handled.
    ''' </summary>
    Private WithEvents _StateEvents As MediaPlayerState
#End Region

End Class
