' Emulates a media player without driving any media: it keeps cue, play and close state on the
' inherited State object, raises action events through TriggerActionEvent, and derives play
' position from elapsed wall-clock time. CueItemAsync or PlayItemAsync store the item and log
' reference. PlayItemAsync and PlayAsync then stamp FirstPlayStartDate and start a one-shot 50 ms
' timer, which re-arms itself while State reports playing. CloseAsync stops the timer and clears
' the item. Volume, fade, seek, segment, list and pause requests change nothing and return fixed
' results.
Imports System.Threading.Tasks
Imports System.Timers
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState
Imports GaldeLio.SmoothStream5
Imports GaldeLio.SmoothStream5.AudioPlayer

Namespace Splits
	''' <summary>
	''' Stands in for a real player wherever a MediaPlayerBase is expected, so that callers see the
	''' usual events and state changes.
	''' </summary>
	Public Class SplitMediaPlayerEmulator
		Inherits MediaPlayerBase

#Region "Player Properties"
#Region "Prevent Movement of Playlist Items"
		''' <summary>
		''' Nothing in this class assigns this field, so ListHookMode reports the Boolean default of
		''' False.
		''' </summary>
		Private _ListHookMode As Boolean

		Public Overrides ReadOnly Property ListHookMode As Boolean
			Get
				Return _ListHookMode
			End Get
		End Property
#End Region

#Region "Default Volume"

		Public Overrides Property DefaultVolume As Single
			Get
				' _DefaultVolume is not declared in this class, so it comes from MediaPlayerBase.
				Return _DefaultVolume
			End Get
			Set(value As Single)
				' The equality check means NotifyPropertyChanged fires only on a real change;
				' setting the same value twice raises one notification.
				If Not _DefaultVolume.Equals(value) Then
					_DefaultVolume = value
					NotifyPropertyChanged("DefaultVolume")
				End If
			End Set
		End Property

#End Region

#Region "Current Volume"
		Private _CurrentVolume As Single

		Public Overrides Property CurrentVolume As Single
			Get
				Return _CurrentVolume
			End Get
			Set(value As Single)
				' Unlike DefaultVolume, this setter raises no property-changed notification, and
				' no other code here reads the value.
				_CurrentVolume = value
			End Set
		End Property
#End Region
#End Region

#Region "Player Methods"
#Region "Initialisation"

		Public Sub New()
			' State must exist before any cue, play or timer callback, because those all
			' dereference it.
			State = New MediaPlayerState
		End Sub

		''' <summary>
		''' Every argument is ignored, so the default volume is only ever set through the
		''' DefaultVolume property.
		''' </summary>
		Public Overrides Sub InitialisePlayer(newReference As Integer, _
		                                      settings As PlayerSettings, _
		                                      newPlayerType As MediaItem.ContentTypesEnum, _
		                                      newDefaultVolume As Single,
		                                      myriadSmoothStreamSettings As MyriadSmoothStreamSettings)
		End Sub

		Public Overrides Sub SetReportErrors(value As Boolean)
		End Sub

		Public Overrides Function TerminatePlayerAsync() As Task
			' Completes at once and does not stop _PositionTimer; only CloseAsync does that.
			Return Task.CompletedTask
		End Function

#End Region

