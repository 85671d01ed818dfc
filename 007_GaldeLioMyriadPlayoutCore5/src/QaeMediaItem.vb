' Binds a media-type log item to one of the media engine's players and drives that player for the
' playout engine. Cueing reuses the attached player if it still holds this media; otherwise it
' finds a free player and cues a single item or a media list on it. Attaching the player through
' the MediaPlayer setter hooks its events, and those events feed position display, pause state and
' the requests to cue or start the next item. UpdateVolumeChanges turns the log item's volume
' points, intro ducking under a secondary item and the auto-fade or force-fade settings into
' volume changes on the player. It returns early without a player, so every path calls it after
' the player is attached.
Imports Newtonsoft.Json

Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.Common5
Imports GaldeLio.SmoothStream5
Imports GaldeLio.Common5.General
Imports GaldeLio.Common5.GeneralWpf.PropertySupport
Imports GaldeLio.MyriadEngineShared
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports System.ServiceModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.Runtime.Serialization

''' <summary>
''' Serialized under the data contract name qaeMediaItem; both constructors mark the item as having
''' a player caption.
''' </summary>
<DataContract(Name:="qaeMediaItem")>
Public Class QaeMediaItem
    Inherits QaeBaseItem

    ''' <summary>
    ''' Parameterless constructor with no log item and no engine, unlike the one below.
    ''' </summary>
    Sub New()
        MyBase.New(QaeItemTypeEnum.MediaItem, Nothing, Nothing)
        _HasPlayerCaption = True
    End Sub
    Sub New(ByVal logItem As LogItem, ByVal qae As QnxtAudioEngine)
        MyBase.New(QaeItemTypeEnum.MediaItem, logItem, qae)
        _HasPlayerCaption = True
    End Sub


#Region "Property Support"

    ''' <summary>
    ''' Clearing the player through the property also removes all six event handlers, so a completed
    ''' item stops reacting to the player's later events.
    ''' </summary>
    Protected Friend Overrides Sub DoCompletedWork()
        MediaPlayer = Nothing
    End Sub

    ''' <summary>
    ''' After the base check passes, an item with a media list matches only if the incoming list has
    ''' the same count, and at every index the same list item type and the same media id (a missing
    ''' media item must be missing on both sides). Example: current list of two entries against an
    ''' incoming list of one returns False on the count. Without a media list, only the media ids
    ''' are compared and the incoming item's list is ignored.
    ''' </summary>
    Friend Overrides Function IsSameItem(item As LogItem, sweptItem As LogItem) As Boolean

        If MyBase.IsSameItem(item, sweptItem) = False Then
            Return False
        End If

        If Not _LogItem.MediaList Is Nothing Then
            With _LogItem.MediaList
                If item.MediaList Is Nothing Then
                    Return False
                End If


                If item.MediaList.Items.Count <> .Items.Count Then
                    Return False
                End If

                For i As Integer = 0 To .Items.Count - 1
                    With .Items(i)
                        If item.MediaList.Items(i).ListItemType <> .ListItemType Then Return False

                        If .MediaItem Is Nothing Then
                            If Not item.MediaList.Items(i).MediaItem Is Nothing Then Return False
                        Else
                            If item.MediaList.Items(i).MediaItem Is Nothing OrElse Not .MediaItem.MediaId.Equals(item.MediaList.Items(i).MediaItem.MediaId) Then Return False
                        End If
                    End With

                Next
            End With

            Return True

        Else

            Return _LogItem.MediaId.Equals(item.MediaId)
        End If


    End Function

    ''' <summary>
    ''' Returns False for null or non-media item types, otherwise True. If the attached player holds
    ''' neither this media id nor a match on the reference with media id 0, the log item is replaced
    ''' and re-cued. Otherwise only timing and volume fields are copied so the cued player is kept.
    ''' Both paths then refresh timing overrides and volume changes.
    ''' </summary>
    Protected Friend Overrides Function UpdateItem(ByVal item As LogItem) As Boolean
        If item Is Nothing Then Return False

        With item
            If IsMyriadTypeMediaItem(.ItemType) = False Then Return False

            If _MediaPlayer IsNot Nothing AndAlso
                    _MediaPlayer.IsSameMediaId(.MediaId, .Reference) = False AndAlso
                    _MediaPlayer.IsSameMediaId(0, .Reference) = False Then
                LogItem = item

                ' Re-cueing at the current level finds the mismatched player in DoCueWork, which
                ' closes and detaches it before looking for a new one.
                DoCueWork(CueLevel)
            Else
                ' Only these five fields are carried over; the rest of the existing log item stays
                ' as first cued.
                LogItem.ChainType = item.ChainType
                LogItem.ParentSectionHourMode = item.ParentSectionHourMode
                LogItem.ExtroOffset = item.ExtroOffset

                LogItem.VolumePoints = item.VolumePoints

                LogItem.StartOffset = item.StartOffset
            End If
            ' Runs after the fields are copied so the extro offset and volume points just set are
            ' what reach the player.
            UpdateTimingOverrides()
            UpdateVolumeChanges()


        End With

        Return True
    End Function

    ''' <summary>
    ''' Resets the player's extro offset to zero and removes the five engine-managed volume changes.
    ''' The player keeps its content without this item's trim, ducks and fades. Changes built from
    ''' the log item's own volume points stay in place.
    ''' </summary>
    Protected Overrides Sub DoPrepareQaeShutdownWork()
        If _MediaPlayer IsNot Nothing Then
            With _MediaPlayer
                If .State.MediaItem IsNot Nothing Then
                    .State.SetExtroOffset(TimeSpan.Zero)

                    .RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.IntroduckStart)
                    .RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.IntroduckEnd)
                    .RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.AutoHook)
                    .RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.ForceFade)
                    .RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.AutoFade)

                End If
            End With
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Assigning this field directly skips the event wiring done in the property setter, so code
    ''' that swaps players goes through MediaPlayer.
    ''' </summary>
    Protected _MediaPlayer As MediaPlayerBase
    Public Property MediaPlayer As MediaPlayerBase
        Get
            Return _MediaPlayer
        End Get
        Private Set(value As MediaPlayerBase)
            ' Acts only when the player differs. It unhooks the six handlers from the old player,
            ' ignoring any error there, then stores the new one and hooks the same six. It then
            ' notifies both properties, since PlayerCaption is read from the player.
            If _MediaPlayer Is Nothing OrElse Not _MediaPlayer.Equals(value) Then
                With _MediaPlayer
                    If _MediaPlayer IsNot Nothing Then
                        Try
                            RemoveHandler .PreviewActionEvent, AddressOf _MediaPlayer_PreviewActionEvent
                            RemoveHandler .ActionEvent, AddressOf _MediaPlayer_ActionEvent
                            RemoveHandler .VolumeChangedNotificationEvent, AddressOf _MediaPlayer_VolumeChangedNotificationEvent

                            RemoveHandler .FadingOutEvent, AddressOf _MediaPlayer_FadingOutEvent
                            RemoveHandler .FadingOutNotificationEvent, AddressOf _MediaPlayer_FadingOutNotificationEvent

                            RemoveHandler .ActualPositionChangedEvent, AddressOf _MediaPlayer_PositionChangedActual
                        Catch ex As Exception

                        End Try
                    End If
                End With

                _MediaPlayer = value

                If value IsNot Nothing Then
                    With value
                        AddHandler .PreviewActionEvent, AddressOf _MediaPlayer_PreviewActionEvent
                        AddHandler .ActionEvent, AddressOf _MediaPlayer_ActionEvent
                        AddHandler .VolumeChangedNotificationEvent, AddressOf _MediaPlayer_VolumeChangedNotificationEvent
                        AddHandler .FadingOutEvent, AddressOf _MediaPlayer_FadingOutEvent
                        AddHandler .FadingOutNotificationEvent, AddressOf _MediaPlayer_FadingOutNotificationEvent
                        AddHandler .ActualPositionChangedEvent, AddressOf _MediaPlayer_PositionChangedActual
                    End With
                End If

                NotifyPropertyChanged("MediaPlayer")
                NotifyPropertyChanged("PlayerCaption")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property HasPlayerCaption As Boolean
        Get
            Return _HasPlayerCaption
        End Get
    End Property

    Public Overrides ReadOnly Property PlayerCaption As String
        Get
            ' A dash is shown when no player is attached.
            If _MediaPlayer Is Nothing Then Return "-" Else Return _MediaPlayer.Settings.Caption
        End Get
    End Property

#Region "MediaSink Event handlers and delegates"

    ''' <summary>
    ''' Of all volume-change notifications, only an AutoFade change that carries the Notified flag
    ''' and reports Finished asks the engine to start the next item. This is the fade built in
    ''' UpdateVolumeChanges with FadeFirePercent as its notify volume.
    ''' </summary>
    Private Sub _MediaPlayer_VolumeChangedNotificationEvent(ByVal sender As MediaPlayerBase, ByVal e As AudioPlayer.VolumeNotifyEventArgs)
        If e Is Nothing OrElse e.ChangeItem Is Nothing Then Return

        With e.ChangeItem
            Select Case .Reference
                Case MediaPlayerState.VolumeChangeReasonEnum.AutoFade
                    If .Notified Then
                        Select Case e.NotifyType
                            Case AudioPlayer.VolumeNotifyEventArgs.NotificationTypeEnum.Finished
                                StartNextItemNeeded(StartNextItemNeededReasonEnum.AutoFadeReachedNotify)
                        End Select
                    End If
            End Select
        End With
    End Sub

#Region "Fading start/complete"
    ''' <summary>
    ''' The start of a fade-out asks for the next item to be cued; the later notification below asks
    ''' for it to start.
    ''' </summary>
    Private Sub _MediaPlayer_FadingOutEvent(ByVal sender As MediaPlayerBase, ByVal fadingOut As Boolean)
        If fadingOut Then
            CueNextItemNeeded(CueNextItemNeededReasonEnum.FadingOut)
        End If
    End Sub

    Private Sub _MediaPlayer_FadingOutNotificationEvent(ByVal sender As MediaPlayerBase, ByVal notified As Boolean)
        If notified Then
            StartNextItemNeeded(StartNextItemNeededReasonEnum.FadeOutReachedNotify)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Ignores events from any player other than the attached one, and items without a media item.
    ''' Remaining section seconds count down to the intro end in Talk or Intro, and to the extro in
    ''' NearExtro or InsideExtro; elsewhere they are zero. Example: 7.2 s played with the intro
    ''' ending at 12 s gives Ceiling(4.8) = 5.
    ''' </summary>
    Private Sub _MediaPlayer_PositionChangedActual(ByVal sender As MediaPlayerBase, ByVal e As AudioPlayer.PositionChangedEventArgs)
        If _LogItem Is Nothing OrElse sender Is Nothing Then Return

        With _LogItem
            Dim playedTs As TimeSpan = e.PlayedTime
            Dim remainOverallTs As TimeSpan = sender.State.RemainingTimeToExtro

            If sender Is _MediaPlayer AndAlso .MediaItem IsNot Nothing Then
                Dim remainingSectionSeconds As Integer = 0

                Select Case sender.State.CurrentSection
                    Case MediaPlayerState.CurrentSectionEnum.Talk, MediaPlayerState.CurrentSectionEnum.Intro
                        remainingSectionSeconds = CInt(Math.Ceiling((.MediaItem.Intro.End - e.PlayedTime).TotalSeconds))
                    Case MediaPlayerState.CurrentSectionEnum.NearExtro,
                         MediaPlayerState.CurrentSectionEnum.InsideExtro

                        remainingSectionSeconds = CInt(Math.Ceiling(remainOverallTs.TotalSeconds))

                    Case Else
                        remainingSectionSeconds = 0
                End Select

                With sender.State
                    ' The remaining time to extro goes in second and the player's overall
                    ' remaining time third, the same order ForcePlayedPositions uses.
                    SetPlayedPositions(playedTs, remainOverallTs, e.RemainingTime, .CurrentSection, .SectionPercentPlayed, remainingSectionSeconds)
                End With

            End If
        End With

    End Sub

    ''' <summary>
    ''' A Play pressed in the UI on an item that has neither started nor is starting is marked
    ''' handled. The start is then routed through the engine with the Player reason instead.
    ''' </summary>
    Private Sub _MediaPlayer_PreviewActionEvent(ByVal sender As MediaPlayerBase, ByVal e As MediaPlayerState.PlayerEventArgs)
        With e
            If .Action = MediaPlayerState.PlayerEventArgs.ActionEnum.Play AndAlso .ActionSource = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Ui AndAlso HasStarted = QaeItemHasStartedEnum.NotStarted AndAlso _IsStarting = False Then
                .Handled = True

                TriggerRequestToBePlayedAsync(QnxtAudioEngine.QaeGoReasonEnum.Player)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Only the attached player's events count. Closed on a started item completes it; on an
    ''' unstarted item it drops back to PartCued so it can be cued again. Either way the player is
    ''' detached. Playing, Pausing and Paused keep IsPaused in step with the player's status.
    ''' </summary>
    Private Sub _MediaPlayer_ActionEvent(ByVal sender As MediaPlayerBase, ByVal e As MediaPlayerState.PlayerEventArgs)

        If sender Is _MediaPlayer Then
            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                    Append(String.Format("QaeMediaItem.MediaPlayer.Action(Closing) (ID:{0}) event received", MediaId), DebugMode.Normal)
                    If HasStarted <> QaeItemHasStartedEnum.NotStarted Then
                        SetItemCompleted()
                    Else
                        CueLevel = CueLevelEnum.PartCued
                    End If

                    If sender Is _MediaPlayer Then
                        MediaPlayer = Nothing

                    End If

                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Playing, MediaPlayerState.PlayerEventArgs.ActionEnum.Pausing, MediaPlayerState.PlayerEventArgs.ActionEnum.Paused
                    Append(String.Format("QaeMediaItem.MediaPlayer.Action({0}) (ID:{1}) event received", e.Action.ToString, MediaId), DebugMode.Normal)
                    If sender Is _MediaPlayer Then
                        IsPaused = sender.State.Status = MediaPlayerState.StatusEnum.Pausing Or sender.State.Status = MediaPlayerState.StatusEnum.Paused
                    End If
            End Select
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Takes over a player that is already running. Null or closed players are refused. The start
    ''' time is backdated by the reported played time: a player reporting 30 s played gives a start
    ''' 30 s before now. After attaching, a position update is pushed at once from the player's
    ''' actual state, so the display does not wait for the next position event. The item is then
    ''' marked fully started and its volume changes are rebuilt.
    ''' </summary>
    Public Sub AdoptPlayer(ByVal adoptMediaPlayer As MediaPlayerBase)
        EnterMethod()
        If adoptMediaPlayer Is Nothing Then ExitMethod("No mediaPlayer supplied to adopt") : Return

        With adoptMediaPlayer.State
            If .Status = MediaPlayerState.StatusEnum.Closed Then ExitMethod("MediaPlayer is closed") : Return

            CueLevel = CueLevelEnum.FullyCued
            StartDateTimeUtc = Date.UtcNow - adoptMediaPlayer.State.PlayedTimeReported
            MediaPlayer = adoptMediaPlayer
            ' Calls the position handler directly with a position built from the player's actual
            ' played, remaining and percent values.
            _MediaPlayer_PositionChangedActual(_MediaPlayer, New AudioPlayer.PositionChangedEventArgs(.PlayedTimeActual, .RemainingTimeActual, .OverallPercentPlayedActual))
            IsPaused = .Status = MediaPlayerState.StatusEnum.Pausing Or .Status = MediaPlayerState.StatusEnum.Paused

        End With
        HasStarted = QaeItemHasStartedEnum.FullyStarted
        UpdateVolumeChanges()

        ExitMethod("Completed.")

    End Sub

    ''' <summary>
    ''' AdoptPlayer on the thread pool, for the engine's asynchronous start
    ''' </summary>
    Public Function AdoptPlayerAsync(ByVal adoptMediaPlayer As MediaPlayerBase) As Task
        ' Any exception from AdoptPlayer is captured in the returned task rather than thrown to
        ' the caller.
        Return Task.Run(Sub() AdoptPlayer(adoptMediaPlayer))
    End Function

    ''' <summary>
    ''' Needs both a player and the parent engine. It has three stages: the log item's volume points
    ''' become ramps on the player, intro ducking is added or removed for a secondary item, and then
    ''' the ending is handled. The ending is an ending duck point, an auto fade in AAuto mode, or a
    ''' force-fade calculation under the station's auto-trim rules. The last two stages run only
    ''' when the player has content.
    ''' </summary>
    Public Overrides Sub UpdateVolumeChanges()

        If _MediaPlayer Is Nothing OrElse _ParentQae Is Nothing Then Return

        With _MediaPlayer
            If _LogItem.VolumePoints IsNot Nothing AndAlso _
                    _LogItem.VolumePoints.Count > 0 Then
                ' Works on a copy so the start point inserted below is not added to the log item's
                ' own list.
                Dim volumePoints As List(Of MediaVolumePoint) = New List(Of MediaVolumePoint)(_LogItem.VolumePoints)
                With volumePoints
                    ' When the first point is after zero, a Start point at the general volume is
                    ' put at zero so the span before it is covered.
                    If volumePoints(0).Position > TimeSpan.Zero Then
                        volumePoints.Insert(0, New MediaVolumePoint(MediaVolumePoint.ReferenceEnum.Start,
                                                                    TimeSpan.Zero, _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume, True))
                    End If

                    ' The starting volume is applied only before playback has begun, so a refresh
                    ' during play does not jump the current level.
                    If PlayedTime = TimeSpan.Zero Then _MediaPlayer.CurrentVolume = volumePoints(0).Volume

                    ' Each adjacent pair of points becomes one ramp keyed by the first point's
                    ' reference; the last point only ends a ramp. Example: points (0 s, 80) and (4
                    ' s, 40) give one change starting at 0 s, lasting 4 s and going from 80 to 40.
                    ' A single point at zero yields no ramp.
                    For i As Integer = 0 To volumePoints.Count - 2
                        Dim pointChange As New VolumeChange(volumePoints(i).Reference)
                        With pointChange
                            .StartTime = volumePoints(i).Position
                            .StartVolume = volumePoints(i).Volume
                            .Duration = volumePoints(i + 1).Position - volumePoints(i).Position
                            .EndVolume = volumePoints(i + 1).Volume
                        End With

                        _MediaPlayer.AddOrUpdateVolumeChange(pointChange)
                    Next

                    ' Any change on the player whose reference is not among the points is removed.
                    ' This includes engine changes such as the intro ducks and AutoFade, which the
                    ' stages below add back where they still apply.
                    Dim references As List(Of Integer) = (From e In volumePoints Select e.Reference).ToList

                    Dim knownChanges As List(Of Integer) = _MediaPlayer.GetVolumeChangeReferences
                    If knownChanges IsNot Nothing Then
                        For Each change In knownChanges
                            If Not references.Contains(change) Then
                                _MediaPlayer.RemoveVolumeChange(CType(change, MediaPlayerState.VolumeChangeReasonEnum))
                            End If
                        Next
                    End If

                End With
            Else
                ' With no volume points, only the current volume is reset to the default; existing
                ' changes on the player are left alone.
                _MediaPlayer.CurrentVolume = _MediaPlayer.DefaultVolume
            End If

            If _MediaPlayer.State.HasContent Then

                ' With a secondary item and no intro-duck point in the log, two half-second style
                ' ramps are built. One ducks from the default to the ducked volume, the other
                ' restores it. The restore starts 0.5 s before the secondary's extro start, taken
                ' from its media item or else its effective extro, offset by the secondary's start
                ' offset. Example: offset 8 s and extro start 20 s restore over 27.5 s to 28 s.
                If SecondaryQaeItem IsNot Nothing Then

                    ' Leaves the log item with an empty list rather than null, so Any can be
                    ' called on it.
                    If _LogItem.VolumePoints Is Nothing Then _LogItem.VolumePoints = New List(Of MediaVolumePoint)
                    If Not _LogItem.VolumePoints.Any(Function(v) v.IsIntroDuckPoint) Then

                        Dim introDuckStart As New VolumeChange(MediaPlayerState.VolumeChangeReasonEnum.IntroduckStart)
                        With introDuckStart
                            .StartVolume = _MediaPlayer.DefaultVolume
                            .EndVolume = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume
                            ' If the secondary plays first or starts at zero, the duck starts at
                            ' zero with no duration set here. Otherwise it runs over the 0.5 s
                            ' before the secondary starts; an 8 s offset ducks from 7.5 s to 8 s.
                            If SecondaryPlayFirst Or SecondaryStartOffset = TimeSpan.Zero Then
                                .StartTime = TimeSpan.Zero
                            Else
                                .StartTime = SecondaryStartOffset - TimeSpan.FromSeconds(0.5)
                                .Duration = TimeSpan.FromSeconds(0.5)
                            End If

                        End With

                        _MediaPlayer.AddOrUpdateVolumeChange(introDuckStart)

                        Dim introDuckEnd As New VolumeChange(MediaPlayerState.VolumeChangeReasonEnum.IntroduckEnd)
                        With introDuckEnd
                            If SecondaryQaeItem.LogItem.MediaItem IsNot Nothing Then
                                .StartTime = SecondaryStartOffset + SecondaryQaeItem.LogItem.MediaItem.Extro.Start - TimeSpan.FromSeconds(0.5)
                            Else
                                .StartTime = SecondaryStartOffset + SecondaryQaeItem.LogItem.EffectiveExtro - TimeSpan.FromSeconds(0.5)
                            End If


                            .Duration = TimeSpan.FromSeconds(0.5)
                            .StartVolume = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume
                            .EndVolume = _MediaPlayer.DefaultVolume
                        End With
                        _MediaPlayer.AddOrUpdateVolumeChange(introDuckEnd)

                    End If
                Else
                    ' Without a secondary item, leftover intro ducks are removed; only the
                    ' presence of IntroduckStart is checked before removing both.
                    Dim knownChanges As List(Of Integer) = _MediaPlayer.GetVolumeChangeReferences
                    If knownChanges IsNot Nothing AndAlso knownChanges.Contains(MediaPlayerState.VolumeChangeReasonEnum.IntroduckStart) Then
                        _MediaPlayer.RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.IntroduckStart)
                        _MediaPlayer.RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.IntroduckEnd)
                    End If
                End If

                ' When the log's own points include an ending duck, they shape the end. The auto
                ' fade is removed and any force fade is cleared.
                If _LogItem.VolumePoints IsNot Nothing AndAlso _LogItem.VolumePoints.Any(Function(v) v.IsEndingDuckPoint) Then
                    Dim knownChanges As List(Of Integer) = _MediaPlayer.GetVolumeChangeReferences
                    If knownChanges IsNot Nothing AndAlso knownChanges.Contains(MediaPlayerState.VolumeChangeReasonEnum.AutoFade) Then
                        _MediaPlayer.RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.AutoFade)
                    End If

                    ClearForceFades()

                Else
                    ' In AAuto mode with no auto-trim mode, the fade runs from the default volume
                    ' to zero over the station's fade duration. It starts at the auto-trim point
                    ' minus the pre-offset for that duration and notifies at FadeFirePercent.
                    If _ParentQae.QaeState.Mode = QaeModeEnum.AAuto And _LogItem.AutoTrimMode = LogItem.AutoTrimModeEnum.None Then
                        Dim autoFade As New VolumeChange(MediaPlayerState.VolumeChangeReasonEnum.AutoFade)
                        With autoFade
                            .Duration = _ParentQae.Log.StationSettings.Qae.PlayerFadeDuration
                            .StartTime = _LogItem.AutoTrim - _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.GetFadePreOffset(.Duration)
                            .NotifyVolume = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.FadeFirePercent
                            .StartVolume = _MediaPlayer.DefaultVolume
                            .EndVolume = 0.0F

                            ' The fade is written only if none exists or the existing one differs,
                            ' so an identical pending fade is not replaced.
                            Dim addChange As Boolean = False
                            Dim changes As List(Of VolumeChange) = _MediaPlayer.GetVolumeChanges

                            If changes Is Nothing Then
                                addChange = True
                            Else
                                Dim change As VolumeChange = changes.Where(Function(v) v.Reference = MediaPlayerState.VolumeChangeReasonEnum.AutoFade).FirstOrDefault
                                If change Is Nothing Then
                                    addChange = True
                                Else
                                    If change.IsSame(autoFade, False) = False Then

                                        addChange = True
                                    End If
                                End If
                            End If
                            If addChange Then
                                _MediaPlayer.AddOrUpdateVolumeChange(autoFade)
                            End If

                        End With
                    Else
                        ' Outside that case the auto fade is dropped. Trimmable music without its
                        ' own fade-out then goes through the station's auto-trim rules to decide
                        ' whether a force fade is set.
                        Dim knownChanges As List(Of Integer) = _MediaPlayer.GetVolumeChangeReferences
                        If knownChanges IsNot Nothing AndAlso knownChanges.Contains(MediaPlayerState.VolumeChangeReasonEnum.AutoFade) Then
                            _MediaPlayer.RemoveVolumeChange(MediaPlayerState.VolumeChangeReasonEnum.AutoFade)
                        End If
                        If _LogItem.IsTrimmable And Not _LogItem.HasFadeOut And _LogItem.ItemType = MyriadItemTypes.Music Then
                            Dim AutoTrimIsEnabled As Boolean = True
                            If _ParentQae IsNot Nothing Then
                                ' None disables trimming. NonClock needs a Segue or SoftSegue
                                ' ending. NonClockOrAaaWithNoBreak needs both AAuto mode and such
                                ' an ending. Aaa needs AAuto mode. All, the separation rule and
                                ' unknown values leave it enabled.
                                Select Case _ParentQae.Log.StationSettings.AutoTrim.AutoTrimRules
                                    Case StationSettings.AutoTrimRulesEnum.None
                                        AutoTrimIsEnabled = False
                                    Case StationSettings.AutoTrimRulesEnum.NonClock
                                        If _MediaPlayer.State.MediaItem.Ending <> MediaItem.MediaEndingEnum.Segue And _MediaPlayer.State.MediaItem.Ending <> MediaItem.MediaEndingEnum.SoftSegue Then
                                            AutoTrimIsEnabled = False
                                        End If
                                    Case StationSettings.AutoTrimRulesEnum.NonClockOrAaaWithNoBreak
                                        If _ParentQae.QaeState.Mode <> QaeModeEnum.AAuto Then
                                            AutoTrimIsEnabled = False
                                        End If
                                        If _MediaPlayer.State.MediaItem.Ending <> MediaItem.MediaEndingEnum.Segue And _MediaPlayer.State.MediaItem.Ending <> MediaItem.MediaEndingEnum.SoftSegue Then
                                            AutoTrimIsEnabled = False
                                        End If
                                    Case StationSettings.AutoTrimRulesEnum.NonClockOrAaaWithNoBreakOrMusicNotPlayedWithinSeparation

                                    Case StationSettings.AutoTrimRulesEnum.Aaa
                                        If _ParentQae.QaeState.Mode <> QaeModeEnum.AAuto Then AutoTrimIsEnabled = False
                                    Case StationSettings.AutoTrimRulesEnum.All

                                    Case Else

                                End Select
                            Else
                                AutoTrimIsEnabled = False

                            End If
                            If AutoTrimIsEnabled Then

                                ' The normal fade duration is scaled by the share of volume above
                                ' the fire percent and ends at the effective extro. Example: 4 s
                                ' duration, general volume 100 and fire percent 20 give 4 × 0.8 =
                                ' 3.2 s; with the extro at 180 s the fade starts at 176.8 s.
                                Dim defaultLevel As TimeSpan = _LogItem.EffectiveExtro
                                Dim normalFade As TimeSpan = TimeSpan.FromSeconds(_ParentQae.Log.StationSettings.AutoTrim.AudioNormalFadeDuration.TotalSeconds * ((_ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume - _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.FadeFirePercent) / 100))
                                Dim newStart As TimeSpan = defaultLevel - normalFade

                                ForceFadeCalculatedStart = newStart
                                ' In TodAuto the trigger sits 50 ms before the extro; in other
                                ' modes it is the computed start. The length is always the full
                                ' normal fade duration.
                                If _ParentQae.QaeState.Mode = QaeModeEnum.TodAuto Then
                                    ForceFadeTriggerTime = defaultLevel - TimeSpan.FromSeconds(0.05)
                                Else
                                    ForceFadeTriggerTime = newStart
                                End If

                                ForceFadeLength = _ParentQae.Log.StationSettings.AutoTrim.AudioNormalFadeDuration
                            End If
                        End If
                    End If
                End If

            End If
        End With

    End Sub

    ''' <summary>
    ''' In AAuto with an auto trim, the extro offset is the trim position relative to the media's
    ''' extro start: a trim at 170 s against an extro start of 180 s gives -10 s. Otherwise the log
    ''' item's own extro offset is used. Without a player, engine or media item, nothing changes.
    ''' </summary>
    Protected Overrides Sub DoUpdateTimingOverridesWork()

        If _MediaPlayer Is Nothing OrElse _ParentQae Is Nothing Then Return

        With _MediaPlayer.State
            If .MediaItem IsNot Nothing Then
                If _ParentQae.QaeState.Mode = QaeModeEnum.AAuto And LogItem.HasAutoTrim = True Then
                    .SetExtroOffset(LogItem.AutoTrim - .MediaItem.Extro.Start)
                Else
                    If LogItem.ExtroOffset <> TimeSpan.Zero Then
                        .SetExtroOffset(LogItem.ExtroOffset)
                    Else
                        .SetExtroOffset(TimeSpan.Zero)
                    End If


                End If
            End If
        End With


    End Sub

    ''' <summary>
    ''' Derives section, percent played and remaining times from a supplied played time and the
    ''' media item's markers, with no player state. The extro start includes the media item's extro
    ''' offset, which DoCueWork copies from the log item. Items without a media item are ignored.
    ''' </summary>
    Public Overrides Sub ForcePlayedPositions(playedTs As TimeSpan, remainOverallTs As TimeSpan)
        If _LogItem Is Nothing Then Return

        With _LogItem
            Dim playedTimeEstimate As TimeSpan = playedTs
            Dim remainingExtroPlayedTimeEstimate As TimeSpan

            If .MediaItem IsNot Nothing Then
                Dim currenSection As MediaPlayerState.CurrentSectionEnum = MediaPlayerState.CurrentSectionEnum.Music
                Dim sectionPercentPlayed As Double
                Dim remainingSectionSeconds As Integer = 0

                With .MediaItem
                    Dim extroStartOffset As TimeSpan = .Extro.Start + .ExtroOffset
                    Dim effectiveExtro As TimeSpan = .Extro.End - extroStartOffset

                    If playedTimeEstimate - .MediaLength.Start < extroStartOffset Then
                        remainingExtroPlayedTimeEstimate = ModGeneral.Max((extroStartOffset - playedTimeEstimate), TimeSpan.Zero)
                    Else
                        remainingExtroPlayedTimeEstimate = TimeSpan.Zero
                    End If

                    ' From the extro start onward the section is Extro, with the percent measured
                    ' across the effective extro; a zero-length extro is reported as 100%.
                    If playedTs >= extroStartOffset Then
                        currenSection = MediaPlayerState.CurrentSectionEnum.Extro
                        If .Extro.Length = TimeSpan.Zero Then
                            sectionPercentPlayed = 100
                        Else
                            sectionPercentPlayed = 100 * ((playedTimeEstimate - extroStartOffset).TotalSeconds / effectiveExtro.TotalSeconds)
                        End If

                    Else
                        ' Between the intro end and the extro, the percent runs from the media
                        ' start to the extro start. Under 5 s left is InsideExtro and under 10 s
                        ' is NearExtro; otherwise the section stays Music. Example: extro start
                        ' 180 s and 172 s played leave 8 s, so NearExtro.
                        If playedTs >= .Intro.End Then
                            sectionPercentPlayed = 100 * ((playedTimeEstimate - .MediaLength.Start).TotalSeconds / (extroStartOffset - .MediaLength.Start).TotalSeconds)
                            If remainingExtroPlayedTimeEstimate < TimeSpan.FromSeconds(5) Then
                                currenSection = MediaPlayerState.CurrentSectionEnum.InsideExtro
                            ElseIf remainingExtroPlayedTimeEstimate < TimeSpan.FromSeconds(10) Then
                                currenSection = MediaPlayerState.CurrentSectionEnum.NearExtro
                            End If
                        Else
                            ' Before the intro end, a zero-length intro gives Intro at 0%.
                            ' Otherwise the section is Talk before the intro start and Intro after
                            ' it, with the percent running up to the intro end.
                            If .Intro.Length = TimeSpan.Zero Then
                                sectionPercentPlayed = 0
                                currenSection = MediaPlayerState.CurrentSectionEnum.Intro
                            Else
                                sectionPercentPlayed = 100 * ((playedTimeEstimate - .MediaLength.Start).TotalSeconds / (.Intro.End - .MediaLength.Start).TotalSeconds)
                                If playedTimeEstimate < .Intro.Start Then
                                    currenSection = MediaPlayerState.CurrentSectionEnum.Talk
                                Else
                                    currenSection = MediaPlayerState.CurrentSectionEnum.Intro
                                End If
                            End If
                        End If
                    End If
                End With

                Select Case currenSection
                    Case MediaPlayerState.CurrentSectionEnum.Talk, MediaPlayerState.CurrentSectionEnum.Intro
                        ' Remaining section seconds follow the same rules as the live position
                        ' handler, but use the estimated remaining time to extro.
                        remainingSectionSeconds = CInt(Math.Ceiling((.MediaItem.Intro.End - playedTs).TotalSeconds))
                    Case MediaPlayerState.CurrentSectionEnum.NearExtro, MediaPlayerState.CurrentSectionEnum.InsideExtro
                        remainingSectionSeconds = CInt(Math.Ceiling(remainingExtroPlayedTimeEstimate.TotalSeconds))

                    Case Else
                        remainingSectionSeconds = 0
                End Select

                SetPlayedPositions(playedTimeEstimate, remainingExtroPlayedTimeEstimate, remainOverallTs, currenSection, sectionPercentPlayed, remainingSectionSeconds)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Fails fatally without a media item or media engine. A player that still holds this media (by
    ''' id, or by reference with id 0) is reused and the item counts as fully cued. A mismatched
    ''' player is closed and detached. Below the full level only PartCued is recorded. At full level
    ''' a player is searched for and cued, attached and given its volume changes. The secondary item
    ''' is then cued at the same level, and the result is Success only when fully cued.
    ''' </summary>
    Protected Overrides Function DoCueWork(ByVal level As CueLevelEnum) As CueResultEnum
        EnterMethod(Me.ToString)

        If _LogItem.MediaItem Is Nothing Then ExitMethod("No LogItem.MediaItem") : Return CueResultEnum.FatallyFailed
        If _ParentQae?.MediaEngine Is Nothing Then ExitMethod("No _ParentQae.MediaEngine") : Return CueResultEnum.FatallyFailed


        With _LogItem
            ' Copies the extro offset onto the media item so timing read from it, as in
            ' ForcePlayedPositions, reflects the log item's offset.
            .MediaItem.ExtroOffset = .ExtroOffset
        End With


        Dim player As MediaPlayerBase = Nothing
        With _ParentQae.MediaEngine

            If _MediaPlayer IsNot Nothing Then
                If _MediaPlayer.IsSameMediaId(_LogItem.MediaId, _LogItem.Reference) OrElse
                        _MediaPlayer.IsSameMediaId(0, _LogItem.Reference) Then
                    player = _MediaPlayer

                    player.State.SetExtroOffset(_LogItem.ExtroOffset)

                    Append("Found in player " & player.Reference, DebugMode.Normal)
                Else
                    If DebugEnabled Then Append("Was already connected to Player " & _MediaPlayer.Reference & ", so closing player and disconnecting from it.", DebugMode.Normal)
                    _MediaPlayer.Close()
                    MediaPlayer = Nothing
                End If
            End If

            If player IsNot Nothing Then
                CueLevel = CueLevelEnum.FullyCued
            Else
                If level >= CueLevelEnum.FullyCued Then
                    Dim playerOrder As PlayerOrderSettings

                    ' The player order is chosen by the item's type, with the Default order as
                    ' fallback.
                    With .Settings.PlayerOrders
                        playerOrder = .GetByItemType(_LogItem.ItemType)

                        If playerOrder Is Nothing Then playerOrder = .GetByItemType(PlayerOrderSettings.ItemTypesEnum.Default)
                    End With

                    ' The search first asks for a player holding this media id and reference with
                    ' Playing status. It then tries an available Closed player for the content
                    ' type, then a Paused one. With none found the item stays PartCued.
                    player = .MediaPlayers.GetPlayerByMediaId(LogItem.MediaId, LogItem.Reference, MediaPlayerState.StatusEnum.Playing)
                    Append(String.Format("Completed hunt for item, playerIndex={0}, playerOrder={1}", If(player Is Nothing, "-", player.Reference), playerOrder.ToString), DebugMode.Normal)

                    If player Is Nothing Then
                        player = .GetAvailablePlayerByItemType(LogItem.MediaItem.EffectiveContentType, playerOrder, MediaPlayerState.StatusEnum.Closed)
                    End If
                    If player Is Nothing Then
                        player = .GetAvailablePlayerByItemType(LogItem.MediaItem.EffectiveContentType, playerOrder, MediaPlayerState.StatusEnum.Paused, True)
                    End If

                    If player Is Nothing Then
                        ExitMethod(DebugMode.Error, "part cued - seems valid, but no available players")
                        Return CueResultEnum.PartCued

                    Else
                        Append("Decided to use player " & player.Reference, DebugMode.Normal)

                        Dim newVolume As Single = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.GeneralVolume
                        Dim itemParams As New MediaPlayerBase.ItemParams
                        With itemParams
                            .LogReference = _LogItem.Reference
                            .StartVolume = newVolume

                            .SchedulerReference = _LogItem.ExtSchedulerReference

                            ' JumpStartPlay items close a non-list player that is not already
                            ' closed. A player still Paused after that counts as already cued and
                            ' gives PartCued. Otherwise the log's media list is cued, or else its
                            ' media item, and a failed cue is fatal.
                            If _LogItem.ItemType = MyriadItemTypes.JumpStartPlay Then
                                With player
                                    If .ListMode = False And .State.Status <> MediaPlayerState.StatusEnum.Closed Then .Close()

                                    If .State.Status = MediaPlayerState.StatusEnum.Paused Then
                                        ExitMethod(DebugMode.Error, "Hook Player was already cued")
                                        Return CueResultEnum.PartCued
                                    ElseIf LogItem.MediaList IsNot Nothing Then
                                        If .CueList(LogItem.MediaList, itemParams) = False Then
                                            ExitMethod(DebugMode.Error, "failed to cue autohook list medialist - probably fatal")
                                            Return CueResultEnum.FatallyFailed
                                        End If
                                    ElseIf LogItem.MediaItem IsNot Nothing Then
                                        If .CueItem(LogItem.MediaItem, itemParams) = False Then
                                            ExitMethod(DebugMode.Error, "failed to cue autohook alternate item - probably fatal")
                                            Return CueResultEnum.FatallyFailed
                                        End If
                                    Else
                                        ExitMethod(DebugMode.Error, String.Format("Media List could not be created from '{0}'", LogItem.MediaId))
                                        Return CueResultEnum.FatallyFailed
                                    End If
                                End With

                            Else
                                ' Other items are resolved to the media actually to play. A
                                ' resolved list is cued as a list; otherwise the single item is
                                ' cued.
                                Dim resolveResults As ResolveActualMediaToPlayResults = ResolveActualMediaToPlay(LogItem.MediaItem, LogItem.EstimatedStartDateTimeUtc, LogItem.SequenceIndex)
                                If resolveResults.ItemToPlay Is Nothing Then
                                    ExitMethod(DebugMode.Error, "couldn't resolve item to play - probably fatal")
                                    Return CueResultEnum.FatallyFailed
                                ElseIf resolveResults.ItemsList IsNot Nothing Then
                                    If player.CueList(resolveResults.ItemsList, itemParams) = False Then
                                        ExitMethod(DebugMode.Error, "failed to cue item - probably fatal")
                                        Return CueResultEnum.FatallyFailed
                                    End If
                                Else
                                    If player.CueItem(resolveResults.ItemToPlay, itemParams) = False Then
                                        ExitMethod(DebugMode.Error, "failed to cue item - probably fatal")
                                        Return CueResultEnum.FatallyFailed
                                    Else
                                        ' For rotating items on a MyriadDatabase, the first
                                        ' non-preview play advances the selected related item and
                                        ' writes it back, wrapping to zero. Example: with three
                                        ' related items and index 2 selected, the next index
                                        ' written is 0.
                                        If resolveResults.IsRotatingItem Then
                                            If _ParentQae.MyriadDatabase IsNot Nothing AndAlso TypeOf (_ParentQae.MyriadDatabase) Is MyriadDatabase Then
                                                player.OnFirstPlay = Sub(sender As MediaPlayerBase, playedItem As MediaItem)
                                                                         If sender.PreviewMode = False Then
                                                                             Dim newSelectedRelatedMediaItemIndex As Integer = LogItem.MediaItem.SelectedRelatedMediaItemIndex + 1
                                                                             If newSelectedRelatedMediaItemIndex >= LogItem.MediaItem.RelatedMediaItems.Count Then newSelectedRelatedMediaItemIndex = 0
                                                                             Dim myriadDb As MyriadDatabase = TryCast(_ParentQae.MyriadDatabase, MyriadDatabase)
                                                                             If myriadDb IsNot Nothing Then
                                                                                 myriadDb.Media.WriteMediaListItemNextToPlayAsync(LogItem.MediaItem.MediaId,
                                                                                                                             newSelectedRelatedMediaItemIndex, True)
                                                                             End If
                                                                         End If
                                                                     End Sub
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        End With
                        ' In segment-edit mode the player runs in preview, which also skips the
                        ' rotation write above.
                        If _ParentQae.SegEditMode Then player.PreviewMode = True
                        MediaPlayer = player
                        ' When the secondary item plays first, the primary starts at the ducked
                        ' volume.
                        If SecondaryQaeItem IsNot Nothing And SecondaryPlayFirst Then
                            _MediaPlayer.CurrentVolume = _ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.DuckedVolume
                        End If

                        ' Volume changes are rebuilt only after MediaPlayer is set, since
                        ' UpdateVolumeChanges returns at once without a player.
                        UpdateVolumeChanges()
                        CueLevel = CueLevelEnum.FullyCued
                    End If

                Else
                    CueLevel = CueLevelEnum.PartCued
                End If
            End If
            If SecondaryQaeItem IsNot Nothing Then
                Append("Cueing secondary item during primary cue", DebugMode.Normal)

                SecondaryQaeItem.Cue(level)
            End If

            ExitMethod("Result:" & CInt(CueLevel))
            Return If(CueLevel = CueLevelEnum.FullyCued, CueResultEnum.Success, CueResultEnum.PartCued)

        End With

    End Function

    ''' <summary>
    ''' Only a media player is accepted as a specific destination; anything else fails fatally
    ''' before the base class is called.
    ''' </summary>
    Public Overrides Function CueFullySpecific(ByVal destination As Object) As CueResultEnum
        If Not TypeOf (destination) Is MediaPlayerBase Then Return CueResultEnum.FatallyFailed

        Return MyBase.CueFullySpecific(destination)

    End Function


    ''' <summary>
    ''' Needs both a log item and a player. A player that refuses to play leaves the result at
    ''' PartCued rather than fatal.
    ''' </summary>
    Protected Overrides Function DoPlaySelfWork() As CueResultEnum
        EnterMethod(Me.ToString)

        If _LogItem Is Nothing Then ExitMethod("failed - no LogItem") : Return CueResultEnum.FatallyFailed
        If _MediaPlayer Is Nothing Then ExitMethod("failed - no MediaPlayer") : Return CueResultEnum.FatallyFailed

        If _MediaPlayer.Play Then
            ExitMethod("Success:")
            Return CueResultEnum.Success
        Else
            Append("failed to start MediaPlayer playing", DebugMode.Normal)
            Return CueResultEnum.PartCued
        End If

    End Function

    ''' <summary>
    ''' When the secondary item played first, its completion is the moment to start this item's own
    ''' player. In every other case, including no player, it reports success.
    ''' </summary>
    Protected Overrides Function HandleSecondaryDone() As Boolean
        If Not SecondaryPlayFirst Then
            Return True
        Else
            If _MediaPlayer Is Nothing Then Return True Else Return (DoPlaySelfWork() = CueResultEnum.Success)
        End If

    End Function

    ''' <summary>
    ''' Hands the fade to the player and reports Success or FatallyFailed through the ByRef result;
    ''' without a player it is FatallyFailed.
    ''' </summary>
    Protected Overrides Sub DoFade(ByVal startTime As TimeSpan, ByVal duration As TimeSpan, ByVal notifyVolume As Single, ByVal changeReference As MediaPlayerState.VolumeChangeReasonEnum, ByRef returnValue As CueResultEnum)
        If _MediaPlayer Is Nothing Then returnValue = CueResultEnum.FatallyFailed : Return

        If _MediaPlayer.Fade(startTime, duration, notifyVolume, changeReference) Then
            returnValue = CueResultEnum.Success
        Else
            returnValue = CueResultEnum.FatallyFailed
        End If
        Return

    End Sub

    ''' <summary>
    ''' A started, playing, non-list item gets a fade under the IdiotTrap reference. The fade start
    ''' is backdated so the fade is already past its fire point: default volume 100 and fire percent
    ''' 20 give 0.8, so a 5 s fade starts 4 s before the current position. A zero or negative
    ''' duration does nothing. Any other state closes everything.
    ''' </summary>
    Public Overrides Sub SoftClose(ByVal duration As TimeSpan)
        If _MediaPlayer Is Nothing OrElse _ParentQae Is Nothing Then Return

        With _MediaPlayer
            If HasStarted <> QaeItemHasStartedEnum.NotStarted And .State.Status = MediaPlayerState.StatusEnum.Playing And Not .ListMode Then
                If duration > TimeSpan.Zero Then
                    Dim startVolume As Single = .DefaultVolume
                    Dim suggestStart As TimeSpan
                    Dim percentOfTotal As Single = (startVolume - (startVolume * (_ParentQae.MyriadDatabase.DatabaseSettings.PlayerVolumes.FadeFirePercent / 100))) / startVolume

                    suggestStart = .State.PlayedTimeActual - TimeSpan.FromSeconds(duration.TotalSeconds * percentOfTotal)

                    .Fade(suggestStart, duration, -1.0F, MediaPlayerState.VolumeChangeReasonEnum.IdiotTrap)

                End If
            Else
                Close(MediaListPlayer.CloseItemLevelEnum.Everything)
            End If
        End With

    End Sub


    Public Overrides ReadOnly Property IsPausable As Boolean
        Get
            ' Pausable only once started and until completed.
            Return HasStarted <> QaeItemHasStartedEnum.NotStarted And Not IsCompleted

        End Get
    End Property
    Public Overrides Sub TogglePlayPause()
        If _MediaPlayer Is Nothing Then Return
        _MediaPlayer.PlayPause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Ui)
    End Sub

    ''' <summary>
    ''' CueOnly closes the player only if it is cued, Everything always closes it, and Nothing
    ''' leaves it running. In every case the player is then detached. At level Nothing a started
    ''' item is also marked completed.
    ''' </summary>
    Protected Overrides Sub DoCloseWork(ByVal closeLevel As MediaListPlayer.CloseItemLevelEnum)
        EnterMethod(String.Format("CloseLevel: {0}", closeLevel.ToString))
        Dim player As MediaPlayerBase = _MediaPlayer

        If player IsNot Nothing Then

            With player
                Select Case closeLevel

                    Case MediaListPlayer.CloseItemLevelEnum.CueOnly
                        If .State.IsCued Then
                            .Close()
                        End If

                    Case MediaListPlayer.CloseItemLevelEnum.Everything
                        .Close()

                    Case MediaListPlayer.CloseItemLevelEnum.Nothing

                End Select
            End With

            ' Compares against the player captured at entry, so a player swapped in meanwhile is
            ' not detached.
            If MediaPlayer Is player Then MediaPlayer = Nothing

            If closeLevel = MediaListPlayer.CloseItemLevelEnum.Nothing AndAlso HasStarted <> QaeItemHasStartedEnum.NotStarted Then
                SetItemCompleted()
            End If

        End If

        ExitMethod()

    End Sub

End Class
