Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports S = GaldeLio.SmoothStream5.SmoothStream5FN

Namespace SmoothStream5
''' <summary>
''' The rest of AudioPlayer: opening, cueing, playing, pausing, seeking and closing through the
''' current engine, the engine's callbacks, the position timer and the types the player's events use.
''' </summary>
Partial Public Class AudioPlayer

#Region "Types"
    ''' <summary>
    ''' Set through the Status property. OpenAudioAsync goes Opening then Cued, or Closed on
    ''' failure; the Playing callback gives Playing or PlayingLoop; CloseMedia ends in Closed.
    ''' </summary>
    Public Enum StatusEnum
        Closed = 0
        Opening = 1
        Cued = 2
        Playing = 3
        PlayingLoop = 4
        Paused = 5
    End Enum

    ''' <summary>The SMX engine generation in use, from HKLM\SOFTWARE\GaldeLio\Smx5 "SmxVersion".</summary>
    Public Enum SmxVersionEnum
        ''' <summary>
        ''' The shared constructor keeps the registry value within 4 to 5, so V3 is never chosen
        ''' from there.
        ''' </summary>
        V3 = 3
        Smx4 = 4
        Smx5 = 5
    End Enum

    Public Enum OpenAudioResultEnum
        Failed = 0
        Success = 1
        ''' <summary>The open was overtaken by another open or a close.</summary>
        UserStop = 2
        InvalidParameters = 3
        NotInitialised = 4
        FileNotFound = 5
    End Enum

    ''' <summary>
    ''' Result is Success only when the file is open and cued; FailMessage is set only on
    ''' InvalidParameters, NotInitialised, FileNotFound and Failed.
    ''' </summary>
    Public Structure OpenAudioResult
        Public Sub New(result As OpenAudioResultEnum, Optional failMessage As String = Nothing)
            Me.Result = result
            Me.FailMessage = failMessage
        End Sub
        Public Result As OpenAudioResultEnum
        Public FailMessage As String
    End Structure

    ''' <summary>
    ''' What to open: StartTime and EndTime bound the audio played (a negative time means the file's
    ''' start or end), StartingVolume below zero keeps the current volume.
    ''' </summary>
    Public Class OpenAudioParams
        Inherits PlayerBase.OpenMediaParams
        Public Sub New(mediaLocation As String)
            Me.MediaLocation = mediaLocation
        End Sub
        Public StartTime As TimeSpan = TimeSpan.FromSeconds(-1)
        Public EndTime As TimeSpan = TimeSpan.FromSeconds(-1)
        Public StartingVolume As Single = -1
        Public PlayRate As Single = 1
        Public PreservePitch As Boolean
        ''' <summary>
        ''' File unless the caller sets another source type; it is handed to the engine's
        ''' OpenMediaAsync with the other parameters.
        ''' </summary>
        Public AudioSourceType As GaldeLio.Smx5.SmxTypes.AudioSourceTypeEnum = GaldeLio.Smx5.SmxTypes.AudioSourceTypeEnum.File
    End Class

    Public Class PositionNotification
        Public Sub New(reference As Integer, position As TimeSpan)
            Me.Reference = reference
            Me.Position = position
        End Sub
        Public Property Reference As Integer
        Public Property Position As TimeSpan
        Public Property UserData As Long
        Public Property Active As Boolean
        Public Property Notified As Boolean
        Public Overrides Function ToString() As String
            Return $"Ref:{Reference} at {Position} userData:{UserData}"
        End Function
    End Class

    Public Class PositionNotifyEventArgs
        Inherits EventArgs
        Public Sub New(notification As PositionNotification)
            Me.Notification = notification
        End Sub
        Public ReadOnly Property Notification As PositionNotification
    End Class

    Public Class PositionChangedEventArgs
        Inherits EventArgs
        Public Sub New(playedTime As TimeSpan, remainingTime As TimeSpan, percent As Single)
            Me.PlayedTime = playedTime
            Me.RemainingTime = remainingTime
            Me.Percent = percent
        End Sub
        Public ReadOnly Property PlayedTime As TimeSpan
        Public ReadOnly Property RemainingTime As TimeSpan
        Public ReadOnly Property Percent As Single
    End Class

    Public Class LoopEventArgs
        Inherits EventArgs
        Public Sub New(loopReference As Integer)
            Me.LoopReference = loopReference
        End Sub
        Public ReadOnly Property LoopReference As Integer
    End Class

    Public Class VolumeNotifyEventArgs
        Inherits EventArgs
        ''' <summary>Begin, Middle and End (and Finished) are other names of the three notifications.</summary>
        Public Enum NotificationTypeEnum
            NotifyAtStart = 0
            Notify = 1
            NotifyAtEnd = 2
            Begin = NotifyAtStart
            Middle = Notify
            Finished = Notify
            [End] = NotifyAtEnd
        End Enum
        Public Sub New(changeItem As VolumeChange, notifyType As NotificationTypeEnum)
            Me.ChangeItem = changeItem
            Me.NotifyType = notifyType
        End Sub
        Public ReadOnly Property ChangeItem As VolumeChange
        Public ReadOnly Property NotifyType As NotificationTypeEnum
    End Class

    Public Class VolumeChangedEventArgs
        Inherits EventArgs
        Public Sub New(newVolume As Short)
            Me.NewVolume = newVolume
        End Sub
        Public ReadOnly Property NewVolume As Short
    End Class

    Public Class PlayerErrorEventArgs
        Inherits EventArgs
        Public Sub New(errorCode As Integer, message As String)
            Me.ErrorCode = errorCode
            Me.Message = message
        End Sub
        Public ReadOnly Property ErrorCode As Integer
        Public ReadOnly Property Message As String
    End Class

    Public Delegate Sub VolumeChangeNotifyEventEventHandler(sender As AudioPlayer, e As VolumeNotifyEventArgs)
    Public Delegate Sub PositionNotifyEventEventHandler(sender As AudioPlayer, e As PositionNotifyEventArgs)
    Public Delegate Sub LevelChangedEventEventHandler(sender As AudioPlayer, e As LevelChangedEventArgs)
    Public Delegate Sub CurrentVolumeChangedEventEventHandler(sender As AudioPlayer, e As VolumeChangedEventArgs)
    Public Delegate Sub EngineTypeChangedEventEventHandler()
#End Region

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event StatusChangeEvent(sender As AudioPlayer, newStatus As StatusEnum)
    Public Event PositionChangedEvent(sender As AudioPlayer, e As PositionChangedEventArgs)
    Public Event AudioEndReachedEvent(sender As AudioPlayer, e As EventArgs)
    Public Event PlayerError(sender As Object, e As PlayerErrorEventArgs)
    Public Event LoopActivatedEvent(sender As AudioPlayer, e As LoopEventArgs)
    Public Event LoopRestartEvent(sender As AudioPlayer, e As LoopEventArgs)
    Public Event LoopCompletedEvent(sender As AudioPlayer, e As LoopEventArgs)
    Public Event LoopDiscardedEvent(sender As AudioPlayer, e As LoopEventArgs)

    Protected Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "State"
    ''' <summary>
    ''' Shared by every player and read once, in the shared constructor, before any instance exists.
    ''' </summary>
    Private Shared _SmxVersion As SmxVersionEnum
    Private _EngineType As PlayerBase.EngineTypeEnum
    Private _DeviceIndex As Integer
    Private _DeviceSubIndex As Short
    Private _ReportErrors As Boolean
    Private _Status As StatusEnum = StatusEnum.Closed
    Private _IsClosing As Boolean
    Private _IsPlaying As Boolean
    Private _AudioFilename As String = ""
    Private _AudioFinished As Boolean
    Private _AudioBaseTime As TimeSpan
    Private _TotalLength As TimeSpan
    Private _SecondsPlayed As TimeSpan
    ''' <summary>
    ''' -1 s is a value no played time can take; CloseMedia puts it back for each new file.
    ''' </summary>
    Private _LastSecondsPlayed As TimeSpan = TimeSpan.FromSeconds(-1)
    Private _SecondsRemain As TimeSpan
    Private _PercentPlayed As Single
    Private _PlayRate As Single = 1
    Private _PlayRatePreservePitch As Boolean
    Private _LoopItems As List(Of LoopItem)
    Private _ActiveLoopReference As Integer
    Private _ActiveLoopDoneCount As Integer
    Private _Levels As LevelsStructure
    ''' <summary>While a file is open, updates the position, notifications and levels every 50 ms.</summary>
    Private WithEvents _PositionTimer As New Timers.Timer(50)

    ''' <summary>The tags the engine last read from a stream.</summary>
    Public ReadOnly Property StreamMetadata As IEnumerable(Of Tuple(Of String, String))

    Shared Sub New()
        ' The registry value is brought into the range 4 to 5, with 5 passed as the fallback; for
        ' example a stored 3 becomes Smx4.
        _SmxVersion = CType(ModGeneral.ToRange(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Smx5", "SmxVersion", 5), 4, 5), SmxVersionEnum)
    End Sub

    Public Sub New()
        _VolumeChanges = New List(Of VolumeChange)
        _PositionNotifications = New List(Of PositionNotification)
        _FirstVolumeChangeTime = TimeSpan.FromSeconds(-1)
        _LastVolumeChangeTime = TimeSpan.FromSeconds(-1)
        _FirstPositionNotificationTime = TimeSpan.FromSeconds(-1)
        _LastPositionNotificationTime = TimeSpan.FromSeconds(-1)
        _PlayVolume = 100
        _LastUserVolume = 100
        _LastVolumeAfterChanges = 100
        With SmoothStreamSettings.Current
            _WaveBufferLengthms = .PlayBufferLengthMS
            ' Buffer count is the total length divided by one buffer's length, never below 1. For
            ' example a total of 2000 ms with 250 ms buffers gives 8; a total of 100 ms gives 0,
            ' raised to 1. The inner Max(1, …) keeps the division from being by zero.
            _NumberWavebuffers = Math.Max(1, .TotalPlayBufferLengthMS \ Math.Max(1, .PlayBufferLengthMS))
        End With
    End Sub
#End Region

#Region "Media control"
    ''' <summary>
    ''' Returns at once with InvalidParameters or NotInitialised before any state changes; once past
    ''' those checks any file already open is closed first, so a failed open leaves the player
    ''' Closed.
    ''' </summary>
    Public Async Function OpenAudioAsync(params As OpenAudioParams) As Task(Of OpenAudioResult)
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start OpenAudioAsync: " & If(params?.MediaLocation, ""), DebugMode.Normal, DebugIndent.Indent)
        If params Is Nothing OrElse String.IsNullOrWhiteSpace(params.MediaLocation) Then
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as no media given", DebugMode.Normal, DebugIndent.Outdent)
            Return New OpenAudioResult(OpenAudioResultEnum.InvalidParameters, "No media was given to open")
        End If
        If _CurrentEngine Is Nothing Then EngineType = PlayerBase.EngineTypeEnum.Smx
        ' An engine that is not Running is initialised here, and only a return of 0 counts as
        ' started.
        If _CurrentEngine Is Nothing OrElse (_CurrentEngine.Status <> PlayerBase.StatusEnum.Running AndAlso _CurrentEngine.InitialiseSmoothStream() <> 0) Then
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as the engine could not start", DebugMode.Normal, DebugIndent.Outdent)
            Return New OpenAudioResult(OpenAudioResultEnum.NotInitialised, "The audio engine could not be started")
        End If
        If _AudioFilename > "" Then Await CloseAudioAsync()

        ' Wraps the counter to 0 above 2^30, so the increment below can never overflow an Integer.
        If _OpenedFileCounter > 2 ^ 30 Then _OpenedFileCounter = 0
        _OpenedFileCounter += 1
        ' The local copy marks this call. If another OpenAudioAsync starts while this one awaits
        ' the engine, it bumps the counter, the comparison after the await fails and this call
        ' returns UserStop, leaving the state to the newer open.
        Dim openedFileCounter As Integer = _OpenedFileCounter
        Status = StatusEnum.Opening
        PlayRate = params.PlayRate
        PlayRatePreservePitch = params.PreservePitch

        Dim result As PlayerBase.OpenMediaResult = Await _CurrentEngine.OpenMediaAsync(params)
        If openedFileCounter <> _OpenedFileCounter Then
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as overtaken by another open or close", DebugMode.Normal, DebugIndent.Outdent)
            Return New OpenAudioResult(OpenAudioResultEnum.UserStop)
        End If
        If result.Result <> PlayerBase.OpenMediaResultsEnum.Ok Then
            Status = StatusEnum.Closed
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as the engine failed: " & result.ToString(), DebugMode.Normal, DebugIndent.Outdent)
            Return New OpenAudioResult(If(result.Result = PlayerBase.OpenMediaResultsEnum.FileNotFound, OpenAudioResultEnum.FileNotFound, OpenAudioResultEnum.Failed), result.ToString())
        End If

        TotalLength = GetEngineLength()
        ' Start is clamped into the file. For example StartTime -1 s gives zero; 90 s on a 60 s
        ' file gives 60 s.
        _AudioStart = If(params.StartTime > TimeSpan.Zero, ModGeneral.Min(params.StartTime, _TotalLength), TimeSpan.Zero)
        ' EndTime is used only when it lies after AudioStart and before the file's end. With start
        ' 10 s and a 60 s file, EndTime 30 s stays 30 s, while 70 s or -1 s becomes 60 s.
        _AudioEnd = If(params.EndTime > _AudioStart AndAlso params.EndTime < _TotalLength, params.EndTime, _TotalLength)
        _AudioBaseTime = TimeSpan.Zero
        _AudioFinished = False
        LoopItems = If(params.LoopItems, New List(Of LoopItem))
        AudioFileName = params.MediaLocation
        NotifyPropertyChanged("AudioStart")
        NotifyPropertyChanged("AudioEnd")
        ' A negative StartingVolume still reapplies the current _PlayVolume, so the new file
        ' starts at the volume the player already had.
        If params.StartingVolume >= 0 Then PlayVolume = params.StartingVolume Else SetPlaybackVolume(_PlayVolume, False)

        ' Loop references are 1-based: the first item is reference 1, and the loop callback reads
        ' _LoopItems(reference - 1). The loop counts as active only if the engine accepts it.
        If _LoopItems.Count > 0 AndAlso _CurrentEngine.SetActiveLoop(_LoopItems(0)) Then
            ActiveLoopReference = 1
            ActiveLoopDoneCount = 0
            RaiseEvent LoopActivatedEvent(Me, New LoopEventArgs(1))
        End If
        ' The seek is skipped when playback starts at the file's start.
        If _AudioStart > TimeSpan.Zero Then Await _CurrentEngine.SeekMediaAsync(_AudioStart)
        UpdateAudioTimes(False)
        Status = StatusEnum.Cued
        ' Started only once the file is cued; the timer is stopped again first thing in
        ' CloseMedia.
        _PositionTimer.Start()
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish OpenAudioAsync", DebugMode.Normal, DebugIndent.Outdent)
        Return New OpenAudioResult(OpenAudioResultEnum.Success)
    End Function

    ''' <summary>Stops playing and goes back to AudioStart.</summary>
    Public Async Function CueAudioAsync() As Task(Of Boolean)
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start CueAudioAsync", DebugMode.Normal, DebugIndent.Indent)
        If _CurrentEngine Is Nothing OrElse _AudioFilename = "" Then
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as nothing is open", DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If
        ' Pausing before the seek keeps the engine from playing on from AudioStart;
        ' Callback_Paused also clears _IsPlaying.
        If _IsPlaying Then Await _CurrentEngine.PausePlaybackAsync()
        If Not Await _CurrentEngine.SeekMediaAsync(_AudioStart) Then
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as the engine could not seek", DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If
        ' Clearing _AudioFinished is what lets PlayAudioAsync run again after the end was reached.
        _AudioFinished = False
        UpdateAudioTimes(False)
        Status = StatusEnum.Cued
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish CueAudioAsync", DebugMode.Normal, DebugIndent.Outdent)
        Return True
    End Function

    ''' <summary>Plays from the current position; a player that reached AudioEnd must be cued or seeked first.</summary>
    Public Async Function PlayAudioAsync() As Task(Of Boolean)
        ' Returns True once the engine is asked to play; _IsPlaying and the Playing status follow
        ' only from the engine's Playing callback.
        If _CurrentEngine Is Nothing OrElse _AudioFilename = "" OrElse _AudioFinished Then Return False
        Await _CurrentEngine.StartPlaybackAsync()
        Return True
    End Function

    Public Async Function PauseAudioAsync() As Task(Of Boolean)
        If _CurrentEngine Is Nothing OrElse _AudioFilename = "" Then Return False
        Await _CurrentEngine.PausePlaybackAsync()
        UpdateAudioTimes(False)
        Return True
    End Function

    ''' <summary>Moves to a position, kept within AudioStart to AudioEnd.</summary>
    Public Async Function SeekTimeAsync(newPosition As TimeSpan) As Task(Of Boolean)
        If _CurrentEngine Is Nothing OrElse _AudioFilename = "" Then Return False
        ' Clamped to AudioStart..AudioEnd: with 5 s to 60 s, a seek to 70 s goes to 60 s and one
        ' to 0 s goes to 5 s.
        newPosition = ModGeneral.ToRange(newPosition, _AudioStart, _AudioEnd)
        If Not Await _CurrentEngine.SeekMediaAsync(newPosition) Then Return False
        _AudioFinished = False
        UpdateAudioTimes(False)
        Return True
    End Function

    Public Async Function CloseAudioAsync() As Task
        ' IsClosing is raised only while playing, around the pause; CloseMedia sets it back to
        ' False near its end.
        If _CurrentEngine IsNot Nothing AndAlso _IsPlaying Then
            IsClosing = True
            Await _CurrentEngine.PausePlaybackAsync()
        End If
        CloseMedia()
    End Function

    ''' <summary>Closes the file and shuts the engine down.</summary>
    Public Sub Terminate()
        CloseMedia()
        _CurrentEngine?.TerminateSmoothStream()
    End Sub

    ''' <summary>
    ''' The timer is stopped first, so no position or end update runs on half-reset state. The
    ''' engine is asked to close only when a file is open. Fields are then reset to the
    ''' constructor's values and Status is set to Closed last.
    ''' </summary>
    Private Sub CloseMedia()
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start CloseMedia", DebugMode.Normal, DebugIndent.Indent)
        _PositionTimer.Stop()
        If _AudioFilename > "" Then _CurrentEngine?.CloseMedia()
        _IsPlaying = False
        _AudioFinished = False
        ' Each list is cleared under a lock on that same list.
        SyncLock _VolumeChanges
            _VolumeChanges.Clear()
        End SyncLock
        SyncLock _PositionNotifications
            _PositionNotifications.Clear()
        End SyncLock
        CheckVolumeChangeTimes()
        CheckPositionNotifications()
        ' The volume after changes falls back to the last user volume, so no scheduled change
        ' carries over to the next file.
        _LastVolumeAfterChanges = _LastUserVolume
        ActiveLoopReference = 0
        ActiveLoopDoneCount = 0
        LoopItems = Nothing
        AudioFileName = ""
        TotalLength = TimeSpan.Zero
        _AudioStart = TimeSpan.Zero
        _AudioEnd = TimeSpan.Zero
        SecondsPlayed = TimeSpan.Zero
        SecondsRemain = TimeSpan.Zero
        PercentPlayed = 0
        _LastSecondsPlayed = TimeSpan.FromSeconds(-1)
        Levels = New LevelsStructure
        IsClosing = False
        Status = StatusEnum.Closed
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish CloseMedia", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' SMX 5 gives a TimeSpan and SMX 4 seconds. Any other engine gives zero, which makes AudioEnd
    ''' zero, so the timer's end check never fires.
    ''' </summary>
    Private Function GetEngineLength() As TimeSpan
        If TypeOf _CurrentEngine Is SMX5PlayerWrapper Then Return DirectCast(_CurrentEngine, SMX5PlayerWrapper).AudioDuration
        If TypeOf _CurrentEngine Is SMX4PlayerWrapper Then Return TimeSpan.FromSeconds(DirectCast(_CurrentEngine, SMX4PlayerWrapper).FileAudioLengthSecs)
        Return TimeSpan.Zero
    End Function

    Private Function GetEngineLevels() As LevelsStructure
        If TypeOf _CurrentEngine Is SMX5PlayerWrapper Then Return DirectCast(_CurrentEngine, SMX5PlayerWrapper).GetCurrentLevels()
        If TypeOf _CurrentEngine Is SMX4PlayerWrapper Then Return DirectCast(_CurrentEngine, SMX4PlayerWrapper).GetCurrentLevels()
        Return New LevelsStructure
    End Function

    ''' <summary>Playback passed AudioEnd, or the engine reached the end of the media.</summary>
    Private Sub OnAudioEndReached(fromPositionUpdate As Boolean)
        ' Runs at most once per play-through: the timer, MediaEndReached and EndOfFileReached can
        ' all call it, and the first call sets _AudioFinished. Nothing happens once the file is
        ' closed.
        If _AudioFinished OrElse _AudioFilename = "" Then Return
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "AudioEndReached FromPositionUpdate:" & fromPositionUpdate, DebugMode.Normal, DebugIndent.None)
        _AudioFinished = True
        If _IsPlaying Then _CurrentEngine?.PausePlaybackAsync()
        _IsPlaying = False
        ' Levels are zeroed so the meters drop at the end instead of holding the last reading.
        Levels = New LevelsStructure
        UpdateAudioTimes(False)
        RaiseEvent AudioEndReachedEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub _PositionTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PositionTimer.Elapsed
        ' Checked before dispatching so an idle player does no cross-thread call, and checked
        ' again inside because a pause or close can land before the dispatched delegate runs.
        If Not _IsPlaying Then Return
        DispatchService.Invoke(
            Sub()
                If Not _IsPlaying Then Return
                UpdateAudioTimes(True)
                Levels = GetEngineLevels()
                ' A zero AudioEnd means no end is known, so the check is skipped rather than
                ' firing at once.
                If _SecondsPlayed >= _AudioEnd AndAlso _AudioEnd > TimeSpan.Zero Then OnAudioEndReached(True)
            End Sub)
    End Sub

    Private Sub SetPlayingStatus()
        ' With SMX 5 the engine reports loop ends, so a loop in use shows as PlayingLoop; other
        ' engines' loop restarts are found from the position while Playing.
        Status = If(_ActiveLoopReference > 0 AndAlso TypeOf _CurrentEngine Is SMX5PlayerWrapper, StatusEnum.PlayingLoop, StatusEnum.Playing)
    End Sub
