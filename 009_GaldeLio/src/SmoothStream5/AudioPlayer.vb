Imports System.IO
Imports Prism.Mvvm
Imports BRInterfaces5
Imports BRInterfaces5.AudioInterfaces
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports S = GaldeLio.SmoothStream5.SmoothStream5FN

Namespace SmoothStream5
Partial Public Class AudioPlayer : Implements IPlayerCallback, INotifyPropertyChanged, IDisposable

#Region "Private Methods"

    Private Sub UpdateAudioTimes(fromTimer As Boolean)
        If _CurrentEngine IsNot Nothing Then
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start UpdateAudioTimes FromTimer:" & fromTimer, DebugMode.Maximum, DebugIndent.Indent)
            If _AudioFilename = "" Then
                S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as no open Filename", DebugMode.Maximum, DebugIndent.Outdent)
                Exit Sub
            End If

            ' Handlers of the events raised below may open another file or close this player,
            ' which changes _OpenedFileCounter or Status. The counter is captured here so that
            ' each check after an event can stop this pass before it acts on the new file's state.
            Dim openedFileCounter As Integer = _OpenedFileCounter
            Dim fraction As Single
            Dim newPosition As TimeSpan

            ' Once the audio has finished, the position is pinned to whichever is earlier,
            ' _AudioEnd or _TotalLength. Otherwise it is the base time plus the engine's played
            ' time.
            If _AudioFinished Then
                If _AudioEnd < _TotalLength Then
                    newPosition = _AudioEnd
                Else
                    newPosition = _TotalLength
                End If
            Else
                newPosition = _AudioBaseTime + _CurrentEngine.SecondsPlayed
            End If

            ' A zero or negative total length reports zero for all three values instead of
            ' dividing by it.
            If _TotalLength > TimeSpan.Zero Then
                ' Clamped to 0–100. For example, 30s played of 120s gives 25.
                PercentPlayed = CSng(ModGeneral.ToRange(100.0 * (newPosition.TotalSeconds / _TotalLength.TotalSeconds), 0.0, 100.0))
                ' This compares against _SecondsPlayed before it is updated further down, so it
                ' must stay above the SecondsPlayed assignment. A backward jump while Playing with
                ' an active loop is taken to be a loop restart.
                If newPosition < _SecondsPlayed And _Status = StatusEnum.Playing AndAlso _ActiveLoopReference > 0 Then
                    ActiveLoopDoneCount = _CurrentEngine.GetActiveLoopDoneCount()
                    RaiseEvent LoopRestartEvent(Me, New LoopEventArgs(_ActiveLoopReference))
                End If
                ' Loop references are 1-based positions in _LoopItems. Completion is checked only
                ' for the SMX4 wrapper, and only once the position is 0.2s past the loop end. For
                ' example, with a loop ending at 10.0s the check starts after 10.2s.
                If _ActiveLoopReference > 0 AndAlso TypeOf _CurrentEngine Is SMX4PlayerWrapper AndAlso newPosition > _LoopItems(_ActiveLoopReference - 1).EndTime + TimeSpan.FromSeconds(0.2) Then
                    Dim loopStatus As PlayerBase.LoopStatusEnum = _CurrentEngine.GetActiveLoopStatus()
                    If loopStatus = PlayerBase.LoopStatusEnum.None OrElse loopStatus = PlayerBase.LoopStatusEnum.AfterEnd Then
                        ' The reference is cleared before the event is raised, so handlers see
                        ' ActiveLoopReference as zero. The completed reference travels in the
                        ' event args.
                        Dim completedLoopRef As Integer = _ActiveLoopReference
                        _ActiveLoopReference = 0
                        RaiseEvent LoopCompletedEvent(Me, New LoopEventArgs(completedLoopRef))
                    End If
                End If
                SecondsPlayed = newPosition
                SecondsRemain = _TotalLength - newPosition
            Else
                PercentPlayed = 0.0F
                SecondsPlayed = TimeSpan.Zero
                SecondsRemain = TimeSpan.Zero
            End If

            ' A negative _FirstVolumeChangeTime skips all volume-change handling.
            If _FirstVolumeChangeTime >= TimeSpan.Zero Then
                Dim newVolume As Single = -1.0F
                Dim setPermanently As Boolean = False
                Dim currentVolume As Single = _PlayVolume
                Dim volumeChanges As List(Of VolumeChange)

                ' The copy is taken under the lock so that changes to _VolumeChanges during event
                ' handlers do not disturb this loop.
                SyncLock _VolumeChanges
                    volumeChanges = _VolumeChanges.ToList()
                End SyncLock

                Dim playedTime As TimeSpan = _SecondsPlayed
                ' Past the last change, any end notifications still outstanding are fired once
                ' only, for example after a seek beyond the last fade. The flag stops this from
                ' repeating every tick until the position moves back.
                If playedTime > _LastVolumeChangeTime Then
                    If Not _PostLastVolumeCleanupDone Then
                        _PostLastVolumeCleanupDone = True
                        If _SecondsPlayed <> _LastSecondsPlayed Then
                            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Doing any PostLastVolumeCleanup", DebugMode.Maximum, DebugIndent.None)
                            ' Sorting is held off while this loop works by index, so the index
                            ' passed to TriggerVolumeChangeEndNotification keeps pointing at the
                            ' same entry. Every exit path resets the flag and calls
                            ' CheckVolumeChangeTimes.
                            _InhibitVolChangeSorting = True
                            For i As Integer = 0 To volumeChanges.Count - 1
                                If Not volumeChanges(i).NotifiedEnd Then
                                    TriggerVolumeChangeEndNotification(i)
                                    ' The end-notification handler may have opened another file or
                                    ' closed the player. In that case the sorting flag is restored
                                    ' and the times are rechecked before leaving.
                                    If openedFileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then
                                        _InhibitVolChangeSorting = False
                                        CheckVolumeChangeTimes()
                                        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit after LastVolumeChangeEnd Notify as file has changed", DebugMode.Maximum, DebugIndent.Outdent)
                                        Exit Sub
                                    End If
                                    If volumeChanges(i).SetVolumePermanently Then
                                        _LastVolumeAfterChanges = volumeChanges(i).EndVolume
                                    End If
                                    setPermanently = volumeChanges(i).SetVolumePermanently
                                End If
                            Next
                            _InhibitVolChangeSorting = False
                            CheckVolumeChangeTimes()
                        End If
                    End If
                    newVolume = _LastVolumeAfterChanges
                ElseIf playedTime >= _FirstVolumeChangeTime Then
                    ' Moving back inside the change range re-arms the one-time cleanup, so it runs
                    ' again when playback next passes the last change.
                    If _PostLastVolumeCleanupDone Then
                        _PostLastVolumeCleanupDone = False
                    End If
                    _InhibitVolChangeSorting = True
                    For i As Integer = 0 To volumeChanges.Count - 1
                        Dim change As VolumeChange = volumeChanges(i)
                        With change
                            If .Active Then
                                If _SecondsPlayed >= .StartTime Then
                                    If Not .NotifiedStart Then
                                        .NotifiedStart = True
                                        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "RaiseEvent VolumeChangeNotifyEvent (Start) " & change.Reference, DebugMode.Maximum, DebugIndent.None)
                                        RaiseEvent VolumeChangeNotifyEvent(Me, New VolumeNotifyEventArgs(change, VolumeNotifyEventArgs.NotificationTypeEnum.NotifyAtStart))
                                        If openedFileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then
                                            _InhibitVolChangeSorting = False
                                            CheckVolumeChangeTimes()
                                            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Maximum, DebugIndent.Outdent)
                                            Exit Sub
                                        End If
                                    End If
                                    ' A zero Duration jumps straight to EndVolume, which also
                                    ' avoids dividing by zero in the ramp below.
                                    If .Duration = TimeSpan.Zero Then
                                        newVolume = .EndVolume
                                        If Not .NotifiedEnd Then
                                            TriggerVolumeChangeEndNotification(i)
                                        End If
                                        setPermanently = .SetVolumePermanently
                                    ElseIf _SecondsPlayed < .StartTime + .Duration Then
                                        ' Linear ramp. For example, StartVolume 1.0, EndVolume
                                        ' 0.0, Duration 4s and 1s past StartTime gives fraction
                                        ' 0.25 and volume 0.75.
                                        fraction = CSng((_SecondsPlayed - .StartTime).TotalSeconds / .Duration.TotalSeconds)
                                        newVolume = .StartVolume + (.EndVolume - .StartVolume) * fraction
                                        ' A negative NotifyVolume turns this notification off.
                                        ' Notified limits it to one event per pass through the
                                        ' change.
                                        If .NotifyVolume >= 0.0F And Not .Notified Then
                                            ' On a fade-out the notification fires when the volume
                                            ' falls to or below NotifyVolume. Otherwise it fires
                                            ' when the volume rises to or above it.
                                            If .StartVolume > .EndVolume Then
                                                If newVolume <= .NotifyVolume Then
                                                    .Notified = True
                                                    S.AppendToSsDebugFile("AudPlay", _PlayerReference, "RaiseEvent VolumeChangeNotifyEvent (Fade out Notify) " & change.Reference, DebugMode.Maximum, DebugIndent.None)
                                                    RaiseEvent VolumeChangeNotifyEvent(Me, New VolumeNotifyEventArgs(change, VolumeNotifyEventArgs.NotificationTypeEnum.Notify))
                                                End If
                                            ElseIf newVolume >= .NotifyVolume Then
                                                .Notified = True
                                                S.AppendToSsDebugFile("AudPlay", _PlayerReference, "RaiseEvent VolumeChangeNotifyEvent (Fade in Notify) " & change.Reference, DebugMode.Maximum, DebugIndent.None)
                                                RaiseEvent VolumeChangeNotifyEvent(Me, New VolumeNotifyEventArgs(change, VolumeNotifyEventArgs.NotificationTypeEnum.Notify))
                                            End If
                                        End If
                                    Else
                                        ' Past the end of the ramp the change holds EndVolume.
                                        ' Later entries in list order overwrite newVolume, so the
                                        ' last started change in the list decides the volume.
                                        newVolume = .EndVolume
                                        If Not .NotifiedEnd Then
                                            TriggerVolumeChangeEndNotification(i)
                                        End If
                                        setPermanently = .SetVolumePermanently
                                    End If
                                    If openedFileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then
                                        _InhibitVolChangeSorting = False
                                        CheckVolumeChangeTimes()
                                        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Maximum, DebugIndent.Outdent)
                                        Exit Sub
                                    End If
                                Else
                                    ' Changes not yet reached have their flags cleared, so they
                                    ' notify again after seeking back before their start.
                                    .Notified = False
                                    .NotifiedStart = False
                                    .NotifiedEnd = False
                                End If
                            End If
                        End With
                    Next
                    _InhibitVolChangeSorting = False
                    CheckVolumeChangeTimes()
                Else
                    If _PostLastVolumeCleanupDone Then
                        _PostLastVolumeCleanupDone = False
                    End If
                    ' Before the first change, flags are reset only when the position has moved,
                    ' so a stationary player does not rework the list every tick.
                    If _SecondsPlayed <> _LastSecondsPlayed Then
                        For i As Integer = 0 To volumeChanges.Count - 1
                            Dim change As VolumeChange = volumeChanges(i)
                            change.Notified = False
                            change.NotifiedStart = False
                            change.NotifiedEnd = False
                        Next
                    End If
                    newVolume = _LastVolumeAfterChanges
                End If

                ' newVolume stays at -1 when no change applies, and the volume is only pushed when
                ' it differs from _PlayVolume. A permanent change becomes the volume held after
                ' all changes.
                If newVolume >= 0.0F And currentVolume <> newVolume Then
                    If setPermanently Then
                        _LastVolumeAfterChanges = newVolume
                    End If
                    ' SetPlaybackVolume may raise events whose handlers switch file or close, so
                    ' the counter is checked again afterwards.
                    SetPlaybackVolume(newVolume, True)
                    If openedFileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then
                        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Maximum, DebugIndent.Outdent)
                        Exit Sub
                    End If
                End If
            End If

            ' PositionChangedEvent is raised only when the position differs from the previous
            ' call.
            If _SecondsPlayed <> _LastSecondsPlayed Then
                If _SmxVersion = SmxVersionEnum.Smx5 Then
                    S.AppendToSsDebugFile("AudPlay", _PlayerReference, String.Format("RaiseEvent PositionChangedEvent SMX5PlayerState:{0}", _SMX5Player.State), DebugMode.Maximum, DebugIndent.None)
                Else
                    S.AppendToSsDebugFile("AudPlay", _PlayerReference, "RaiseEvent PositionChangedEvent", DebugMode.Maximum, DebugIndent.None)
                End If
                RaiseEvent PositionChangedEvent(Me, New PositionChangedEventArgs(_SecondsPlayed, _SecondsRemain, _PercentPlayed))
                If openedFileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then
                    S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Maximum, DebugIndent.Outdent)
                    Exit Sub
                End If
            End If

            ' When a file is open but not playing, the status is derived from the position: Cued
            ' at zero, Paused anywhere else.
            If _AudioFilename > "" And Not _IsPlaying Then
                If _SecondsPlayed = TimeSpan.Zero Then
                    Status = StatusEnum.Cued
                Else
                    Status = StatusEnum.Paused
                End If
            End If

            ' A negative _FirstPositionNotificationTime skips position notifications. The branches
            ' below follow the same pattern as the volume changes.
            If _FirstPositionNotificationTime >= TimeSpan.Zero Then
                Dim notifications As List(Of PositionNotification)

                SyncLock _PositionNotifications
                    notifications = _PositionNotifications.ToList()
                End SyncLock

                Dim currentPosition As TimeSpan = _SecondsPlayed
                If currentPosition > _LastPositionNotificationTime Then
                    If Not _PostLastPositionCleanupDone Then
                        _PostLastPositionCleanupDone = True
                        If _SecondsPlayed <> _LastSecondsPlayed Then
                            ' As with volume changes, sorting is held off while entries are
                            ' triggered by index.
                            _InhibitPosNotifySorting = True
                            For i As Integer = 0 To notifications.Count - 1
                                TriggerPositionNotification(i)
                            Next
                            _InhibitPosNotifySorting = False
                            CheckPositionNotifications()
                        End If
                    End If
                ElseIf currentPosition >= _FirstPositionNotificationTime Then
                    _InhibitPosNotifySorting = True
                    If _PostLastPositionCleanupDone Then
                        _PostLastPositionCleanupDone = False
                    End If
                    For i As Integer = 0 To notifications.Count - 1
                        With notifications(i)
                            If .Active Then
                                If _SecondsPlayed >= .Position Then
                                    If Not .Notified Then
                                        TriggerPositionNotification(i)
                                        If openedFileCounter <> _OpenedFileCounter Or Status = StatusEnum.Closed Then
                                            _InhibitPosNotifySorting = False
                                            CheckPositionNotifications()
                                            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as file has changed", DebugMode.Maximum, DebugIndent.Outdent)
                                            Exit Sub
                                        End If
                                    End If
                                Else
                                    ' Notifications ahead of the position are re-armed, so they
                                    ' fire again after a rewind.
                                    .Notified = False
                                End If
                            End If
                        End With
                    Next
                    _InhibitPosNotifySorting = False
                    CheckPositionNotifications()
                Else
                    If _PostLastPositionCleanupDone Then
                        _PostLastPositionCleanupDone = False
                    End If
                    If _SecondsPlayed <> _LastSecondsPlayed Then
                        For i As Integer = 0 To notifications.Count - 1
                            notifications(i).Notified = False
                        Next
                    End If
                End If
            End If

            ' This must stay the last step. Every "_SecondsPlayed <> _LastSecondsPlayed" test
            ' above compares against the value stored here. The early exits skip it, so the next
            ' call still treats the position as moved.
            _LastSecondsPlayed = _SecondsPlayed
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish UpdateAudioTimes - " & _SecondsPlayed.ToString(), DebugMode.Maximum, DebugIndent.Outdent)
        End If
    End Sub

