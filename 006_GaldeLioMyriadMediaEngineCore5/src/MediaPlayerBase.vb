Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.SmoothStream5

''' <summary>
''' A media player of the engine, local or remote. Every command exists in a blocking form and an
''' Async form: a player implements one of each pair (a local player the Async forms, a remote
''' player the blocking WCF calls), and the other form here hands on to it. The blocking form runs
''' the Async one on the thread pool, so calling it from a UI thread cannot dead-lock.
''' </summary>
Public MustInherit Class MediaPlayerBase
    Inherits MediaDeviceBase

#Region "Item parameters"
    ''' <summary>
    ''' How an item is to be cued or played: its start volume (below 0 for the player's default
    ''' volume), the log and scheduler references it plays for, and who asked.
    ''' </summary>
    <DataContract()>
    Public Class ItemParams
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only the source fields are set here; StartVolume keeps its -1 and both references stay
        ''' empty.
        ''' </summary>
        Public Sub New(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum, playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum)
            Me.ActionSource = actionSource
            Me.PlayMediaSource = playMediaSource
        End Sub

        ''' <summary>
        ''' The constructor leaves this at -1 because 0 is a real value (silence), not "unset".
        ''' Without EmitDefaultValue:=False an explicit 0 is still written and read back as 0; the
        ''' data contract reader runs no initialiser, so the -1 must travel in the message.
        ''' </summary>
        <DataMember()> Public Property StartVolume As Single = -1
        ''' <summary>
        ''' 0 means no log item. It is left out of the message and reads back as 0, so omission and
        ''' zero mean the same thing.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> Public Property LogReference As Integer
        <DataMember(EmitDefaultValue:=False)> Public Property SchedulerReference As String
        <DataMember(EmitDefaultValue:=False)> Public Property ActionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum
        <DataMember(EmitDefaultValue:=False)> Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
    End Class
#End Region

#Region "State and device"
    ''' <summary>
    ''' Subclasses may write this field directly, which skips the change notification that the State
    ''' setter gives.
    ''' </summary>
    Protected _State As MediaPlayerState
    Public Property State As MediaPlayerState
        Get
            Return _State
        End Get
        Protected Set(value As MediaPlayerState)
            ' The first assignment always notifies, even when it is Nothing. After that,
            ' MediaPlayerState's own Equals decides whether a new value counts as a change.
            If _State Is Nothing OrElse Not _State.Equals(value) Then
                _State = value
                NotifyPropertyChanged("State")
            End If
        End Set
    End Property

    Protected _Initialised As Boolean

    Public Overrides ReadOnly Property MediaId As Integer
        Get
            ' 0 stands for "no item": either no state exists yet or the state holds no media item.
            Return If(_State?.MediaItem?.MediaId, 0)
        End Get
    End Property

    ''' <summary>
    ''' The player's status in the device ranking: a closing, open, cued or paused player maps to
    ''' the same, any playing one to Running.
    ''' </summary>
    Public Overrides Function GetStatus() As StatusBaseEnum
        ' A player whose state has not been made yet ranks as Closed.
        If _State Is Nothing Then Return StatusBaseEnum.Closed
        ' Any status not named here falls into Case Else and becomes Running. A new StatusEnum
        ' member will therefore rank as Running unless it gets its own case.
        Select Case _State.Status
            Case MediaPlayerState.StatusEnum.Closed : Return StatusBaseEnum.Closed
            Case MediaPlayerState.StatusEnum.Closing : Return StatusBaseEnum.Closing
            Case MediaPlayerState.StatusEnum.Open : Return StatusBaseEnum.Open
            Case MediaPlayerState.StatusEnum.Cued : Return StatusBaseEnum.Cued
            Case MediaPlayerState.StatusEnum.Paused : Return StatusBaseEnum.Paused
            Case Else : Return StatusBaseEnum.Running
        End Select
    End Function

    ''' <summary>
    ''' Settings has a Protected Friend setter, so only this assembly and subclasses can replace it.
    ''' </summary>
    Private _Settings As PlayerSettings
    Public Property Settings As PlayerSettings
        Get
            Return _Settings
        End Get
        Protected Friend Set(value As PlayerSettings)
            ' As with State, the first assignment always notifies, and later ones notify only when
            ' PlayerSettings.Equals reports a difference.
            If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                _Settings = value
                NotifyPropertyChanged("Settings")
            End If
        End Set
    End Property

    Protected _DefaultVolume As Single
    Public Overridable Property DefaultVolume As Single
        Get
            Return _DefaultVolume
        End Get
        Set(value As Single)
            ' Single.Equals treats NaN as equal to NaN, so setting NaN twice raises only one
            ' notification, whereas the = operator would see a change every time.
            If Not _DefaultVolume.Equals(value) Then
                _DefaultVolume = value
                NotifyPropertyChanged("DefaultVolume")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fade and FadeTo read this at the moment they are called and use it as the fade's start
    ''' volume.
    ''' </summary>
    Public MustOverride Property CurrentVolume As Single

    ''' <summary>
    ''' True while the list plays hooks only.
    ''' </summary>
    Public MustOverride ReadOnly Property ListHookMode As Boolean

    Private _CurrentLevels As Multimedia5.LevelsStructure
    Public Property CurrentLevels As Multimedia5.LevelsStructure
        Get
            Return _CurrentLevels
        End Get
        Protected Friend Set(value As Multimedia5.LevelsStructure)
            ' Unlike the other properties here, this notifies on every set, even when the value is
            ' unchanged.
            _CurrentLevels = value
            NotifyPropertyChanged("CurrentLevels")
        End Set
    End Property

    ''' <summary>
    ''' Set while a cue or close is still working, so the player is not handed out meanwhile.
    ''' </summary>
    Public Property IsSlowAsyncActionActive As Boolean
#End Region

#Region "Play details"
    Private _PreviewMode As Boolean
    ''' <summary>
    ''' ResetAfterClose writes RequestPreviewMode into this, so a preview set during playback lasts
    ''' only until the item closes.
    ''' </summary>
    Public Overridable Property PreviewMode As Boolean
        Get
            Return _PreviewMode
        End Get
        Set(value As Boolean)
            If Not _PreviewMode.Equals(value) Then
                _PreviewMode = value
                NotifyPropertyChanged("PreviewMode")
            End If
        End Set
    End Property

    ''' The preview mode the player goes back to after each close.
    ''' </summary>
    Public Property RequestPreviewMode As Boolean

    Private _ListMode As Boolean
    Public Property ListMode As Boolean
        Get
            Return _ListMode
        End Get
        Set(value As Boolean)
            If Not _ListMode.Equals(value) Then
                _ListMode = value
                NotifyPropertyChanged("ListMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ResetAfterClose puts this back to None and clears ForceOverlayCaption to Nothing.
    ''' </summary>
    Public Property MediaSegmentType As MediaPlayerState.SegmentTypeEnum
    Public Property ForceOverlayCaption As String

    ''' <summary>
    ''' When the current item first started playing (UTC); Nothing before it has played.
    ''' </summary>
    Public Property FirstPlayStartDate As Date

    ''' <summary>
    ''' Called once when the current item first plays.
    ''' </summary>
    Public Property OnFirstPlay As Action(Of MediaPlayerBase, MediaItem)

    ''' <summary>
    ''' Fade sets this when it starts a FadeOut, and ResetAfterClose clears it. It keeps
    ''' FadingOutEvent(True) from being raised twice for one fade.
    ''' </summary>
    Public Property IsFadeOutClosing As Boolean
    ''' <summary>
    ''' TriggerVolumeChangedNotification sets this, so FadingOutNotificationEvent fires at most once
    ''' per fade-out until ResetAfterClose clears it.
    ''' </summary>
    Public Property IsFadeOutClosingNotified As Boolean
    ''' <summary>
    ''' Holds the notifyVolume given to the first FadeOut of a fade, with -1 meaning no notify
    ''' level. Later Fade calls within the same fade do not replace it.
    ''' </summary>
    Public Property FadingOutNotifyLevel As Single = -1
#End Region

#Region "Events"
    Public Event PreviewActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event MediaItemChangedEvent(sender As MediaPlayerBase, mediaItem As MediaItem)
    Public Event ActualPositionChangedEvent(sender As MediaPlayerBase, e As AudioPlayer.PositionChangedEventArgs)
    Public Event VolumeChangedNotificationEvent(sender As MediaPlayerBase, e As AudioPlayer.VolumeNotifyEventArgs)
    Public Event FadingOutEvent(sender As MediaPlayerBase, fadingOut As Boolean)
    Public Event FadingOutNotificationEvent(sender As MediaPlayerBase, notified As Boolean)

    ''' <summary>
    ''' Raised before an action is carried out; a handler that sets Handled stops it.
    ''' </summary>
    Protected Friend Sub TriggerPreviewActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        ' The same args object reaches every handler in turn, so a flag one handler sets is
        ' visible to the handlers after it and to the caller once this returns.
        RaiseEvent PreviewActionEvent(sender, e)
    End Sub

    Protected Friend Sub TriggerActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        RaiseEvent ActionEvent(sender, e)
    End Sub

    Protected Friend Sub TriggerMediaItemChangedEvent()
        ' When no state exists yet, handlers receive Nothing as the item.
        RaiseEvent MediaItemChangedEvent(Me, _State?.MediaItem)
    End Sub

    Protected Friend Sub TriggerActualPositionChangedEvent(e As AudioPlayer.PositionChangedEventArgs)
        RaiseEvent ActualPositionChangedEvent(Me, e)
    End Sub

    ''' <summary>
    ''' Passes a volume change notification on; the notify point of a fade-out marks the player as
    ''' notified of its fade.
    ''' </summary>
    Protected Friend Sub TriggerVolumeChangedNotification(e As AudioPlayer.VolumeNotifyEventArgs)
        ' The notification is passed on first, whatever it is. Only afterwards is it checked for
        ' the FadeOut notify point.
        RaiseEvent VolumeChangedNotificationEvent(Me, e)
        ' All three conditions must hold: the change is a FadeOut, its notify volume has been
        ' reached, and this fade has not yet been reported. Any other volume change passes through
        ' with no side effect.
        If e?.ChangeItem IsNot Nothing AndAlso e.ChangeItem.Reference = MediaPlayerState.VolumeChangeReasonEnum.FadeOut AndAlso
            e.ChangeItem.Notified AndAlso Not IsFadeOutClosingNotified Then
            IsFadeOutClosingNotified = True
            RaiseEvent FadingOutNotificationEvent(Me, True)
        End If
    End Sub

    ''' <summary>
    ''' Clears the play details after the item has closed.
    ''' </summary>
    Protected Sub ResetAfterClose()
        ' The closing event is raised before the flag is cleared, and only if a fade-out was
        ' flagged. Listeners therefore see a True/False pair for each fade-out and never a lone
        ' False.
        If IsFadeOutClosing Then RaiseEvent FadingOutEvent(Me, False)
        IsFadeOutClosing = False
        IsFadeOutClosingNotified = False
        ' Goes back to -1, the "no notify level" value that Fade checks for.
        FadingOutNotifyLevel = -1
        MediaSegmentType = MediaPlayerState.SegmentTypeEnum.None
        ForceOverlayCaption = Nothing
        ' Nothing for a Date is its default value, Date.MinValue, which serves as the "not yet
        ' played" marker.
        FirstPlayStartDate = Nothing
        SetReferences(0, 0, Nothing, 0)
        ' Preview mode returns to the requested mode only after everything else is reset.
        PreviewMode = RequestPreviewMode
    End Sub
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Each subclass sets itself up here; the base class keeps no initialisation logic of its own.
    ''' </summary>
    Public MustOverride Sub InitialisePlayer(newReference As Integer, settings As PlayerSettings, newPlayerType As MediaItem.ContentTypesEnum, defaultVolume As Single, myriadSmoothStreamSettings As MyriadSmoothStreamSettings)

    Public MustOverride Sub SetReportErrors(value As Boolean)

    Public Overridable Sub TerminatePlayer()
        ' Task.Run with a Task-returning lambda unwraps to the inner task, so GetResult waits for
        ' the termination itself, not just for it to be scheduled.
        Task.Run(Function() TerminatePlayerAsync()).GetAwaiter.GetResult()
    End Sub

    Public Overridable Function TerminatePlayerAsync() As Task
        ' A subclass overrides either this or TerminatePlayer. The two base versions call each
        ' other.
        Return Task.Run(Sub() TerminatePlayer())
    End Function
#End Region

#Region "Blocking commands (hand on to the Async forms)"
    Public Overridable Function Close(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        ' GetResult rethrows the Async form's exception as it is, not wrapped in an
        ' AggregateException, so callers catch the same exception types from both forms.
        Return Task.Run(Function() CloseAsync(actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function CueItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
        ' params goes through unchanged, including Nothing. Filling in defaults is left to the
        ' implementing form.
        Return Task.Run(Function() CueItemAsync(newMediaItem, params)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function ReCue(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Return Task.Run(Function() ReCueAsync(actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function PlayItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
        ' Like CueItem, but the implementing form is expected to start playback, not just prepare
        ' the item.
        Return Task.Run(Function() PlayItemAsync(newMediaItem, params)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function Play(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Return Task.Run(Function() PlayAsync(actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function Pause(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Return Task.Run(Function() PauseAsync(actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function CueItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As ItemParams = Nothing) As Boolean
        ' segment picks a MediaTiming range within the item, and segmentType records what kind of
        ' range it is. MediaSegmentType holds the kind while the item is loaded.
        Return Task.Run(Function() CueItemSegmentAsync(newMediaItem, segment, segmentType, params)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function PlayItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As ItemParams = Nothing) As Boolean
        Return Task.Run(Function() PlayItemSegmentAsync(newMediaItem, segment, segmentType, params)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function CueList(mediaList As MediaList, Optional params As ItemParams = Nothing) As Boolean
        Return Task.Run(Function() CueListAsync(mediaList, params)).GetAwaiter.GetResult()
    End Function

    Public Overridable Sub ListClearItems()
        ' Waits for the clear to finish. ListClearItemsAsync returns a plain Task, so there is no
        ' result to pass back.
        Task.Run(Function() ListClearItemsAsync()).GetAwaiter.GetResult()
    End Sub

    Public Overridable Function SeekItem(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As ItemParams = Nothing) As Boolean
        Return Task.Run(Function() SeekItemAsync(newMediaItem, newPosition, params)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        ' The Actual and non-Actual seek pairs each go to their own Async form. This class keeps
        ' them separate and does not convert between them.
        Return Task.Run(Function() SeekActualPositionAsync(newPosition, actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function SeekActualPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Return Task.Run(Function() SeekActualPercentAsync(seekPercentage, actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function SeekPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Return Task.Run(Function() SeekPositionAsync(newPosition, actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function SeekPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        Return Task.Run(Function() SeekPercentAsync(seekPercentage, actionSource)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function AddOrUpdateVolumeChange(change As VolumeChange) As Boolean
        ' Fade and FadeTo both go through this call. A False here stops Fade before it changes any
        ' fade-out state.
        Return Task.Run(Function() AddOrUpdateVolumeChangeAsync(change)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Return Task.Run(Function() RemoveVolumeChangeAsync(changeReference)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function GetVolumeChangeReferences() As List(Of Integer)
        ' Each implementing form builds the list; this class neither caches nor copies it.
        Return Task.Run(Function() GetVolumeChangeReferencesAsync()).GetAwaiter.GetResult()
    End Function

    Public Overridable Function GetVolumeChanges() As List(Of VolumeChange)
        Return Task.Run(Function() GetVolumeChangesAsync()).GetAwaiter.GetResult()
    End Function

    Public Overridable Function AddPositionNotification(position As AudioPlayer.PositionNotification) As Boolean
        Return Task.Run(Function() AddPositionNotificationAsync(position)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean
        ' notifyReference and userData are passed on together. This class does not match or check
        ' them.
        Return Task.Run(Function() RemovePositionNotificationAsync(notifyReference, userData)).GetAwaiter.GetResult()
    End Function

    Public Overridable Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean
        ' jumpToLoopEnd is passed on as given. What the loop does at its end is up to the
        ' implementing form.
        Return Task.Run(Function() CompleteActiveLoopAsync(jumpToLoopEnd)).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Fades from the current volume to silence over duration, starting at startTime (file
    ''' position), with a notification once the volume falls to notifyVolume (below 0 for none). A
    ''' FadeOut fade closes the player when it ends.
    ''' </summary>
    Public Overridable Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        ' The fade always ends at silence. Example: with CurrentVolume 0.8, Fade(10 s, 3 s, 0.2,
        ' FadeOut) ramps 0.8 to 0 between file positions 10 s and 13 s, and the notification comes
        ' once the volume reaches 0.2.
        Dim change As New VolumeChange(changeReference) With {.StartTime = startTime, .Duration = duration, .StartVolume = CurrentVolume, .EndVolume = 0, .NotifyVolume = notifyVolume}
        ' If the change is refused, nothing is flagged and no event is raised, so the player's
        ' fade-out state stays as it was.
        If Not AddOrUpdateVolumeChange(change) Then Return False
        ' Only the first FadeOut of a close flags the player and raises FadingOutEvent(True). A
        ' second Fade call during the same fade updates the volume change but leaves the flag and
        ' notify level alone.
        If changeReference = MediaPlayerState.VolumeChangeReasonEnum.FadeOut AndAlso Not IsFadeOutClosing Then
            IsFadeOutClosing = True
            FadingOutNotifyLevel = notifyVolume
            RaiseEvent FadingOutEvent(Me, True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fades from the current volume to toVolume over duration, starting at startTime.
    ''' </summary>
    Public Overridable Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        ' No notify level is set, and even a FadeOut reference never sets IsFadeOutClosing or
        ' raises FadingOutEvent. Those happen only through Fade.
        Return AddOrUpdateVolumeChange(New VolumeChange(changeReference) With {.StartTime = startTime, .Duration = duration, .StartVolume = CurrentVolume, .EndVolume = toVolume, .NotifyVolume = -1})
    End Function
#End Region

#Region "Async commands (hand on to the blocking forms)"
    Public Overridable Function CloseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        ' Takes a thread-pool thread for as long as the blocking call runs. For a remote player
        ' that is the whole WCF round trip.
        Return Task.Run(Function() Close(actionSource))
    End Function

    Public Overridable Function CueItemAsync(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        ' A subclass overrides either this or CueItem. If neither is overridden, each base version
        ' runs the other.
        Return Task.Run(Function() CueItem(newMediaItem, params))
    End Function

    Public Overridable Function ReCueAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Return Task.Run(Function() ReCue(actionSource))
    End Function

    Public Overridable Function PlayItemAsync(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        Return Task.Run(Function() PlayItem(newMediaItem, params))
    End Function

    Public Overridable Function PlayAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        ' PlayPause and PlayPauseAsync reach this, or Pause, depending on whether State reports
        ' playing.
        Return Task.Run(Function() Play(actionSource))
    End Function

    Public Overridable Function PauseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Return Task.Run(Function() Pause(actionSource))
    End Function

    Public Overridable Function CueItemSegmentAsync(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        Return Task.Run(Function() CueItemSegment(newMediaItem, segment, segmentType, params))
    End Function

    Public Overridable Function PlayItemSegmentAsync(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        Return Task.Run(Function() PlayItemSegment(newMediaItem, segment, segmentType, params))
    End Function

    Public Overridable Function CueListAsync(mediaList As MediaList, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        Return Task.Run(Function() CueList(mediaList, params))
    End Function

    Public Overridable Function ListClearItemsAsync() As Task
        ' Returns a plain Task because ListClearItems gives no result.
        Return Task.Run(Sub() ListClearItems())
    End Function

    Public Overridable Function SeekItemAsync(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As ItemParams = Nothing) As Task(Of Boolean)
        Return Task.Run(Function() SeekItem(newMediaItem, newPosition, params))
    End Function

    Public Overridable Function SeekActualPositionAsync(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Return Task.Run(Function() SeekActualPosition(newPosition, actionSource))
    End Function

    Public Overridable Function SeekActualPercentAsync(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Return Task.Run(Function() SeekActualPercent(seekPercentage, actionSource))
    End Function

    Public Overridable Function SeekPositionAsync(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Return Task.Run(Function() SeekPosition(newPosition, actionSource))
    End Function

    Public Overridable Function SeekPercentAsync(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        Return Task.Run(Function() SeekPercent(seekPercentage, actionSource))
    End Function

    Public Overridable Function AddOrUpdateVolumeChangeAsync(change As VolumeChange) As Task(Of Boolean)
        ' Fade and FadeTo take the blocking route through AddOrUpdateVolumeChange. A player that
        ' overrides only this Async form still receives their changes through that route.
        Return Task.Run(Function() AddOrUpdateVolumeChange(change))
    End Function

    Public Overridable Function RemoveVolumeChangeAsync(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
        Return Task.Run(Function() RemoveVolumeChange(changeReference))
    End Function

    Public Overridable Function GetVolumeChangeReferencesAsync() As Task(Of List(Of Integer))
        ' Returns a List(Of Integer), not VolumeChangeReasonEnum values. Callers convert the
        ' integers themselves.
        Return Task.Run(Function() GetVolumeChangeReferences())
    End Function

    Public Overridable Function GetVolumeChangesAsync() As Task(Of List(Of VolumeChange))
        Return Task.Run(Function() GetVolumeChanges())
    End Function

    Public Overridable Function AddPositionNotificationAsync(position As AudioPlayer.PositionNotification) As Task(Of Boolean)
        Return Task.Run(Function() AddPositionNotification(position))
    End Function

    Public Overridable Function RemovePositionNotificationAsync(notifyReference As Long, userData As Long) As Task(Of Boolean)
        Return Task.Run(Function() RemovePositionNotification(notifyReference, userData))
    End Function

    Public Overridable Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)
        Return Task.Run(Function() CompleteActiveLoop(jumpToLoopEnd))
    End Function

    Public Overridable Function FadeAsync(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
        ' Runs the blocking Fade, so the fade-out flag and FadingOutEvent are handled exactly as
        ' in a direct Fade call.
        Return Task.Run(Function() Fade(startTime, duration, notifyVolume, changeReference))
    End Function

    Public Overridable Function FadeToAsync(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
        ' Runs the blocking FadeTo on the thread pool, with no notify level and no fade-out
        ' flagging.
        Return Task.Run(Function() FadeTo(startTime, duration, toVolume, changeReference))
    End Function
#End Region

End Class