#End Region

#Region "IPlayerCallback"
    Private Sub Callback_Initialised() Implements IPlayerCallback.Initialised
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Engine initialised", DebugMode.Normal, DebugIndent.None)
    End Sub

    Private Sub Callback_Playing() Implements IPlayerCallback.Playing
        _IsPlaying = True
        SetPlayingStatus()
    End Sub

    ''' <summary>
    ''' Position and times are refreshed so they show where playback actually stopped.
    ''' </summary>
    Private Sub Callback_Paused() Implements IPlayerCallback.Paused
        _IsPlaying = False
        UpdateAudioTimes(False)
    End Sub

    Private Sub Callback_Terminated() Implements IPlayerCallback.Terminated
        _IsPlaying = False
        ' With a file open the whole CloseMedia reset runs; otherwise only the status is set to
        ' Closed.
        If _AudioFilename > "" Then CloseMedia() Else Status = StatusEnum.Closed
    End Sub

    Private Sub Callback_PlayerError(errorCode As Integer, message As String) Implements IPlayerCallback.PlayerError
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, $"Engine error {errorCode}: {message}", DebugMode.Normal, DebugIndent.None)
        RaiseEvent PlayerError(Me, New PlayerErrorEventArgs(errorCode, message))
    End Sub

    Private Sub Callback_MediaEndReached(sender As PlayerBase, e As IPlayerCallback.MediaEndReachedEventArgs) Implements IPlayerCallback.MediaEndReached
        ' End handling goes through DispatchService, the same route as the timer's updates, so it
        ' runs in the same context.
        DispatchService.Invoke(Sub() OnAudioEndReached(e.FromPositionUpdate))
    End Sub

    Private Sub Callback_EndOfFileReached(sender As PlayerBase, e As IPlayerCallback.EndOfFileReachedEventArgs) Implements IPlayerCallback.EndOfFileReached
        DispatchService.Invoke(Sub() OnAudioEndReached(e.FromPositionUpdate))
    End Sub

    ''' <summary>The engine finished a pass of the active loop: a restart while repeats remain, else completion.</summary>
    Private Sub Callback_LoopCompleted(sender As PlayerBase, e As EventArgs) Implements IPlayerCallback.LoopCompleted
        DispatchService.Invoke(
            Sub()
                ' The reference is read once so the checks and events all use the same loop.
                Dim loopReference As Integer = _ActiveLoopReference
                If loopReference <= 0 OrElse _LoopItems Is Nothing OrElse loopReference > _LoopItems.Count Then Return
                ActiveLoopDoneCount = sender.GetActiveLoopDoneCount()
                ' For example, with MaxLoops 3 a done count of 1 or 2 raises LoopRestartEvent; at
                ' 3 the loop is cleared and LoopCompletedEvent is raised. The status then goes
                ' back from PlayingLoop to Playing if audio is still playing.
                If _ActiveLoopDoneCount < _LoopItems(loopReference - 1).MaxLoops Then
                    RaiseEvent LoopRestartEvent(Me, New LoopEventArgs(loopReference))
                Else
                    ActiveLoopReference = 0
                    RaiseEvent LoopCompletedEvent(Me, New LoopEventArgs(loopReference))
                    If _IsPlaying Then SetPlayingStatus()
                End If
            End Sub)
    End Sub

    Private Sub Callback_OnStreamMetadata(metadata As IEnumerable(Of Tuple(Of String, String))) Implements IPlayerCallback.OnStreamMetadata
        ' The read-only property is set through its backing field, so the change is announced here
        ' by hand.
        _StreamMetadata = metadata
        NotifyPropertyChanged("StreamMetadata")
    End Sub
#End Region

#Region "IDisposable"
    Private _Disposed As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing. Terminate runs before the timer and engines are disposed,
        ' so the media is closed while they still exist.
        If _Disposed Then Return
        _Disposed = True
        Terminate()
        _PositionTimer.Dispose()
        _SMX5Player?.Dispose()
        _SMX4Player?.Dispose()
    End Sub
#End Region

End Class
End Namespace