#End Region

#Region "Public Properties"

#Region "Properties raising Property Change Notifications"
    Public Property AudioFileName As String
        Get
            Return _AudioFilename
        End Get
        Private Set(value As String)
            ' The Nothing check keeps Equals from being called on a null field. While the field is
            ' Nothing, any assignment raises a notification.
            If _AudioFilename Is Nothing OrElse Not _AudioFilename.Equals(value) Then
                _AudioFilename = value
                NotifyPropertyChanged("AudioFileName")
            End If
        End Set
    End Property

    Public Property SecondsPlayed As TimeSpan
        Get
            Return _SecondsPlayed
        End Get
        Private Set(value As TimeSpan)
            If Not _SecondsPlayed.Equals(value) Then
                _SecondsPlayed = value
                NotifyPropertyChanged("SecondsPlayed")
            End If
        End Set
    End Property

    Public Property SecondsRemain As TimeSpan
        Get
            Return _SecondsRemain
        End Get
        Private Set(value As TimeSpan)
            If Not _SecondsRemain.Equals(value) Then
                _SecondsRemain = value
                NotifyPropertyChanged("SecondsRemain")
            End If
        End Set
    End Property

    Public Property PercentPlayed As Single
        Get
            Return _PercentPlayed
        End Get
        Private Set(value As Single)
            If Not _PercentPlayed.Equals(value) Then
                _PercentPlayed = value
                NotifyPropertyChanged("PercentPlayed")
            End If
        End Set
    End Property

    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Private Set(value As StatusEnum)
            If _Status <> value Then
                _Status = value
                ' StatusChangeEvent is raised before the PropertyChanged notification.
                RaiseEvent StatusChangeEvent(Me, _Status)
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>Indicates AudioPlayer is Closing (fading) or in the process of closing. The final event in the Closed cycle (the CloseCompletedEvent) is raised once the Fade is completed.</summary>
    Public Property IsClosing As Boolean
        Get
            Return _IsClosing
        End Get
        Private Set(value As Boolean)
            If Not _IsClosing.Equals(value) Then
                _IsClosing = value
                NotifyPropertyChanged("IsClosing")
            End If
        End Set
    End Property

    Public ReadOnly Property AudioStart As TimeSpan
        Get
            Return _AudioStart
        End Get
    End Property

    Public ReadOnly Property AudioEnd As TimeSpan
        Get
            Return _AudioEnd
        End Get
    End Property

    Public ReadOnly Property AudioLength As TimeSpan
        Get
            ' For example, AudioStart 2s and AudioEnd 62s give 60s.
            Return _AudioEnd - _AudioStart
        End Get
    End Property

    Public Property TotalLength As TimeSpan
        Get
            Return _TotalLength
        End Get
        Private Set(value As TimeSpan)
            If Not _TotalLength.Equals(value) Then
                _TotalLength = value
                NotifyPropertyChanged("TotalLength")
            End If
        End Set
    End Property

    Public Property PlayRate As Single
        Get
            ' Engines without play-rate support always report 1.0, and the setter ignores values
            ' for them.
            If _CurrentEngine IsNot Nothing AndAlso (_CurrentEngine.Flags And PlayerBase.EngineFlags.SupportsPlayRate) <> 0 Then
                Return _PlayRate
            Else
                Return 1.0F
            End If

        End Get
        Private Set(ByVal value As Single)
            If (_CurrentEngine.Flags And PlayerBase.EngineFlags.SupportsPlayRate) <> 0 Then
                If Not _PlayRate.Equals(value) Then
                    _PlayRate = value
                    NotifyPropertyChanged("PlayRate")
                End If
            End If
        End Set
    End Property

    Public Property PlayRatePreservePitch As Boolean
        Get
            Return _PlayRatePreservePitch
        End Get
        Private Set(ByVal value As Boolean)
            If Not _PlayRatePreservePitch.Equals(value) Then
                _PlayRatePreservePitch = value
                NotifyPropertyChanged("PlayRatePreservePitch")
            End If

        End Set
    End Property

    Public Property PlayerReference As Integer
        Get
            Return _PlayerReference
        End Get
        Set(ByVal value As Integer)
            If _PlayerReference <> value Then
                S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start Set PlayerReference: " & value, DebugMode.Normal, DebugIndent.Indent)
                _PlayerReference = value
                ' The reference is pushed to both wrappers, whether or not they are the current
                ' engine, so their debug output stays tagged with it.
                If _SMX4Player IsNot Nothing Then _SMX4Player.PlayerReference = _PlayerReference
                If _SMX5Player IsNot Nothing Then _SMX5Player.PlayerReference = _PlayerReference
                NotifyPropertyChanged("PlayerReference")
                S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish Set PlayerReference: " & value, DebugMode.Normal, DebugIndent.Outdent)
            End If
        End Set
    End Property

    Public Property ReportErrors As Boolean
        Get
            Return _ReportErrors
        End Get
        Set(ByVal value As Boolean)
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start ReportErrors: " & value, DebugMode.Normal, DebugIndent.Indent)
            _ReportErrors = value
            If _SMX4Player IsNot Nothing Then _SMX4Player.ReportErrors = value
            If _SMX5Player IsNot Nothing Then _SMX5Player.ReportErrors = value
            ' The current engine is set as well as the two wrappers above.
            If _CurrentEngine IsNot Nothing Then _CurrentEngine.ReportErrors = _ReportErrors
            NotifyPropertyChanged("ReportErrors")
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish ReportErrors", DebugMode.Normal, DebugIndent.Outdent)
        End Set
    End Property

    Public Property LoopItems As List(Of LoopItem)
        Get
            Return _LoopItems
        End Get
        Private Set(value As List(Of LoopItem))
            ' This setter raises no PropertyChanged notification.
            If _LoopItems Is Nothing OrElse Not _LoopItems.Equals(value) Then
                _LoopItems = value
            End If
        End Set
    End Property
    ''' <summary>Returns the Reference of the 'current' active loop if Status is playing and a loop is active. Otherwise returns Zero ... 
    ''' If the current active loop is nested in other loops that are higher in the loop list then this property is returns the Reference of the current 'innermost' active loop
    ''' (ie from those loops that are 'nested inside')</summary>
    Public Property ActiveLoopReference As Integer
        Get
            Return _ActiveLoopReference
        End Get
        Private Set(value As Integer)
            If Not _ActiveLoopReference.Equals(value) Then
                _ActiveLoopReference = value
                NotifyPropertyChanged("ActiveLoopReference")
            End If
        End Set
    End Property
    ''' <summary>Count of completed plays of the current Active Loop (ActiveLoopReference). Only has a meaningful value when an Active Loop is playing and the current
    ''' Active Loop has a specified Repeats Count and a specified Duration.
    ''' Does not count the initial play of the loop (the first pass) - just the completed repeat plays,starting from zero for a completely new loop and incrementing with each repeat completed during the lifetime
    ''' of the current Active Loop
    ''' </summary>
    Public Property ActiveLoopDoneCount As Integer
        Get
            Return _ActiveLoopDoneCount
        End Get
        Private Set(value As Integer)
            If Not _ActiveLoopDoneCount.Equals(value) Then
                _ActiveLoopDoneCount = value
                NotifyPropertyChanged("ActiveLoopDoneCount")
            End If
        End Set
    End Property

    ''' <summary>Requests current ActiveLoop to Complete and stop further looping (if currently looping)
    '''  or jump to end (forward only - if not looping but current position is before the loop-end).</summary>
    ''' <param name="jumpToLoopEnd">If True then the audio is played normally (looping if the loop has any further repeats remaining) until the LoopEndTime (in case leading up to, and including the last repeat, has not already occured).
    ''' If False then the currently playing loop finishes playing from the currently playing position to the end of the loop and does not repeat any further ... if a repeat was about to start from the loop start, then the audio is jumped to the LoopEndTime and continues playing normally
    ''' (often approach used when skipping to the following intro).
    ''' If False and there are no more loops to play then audio is stopped and jumped back to the end of the last loop (if currently playing outside the loop range) or left at the end of the current loop (if currently playing inside the loop range)
    '''</param>
    ''' <returns>True if request initiated successfully, False otherwise (no Active Loop or completion request previously issued in this loop and not yet completed or some unforeseen error)</returns>
    ''' <remarks>The request is acknowledged and effectively takes place when the LoopCompletedEvent event is raised.
    '''  
    ''' Takes no action and returns False if - 
    ''' No Active Loop (or a Completion request has already been issued for the current active loop currently (which has yet to complete).
    ''' 
    '''  If Status is Cued OR (Playing and not Jumping) OR (PausedTimed and LoopCompletedEvent already raised for this loop) OR Pause (untimed) then the completion is done immediately and ActiveLoopReference set to Zero (and LoopCompletedEvent is raised)
    ''' Also takes no action and returns False if -
    ''' Status is Closed/Closing 
    ''' Any error performing the completion request (including the absence of an active current loop) ...
    ''' It initiates a search for the next following active loop (with Status remaining as it is) and will only successfully complete when it hits the next Loop Start or playing reaches the audio end
    ''' </remarks>
    Public Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean
        Dim failingActiveLoopRef As Integer

        ' The reference is kept before it is cleared, so the raised event still carries the loop
        ' that ended.
        failingActiveLoopRef = _ActiveLoopReference

        ' In Cued status the loop is discarded rather than completed, and LoopDiscardedEvent is
        ' raised instead of LoopCompletedEvent. With no active loop it returns False, else True.
        If _Status = StatusEnum.Cued Then
            If failingActiveLoopRef = 0 Then Return False
            ' The Audio is in Cued status - can't seek the audio as it isn't associated with an active file
            _CurrentEngine.SetActiveLoop(Nothing)
            _ActiveLoopReference = 0
            RaiseEvent LoopDiscardedEvent(Me, New LoopEventArgs(failingActiveLoopRef))
        Else
            ' If the engine refuses, False is returned and ActiveLoopReference is left unchanged.
            If Not _CurrentEngine.CompleteActiveLoop(jumpToLoopEnd) Then Return False
            _ActiveLoopReference = 0
            RaiseEvent LoopCompletedEvent(Me, New LoopEventArgs(failingActiveLoopRef))
        End If
        ' Refreshes times, notifications and status straight away rather than waiting for the next
        ' timer tick.
        UpdateAudioTimes(False)

        Return True

    End Function

    Public Event LevelChangedEvent As LevelChangedEventEventHandler

    Public Property Levels As LevelsStructure
        Get
            Return _Levels
        End Get
        Private Set(value As LevelsStructure)
            If Not _Levels.Equals(value) Then
                _Levels = value
                ' LevelChangedEvent is raised only when the new levels differ from the current
                ' ones, and before PropertyChanged.
                RaiseEvent LevelChangedEvent(Me, New LevelChangedEventArgs(_Levels))
                NotifyPropertyChanged("Levels")
            End If
        End Set
    End Property

#End Region

#Region "Static / Shared properties"
    ''' <summary>
    ''' Shared, so every AudioPlayer instance uses the same SMX version.
    ''' </summary>
    Public Shared ReadOnly Property SMXVersion As SmxVersionEnum
        Get
            Return _SmxVersion
        End Get
    End Property
#End Region

#End Region

#Region "Overridable Public Properties (Pass-through to Engine)"

    Public ReadOnly Property Flags As PlayerBase.EngineFlags
        Get
            If _CurrentEngine IsNot Nothing Then
                Return _CurrentEngine.Flags
            Else
                ' With no engine, no flags are reported.
                Return 0
            End If
        End Get
    End Property

    Public Event EngineTypeChangedEvent As EngineTypeChangedEventEventHandler

    Public Property EngineType As PlayerBase.EngineTypeEnum
        Get
            Return _EngineType
        End Get
        Set(value As PlayerBase.EngineTypeEnum)
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start Set EngineType: " & value, DebugMode.Normal, DebugIndent.Indent)

            ' The engine cannot be swapped unless it is Closed. The message box is modal, and
            ' _EngineType is left unchanged.
            If _CurrentEngine IsNot Nothing AndAlso _CurrentEngine.Status <> PlayerBase.StatusEnum.Closed Then
                MsgBox("You can only change the EngineType Property when SmoothPlayer is not in use!", MsgBoxStyle.Exclamation)
                S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as currently running", DebugMode.Normal, DebugIndent.Outdent)
                Exit Property
            End If

            Dim pb As PlayerBase

            Select Case value
                Case PlayerBase.EngineTypeEnum.Smx
                    ' Check that Smx4Player has been created and initialised and if not initialise it now...
                    pb = Nothing
                    If _SmxVersion = SmxVersionEnum.Smx4 Then
                        pb = _SMX4Player
                    ElseIf _SmxVersion = SmxVersionEnum.Smx5 Then
                        pb = _SMX5Player
                    End If
                    ' The wrapper for the active SMX version is created on first use and kept
                    ' afterwards. An existing wrapper is not recreated; instead the stored device
                    ' index is reapplied through the DeviceIndex setter. That setter pushes it to
                    ' whichever engine is current before the switch below.
                    If pb Is Nothing Then
                        If Not InitSmxPlayer() Then
                            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit as failed to InitSmxPlayer", DebugMode.Normal, DebugIndent.Outdent)
                            Exit Property
                        End If
                    Else
                        Me.DeviceIndex = _DeviceIndex
                    End If
                    If _SmxVersion = SmxVersionEnum.Smx4 Then
                        _CurrentEngine = _SMX4Player
                    ElseIf _SmxVersion = SmxVersionEnum.Smx5 Then
                        _CurrentEngine = _SMX5Player
                    End If
                    S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Engine Type set to PSWASAPI", DebugMode.Normal, DebugIndent.None)

                ' Any other engine type is rejected, leaving _EngineType and _CurrentEngine
                ' unchanged and raising no events.
                Case Else
                    S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Exit due to invalid EngineType :" & value, DebugMode.Normal, DebugIndent.Outdent)
                    Exit Property
            End Select

            ' This is only reached after _CurrentEngine has been assigned, so
            ' EngineTypeChangedEvent handlers see the new engine.
            _EngineType = value

            RaiseEvent EngineTypeChangedEvent()
            NotifyPropertyChanged("EngineType")

            ' The following Property changes arent actually raised by the Engine but cna impact other values bound to these properties in the UI
            ' So well raise a PropertyChanged notification when the CurrentEngine Changes...
            NotifyPropertyChanged("EngineName")
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish Set EngineType", DebugMode.Normal, DebugIndent.Outdent)
        End Set
    End Property
    ''' <summary>Initialises the Smx4Player object</summary>
    ''' <returns>True if succesful, False otherwise</returns>
    ''' <remarks>Once created the Smx4Player object persists for the life of the AudioPlayer object</remarks>
    Private Function InitSmxPlayer() As Boolean
        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Start InitSMX4Player", DebugMode.Normal, DebugIndent.Indent)
        Dim LS As String
        Dim rPb As PlayerBase = Nothing

        Try
            ' Only the wrapper matching the shared SMXVersion is created.
            Select Case AudioPlayer.SMXVersion
                Case SmxVersionEnum.Smx4
                    _SMX4Player = New SMX4PlayerWrapper
                    rPb = _SMX4Player

                Case SmxVersionEnum.Smx5
                    _SMX5Player = New SMX5PlayerWrapper
                    rPb = _SMX5Player

            End Select
            rPb.ReportErrors = ReportErrors
            ' Engine callbacks are routed to this AudioPlayer through IPlayerCallback.
            rPb.CallBack = Me             ' Make SmxPlayer's callback this instance of the AudioPlayer
            rPb.PlayerReference = _PlayerReference
            ' Negative device indexes are raised to 0. For example, -1 becomes 0.
            rPb.DeviceIndex = Math.Max(0, _DeviceIndex)
            rPb.WaveBufferLengthms = _WaveBufferLengthms
            ' CShort throws if the buffer count is outside the Short range. The Catch below then
            ' makes this function return False.
            rPb.NumberWaveBuffers = CShort(_NumberWavebuffers)

        Catch ex As Exception
            LS = ReportError("creating an SMX Player", ex, Not _ReportErrors)
            S.AppendToSsDebugFile("AudPlay", _PlayerReference, LS, DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End Try

        S.AppendToSsDebugFile("AudPlay", _PlayerReference, "Finish InitSMX4Player", DebugMode.Normal, DebugIndent.Outdent)

        Return True

    End Function

    Public ReadOnly Property EngineName As String
        Get
            ' With no engine, an empty name is returned.
            If _CurrentEngine Is Nothing Then Return ""
            Return _CurrentEngine.EngineName
        End Get
    End Property

    Public Property DeviceIndex As Integer
        Get
            ' While an engine exists, its own value is reported rather than the stored
            ' _DeviceIndex.
            If _CurrentEngine IsNot Nothing Then Return _CurrentEngine.DeviceIndex
            Return _DeviceIndex
        End Get
        Set(value As Integer)
            ' Sets AudioPlayer DeviceIndex, which is then applied to current Engine,
            '   but to also set any Engine NOT currently in use (currently just SMX4 but likey also to do the same for SMX5 in the future)
            '   must also set these to ensure the value is passed to them - which is done when InitSmx4Engine is executed

            _DeviceIndex = value

            ' The stored value is kept even with no engine, so InitSmxPlayer can pass it on when
            ' the engine is created later.
            If _CurrentEngine IsNot Nothing Then _CurrentEngine.DeviceIndex = _DeviceIndex

            NotifyPropertyChanged("DeviceIndex")
            NotifyPropertyChanged("DeviceName")
        End Set
    End Property

    Public Property DeviceSubIndex As Short
        Get
            Return _DeviceSubIndex
        End Get
        Set(ByVal value As Short)
            _DeviceSubIndex = value
            If _EngineType = PlayerBase.EngineTypeEnum.Smx Then
                If _SmxVersion = SmxVersionEnum.Smx4 Then
                    If _SMX4Player IsNot Nothing Then
                        _SMX4Player.DeviceSubIndex = value
                    End If
                ElseIf _SmxVersion = SmxVersionEnum.Smx5 Then
                    If _SMX5Player IsNot Nothing Then
                        _SMX5Player.DeviceSubIndex = value
                    End If
                End If
            Else
                If _CurrentEngine IsNot Nothing Then _CurrentEngine.DeviceSubIndex = value
            End If
            NotifyPropertyChanged("DeviceSubIndex")
            NotifyPropertyChanged("DeviceName")
        End Set
    End Property

    Public ReadOnly Property DeviceName As String
        Get
            ' DeviceIndex is narrowed to Short, and values outside the Short range throw here.
            Return PsStreamWas4.GetPlayerDeviceName(Multimedia5.Multimedia5Shared.MediaDeviceTypeEnum.OutputDevice, CShort(DeviceIndex), _DeviceSubIndex)
        End Get
    End Property

#End Region

End Class 'AudioPlayer
End Namespace