#Region "Volume and change related"

		''' <summary>
		''' Reports success even though no loop exists to complete.
		''' </summary>
		Public Overrides Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)
			Return Task.FromResult(True)
		End Function

		Public Overrides Function AddOrUpdateVolumeChangeAsync(change As VolumeChange) As Task(Of Boolean)
			' no-op
			Return Task.FromResult(True)
		End Function

		Public Overrides Function RemoveVolumeChangeAsync(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
			' no-op
			Return Task.FromResult(True)
		End Function

		''' <summary>
		''' Returns Nothing rather than an empty list, so callers must check for Nothing before
		''' iterating.
		''' </summary>
		Public Overrides Function GetVolumeChangeReferencesAsync() As Task(Of List(Of Integer))
			' no-op
			Return Task.FromResult(Of List(Of Integer))(Nothing)
		End Function

		Public Overrides Function GetVolumeChangesAsync() As Task(Of List(Of VolumeChange))
			' no-op
			Return Task.FromResult(Of List(Of VolumeChange))(Nothing)
		End Function

		''' <summary>
		''' Both fade methods report False, while the volume-change methods report True.
		''' </summary>
		Public Overrides Function FadeAsync(startTime As TimeSpan, _
												 duration As TimeSpan, _
												 notifyVolume As Single, _
												 changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
			' no-op
			Return Task.FromResult(False)
		End Function

		Public Overrides Function FadeToAsync(startTime As TimeSpan, _
												   duration As TimeSpan, _
												   toVolume As Single, _
												   changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
			' no-op
			Return Task.FromResult(False)
		End Function

#End Region

#Region "Position notifications"
		''' <summary>
		''' Position notifications are not supported, so registering or removing one reports False.
		''' </summary>
		Public Overrides Function AddPositionNotificationAsync(position As PositionNotification) As Task(Of Boolean)
			' not implemented
			Return Task.FromResult(False)
		End Function

		Public Overrides Function RemovePositionNotificationAsync(notifyReference As Long, userData As Long) As Task(Of Boolean)
			Return Task.FromResult(False)
		End Function
#End Region

#Region "Play and cue item"

		Public Overrides Function CloseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)

			' The event args are built before the state is cleared, so the Close event still
			' carries the item that was closing and its log reference.
			Dim playerArgs As New MediaPlayerState.PlayerEventArgs(0, State.MediaItem, MediaPlayerState.PlayModeEnum.SingleItem, actionSource)
			playerArgs.LogReference = LogReference

			' Stopping the timer ends position updates. A callback that is already running exits
			' early once MediaItem is Nothing.
			_PositionTimer.Stop()
			LogReference = Nothing
			State.MediaItem = Nothing
			State.Status = MediaPlayerState.StatusEnum.Closed

			TriggerActionEvent(Me, playerArgs)
			Return Task.FromResult(True)

		End Function

		Public Overrides Function CueItemAsync(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Task(Of Boolean)
			If IsNothing(params) Then
				params = New MediaPlayerBase.ItemParams
			End If
			' A negative StartVolume counts as unset and is replaced by the default. For example,
			' -1 with a default of 0.8 becomes 0.8 on the caller's params object.
			If params.StartVolume < 0 Then
				params.StartVolume = _DefaultVolume
			End If
			' Stored so that a later PlayAsync or CloseAsync can attach the same log reference to
			' its event.
			LogReference = params.LogReference

			State.MediaItem = newMediaItem
			' Cueing neither stamps a start time nor starts the timer, so a cued item reports no
			' position until it is played.
			State.Status = MediaPlayerState.StatusEnum.Cued

			Dim playArgs As New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Cue, _
			                                                     newMediaItem, _
			                                                     MediaPlayerState.PlayModeEnum.SingleItem, _
			                                                     params.ActionSource)
			playArgs.PlayMediaSource = params.PlayMediaSource
			playArgs.LogReference = params.LogReference
			playArgs.ExtSchedulerReference = params.SchedulerReference

			TriggerActionEvent(Me, playArgs)

			Return Task.FromResult(True)
		End Function

		Public Overrides Function ReCueAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' no-op
			Return Task.FromResult(True)
		End Function

		Public Overrides Function PlayItemAsync(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Task(Of Boolean)
			If params Is Nothing Then
				params = New MediaPlayerBase.ItemParams
			End If
			If params.StartVolume < 0 Then
				params.StartVolume = _DefaultVolume
			End If
			LogReference = params.LogReference

			State.MediaItem = newMediaItem
			State.Status = MediaPlayerState.StatusEnum.Playing

			' Position is computed from this UTC timestamp, so replaying an item restarts its
			' position from zero.
			FirstPlayStartDate = DateTime.UtcNow

			Dim playArgs As New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Play, _
			                                                     newMediaItem, _
			                                                     MediaPlayerState.PlayModeEnum.SingleItem, _
			                                                     params.ActionSource)
			playArgs.PlayMediaSource = params.PlayMediaSource
			playArgs.LogReference = params.LogReference
			playArgs.ExtSchedulerReference = params.SchedulerReference

			TriggerActionEvent(Me, playArgs)
			' The timer starts after the Play event is raised, so the first position update
			' follows the event.
			_PositionTimer.Start()

			Return Task.FromResult(True)
		End Function

		Public Overrides Function PlayAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' set the state
			State.Status = MediaPlayerState.StatusEnum.Playing
			' Plays whatever State.MediaItem holds, normally the item from an earlier
			' CueItemAsync, and restarts the position clock from now.
			FirstPlayStartDate = DateTime.UtcNow

			' raise an event
			Dim eventArgs As New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Play, State.MediaItem, MediaPlayerState.PlayModeEnum.SingleItem, actionSource)
			eventArgs.LogReference = LogReference

			TriggerActionEvent(Me, eventArgs)
			_PositionTimer.Start()
			Return Task.FromResult(True)
		End Function

		''' <summary>
		''' Pause is refused with False, and the status stays Playing, so position keeps advancing.
		''' </summary>
		Public Overrides Function PauseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' no operation for this player
			Return Task.FromResult(False)
		End Function

#End Region

#Region "Segment Play And Cue"
		''' <summary>
		''' Segment cue and play are not supported and report False without touching State.
		''' </summary>
		Public Overrides Function CueItemSegmentAsync(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As MediaPlayerBase.ItemParams = Nothing) As Task(Of Boolean)
			' no-op operation
			Return Task.FromResult(False)
		End Function

		Public Overrides Function PlayItemSegmentAsync(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As MediaPlayerBase.ItemParams = Nothing) As Task(Of Boolean)
			' no-op operation
			Return Task.FromResult(False)
		End Function
#End Region

#Region "Playlist Handling"
		''' <summary>
		''' List cueing reports False, and clearing a list completes immediately.
		''' </summary>
		Public Overrides Function CueListAsync(mediaList As MediaList, Optional params As MediaPlayerBase.ItemParams = Nothing) As Task(Of Boolean)
			' no-op
			Return Task.FromResult(False)
		End Function

		Public Overrides Function ListClearItemsAsync() As Task
			Return Task.CompletedTask
		End Function
#End Region

#End Region

#Region "Positioning"

		''' <summary>
		''' Seeking always reports False, since position comes only from the time elapsed since
		''' FirstPlayStartDate.
		''' </summary>
		Public Overrides Function SeekItemAsync(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As MediaPlayerBase.ItemParams = Nothing) As Task(Of Boolean)
			' no operation for this player
			Return Task.FromResult(False)
		End Function

		Public Overrides Function SeekActualPositionAsync(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' no operation for this player
			Return Task.FromResult(False)
		End Function

		Public Overrides Function SeekActualPercentAsync(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' no operation for this player
			Return Task.FromResult(False)
		End Function

		Public Overrides Function SeekPositionAsync(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' no operation for this player	
			Return Task.FromResult(False)
		End Function

		Public Overrides Function SeekPercentAsync(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
			' no operation for this player
			Return Task.FromResult(False)

		End Function

#End Region

#Region "Timers"
		''' <summary>
		''' With AutoReset False each tick fires once, and the handler re-arms the timer, so
		''' callbacks never overlap. The gap between updates is at least 50 ms.
		''' </summary>
		Private WithEvents _PositionTimer As New System.Timers.Timer(50) With {.AutoReset = False}

		Private Sub _PositionTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _PositionTimer.Elapsed
			' Comparing with Nothing tests for the default DateTime, meaning no play has started
			' since construction.
			If IsNothing(State) OrElse FirstPlayStartDate = Nothing Then Return

			With State
				' The zero-length guard keeps the percentage division below from dividing by zero
				' ticks.
				If IsNothing(.MediaItem) OrElse .MediaItem.TotalLength <= TimeSpan.Zero Then Exit Sub
				' Example: for a 3-minute item started 30 seconds ago, played is 0:30, remaining
				' is 2:30 and the percentage is 100 × 30 / 180 ≈ 16.7.
				Dim playedPosition As TimeSpan = DateTime.UtcNow - FirstPlayStartDate
				Dim remainingPosition As TimeSpan = .MediaItem.TotalLength - playedPosition
				.SetPlayedPositions(playedPosition, remainingPosition, 100 * (playedPosition.Ticks / .MediaItem.TotalLength.Ticks))

				' The timer re-arms only while State reports playing, so after CloseAsync sets
				' Closed the update chain ends.
				If State.IsPlaying Then _PositionTimer.Start()
			End With
		End Sub
#End Region
	End Class
End Namespace
