' Adapts an AudioPlayer to the MediaSinglePlayerBase contract for audio-file content.
' InitialisePlayer creates the player and picks its output device and buffer sizes. The
' Do*WorkAsync overrides open, cue, play, pause, seek and close through it, recording each
' successful step as a status in the shared MediaPlayerState. Handlers of the player's events turn
' loop, position, level, volume, error and end-of-audio notifications into state updates and
' base-class triggers. InitialisePlayer must run before any cue or play work; after
' TerminatePlayer clears the player, the query members fall back to default values.
Imports System.Windows

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Analysis
Imports GaldeLio.Multimedia5
Imports GaldeLio.SmoothStream5

Friend Class MediaPlayerAudio
  Inherits MediaSinglePlayerBase

#Region "Constructor"

  Public Sub New(state As MediaPlayerState)
    MyBase.New(state)
  End Sub

#End Region

#Region "Player-specific Properties and Methods"
  ''' <summary>
  ''' Declared WithEvents so the Handles clauses below attach to whichever instance is assigned
  ''' here. Setting it to Nothing in TerminatePlayer detaches them.
  ''' </summary>
  Private WithEvents _SmoothPlayer As AudioPlayer

  Friend ReadOnly Property SmoothPlayer As AudioPlayer
    Get
      Return _SmoothPlayer
    End Get
  End Property

  Public Overrides ReadOnly Property PlayerType As MediaItem.ContentTypesEnum
    Get
      Return MediaItem.ContentTypesEnum.AudioFile
    End Get
  End Property

#End Region

#Region "Player Initialisation Methods"
  ''' <summary>
  ''' Initialises the currently selected player, with data from the settings file
  ''' </summary>
  Public Overrides Sub InitialisePlayer(reference As Integer, settings As PlayerSettings, newDefaultVolume As Single, myriadSmoothStreamSettings As MyriadSmoothStreamSettings)
    ' Returns without creating anything when no SmoothStream settings are given or a player
    ' already exists. A second call before TerminatePlayer is therefore ignored, even if the
    ' settings differ.
    Const THIS_METHOD = "InitialisePlayer"
    EnterMethod2(DebugMode.Normal, "", THIS_METHOD)

    If myriadSmoothStreamSettings Is Nothing Then
      ExitMethod2(DebugMode.Normal, "No smoothStreamSettings", THIS_METHOD)
      Return
    End If

    If _Initialised Then
      ExitMethod2(DebugMode.Normal, "Already Initialised", THIS_METHOD)
      Return
    End If

    Me.Reference = reference
    Me.Settings = settings
    Me.DefaultVolume = newDefaultVolume

    _SmoothPlayer = New AudioPlayer

    With _SmoothPlayer

      .PlayerReference = reference

      .EngineType = PlayerBase.EngineTypeEnum.DirectSound

      .ReportErrors = True

      ' In a remote session with exactly one waveOut device, the DeviceId setting is ignored and
      ' only the sub-index is set. Both operands of And are evaluated, so waveOutGetNumDevs is
      ' called in every case.
      If SystemParameters.IsRemoteSession And MultimediaApi.waveOutGetNumDevs() = 1 Then
        .DeviceSubIndex = 0
      Else
        Select Case settings.DeviceId
          Case 0 To 49
            .EngineType = PlayerBase.EngineTypeEnum.DirectSound
            .DeviceIndex = settings.DeviceId
          Case 101 To 149
          Case 1000 To 9999
            ' Ids 1000 to 9999 pack a device and a sub-device into one number. For example,
            ' DeviceId 1234 gives DeviceIndex (1234 - 1000) \ 100 = 2 and DeviceSubIndex 1234 Mod
            ' 100 = 34.
            Dim seriesDeviceId As Long = (settings.DeviceId - 1000) \ 100
            .EngineType = PlayerBase.EngineTypeEnum.DirectSound
            .DeviceIndex = seriesDeviceId
            .DeviceSubIndex = settings.DeviceId Mod 100

          Case Else ' default
            ' Any id outside the listed ranges, such as 50 to 100, 150 to 999 or a negative value,
            ' selects device 0.
            .DeviceIndex = 0
        End Select
      End If


      Dim totalBufferLength As Integer
      Dim bufferIncrementLength As Integer

      With SmoothStreamSettings.Current

        totalBufferLength = .TotalPlayBufferLengthMS
        bufferIncrementLength = .PlayBufferLengthMS

        ' Zero in the current SmoothStream settings means the value is unset, so 4000 ms total and
        ' 250 ms per buffer are used instead.
        If totalBufferLength = 0 Then totalBufferLength = 4000
        If bufferIncrementLength = 0 Then bufferIncrementLength = 250

      End With

      ' adjust the buffer size up if so requested
      Select Case myriadSmoothStreamSettings.BufferSize
        Case SSBufferSizeEnum.Extended
          ' Extended doubles both lengths, which keeps the buffer count the same. With the
          ' defaults this gives 500 ms buffers and 8000 ms total.
          bufferIncrementLength *= 2
          totalBufferLength *= 2
        Case SSBufferSizeEnum.Large
          ' Large ignores the configured values and uses eight 1000 ms buffers.
          bufferIncrementLength = 1000
          totalBufferLength = bufferIncrementLength * 8
        Case SSBufferSizeEnum.Standard
          ' standard buffer size
      End Select

      .WaveBufferLengthms = bufferIncrementLength
      ' The buffer count is the total divided by the increment. For example, 4000 / 250 = 16,
      ' Extended 8000 / 500 = 16, and Large 8000 / 1000 = 8. The Double result of / is rounded to
      ' the Integer property.
      .NumberWaveBuffers = totalBufferLength / bufferIncrementLength
      .ReportErrors = True

    End With
    ' Applied through the CurrentVolume setter, so the new player receives the volume and a
    ' property-changed notification is raised if its volume differed.
    CurrentVolume = newDefaultVolume

    ' Set only at the end, so an early return above leaves the player able to be initialised
    ' again.
    _Initialised = True

    ExitMethod2(DebugMode.Normal, "", THIS_METHOD)
  End Sub

  ''' <summary>
  ''' Terminates the SmoothPlayer object
  ''' </summary>
  Public Overrides Sub TerminatePlayer()
    Const THIS_METHOD = "TerminatePlayer"
    EnterMethod2(DebugMode.Normal, "", THIS_METHOD)

    Try

      ' Errors from Terminate or Dispose are swallowed. The Finally block still clears the field,
      ' so every method that checks for Nothing takes its no-player path afterwards.
      With _SmoothPlayer
        If Not _SmoothPlayer Is Nothing Then
          .Terminate()
          .Dispose()
        End If
      End With
    Catch ex As Exception
    Finally
      _SmoothPlayer = Nothing
    End Try

    ' Reset so a later InitialisePlayer call builds a fresh AudioPlayer.
    _Initialised = False

    ExitMethod2(DebugMode.Normal, "", THIS_METHOD)
  End Sub

  ''' <summary>
  ''' Does nothing when no player exists; the flag is not stored for a later player.
  ''' </summary>
  Friend Overrides Sub SetReportErrors(value As Boolean)
    If Not _SmoothPlayer Is Nothing Then
      _SmoothPlayer.ReportErrors = value
    End If
  End Sub
#End Region

#Region "Common Player Properties and Methods"

  ''' <summary>
  ''' Without a player, the getter reports DefaultVolume and the setter discards the value.
  ''' PropertyChanged is raised only when the player's volume actually changes.
  ''' </summary>
  Public Overrides Property CurrentVolume As Single
    Get
      If Me._SmoothPlayer Is Nothing Then
        Return DefaultVolume
      Else
        Return Me._SmoothPlayer.PlayVolume
      End If
    End Get
    Set(value As Single)
      If Not Me._SmoothPlayer Is Nothing Then
        If Not Me._SmoothPlayer.PlayVolume.Equals(value) Then
          Me._SmoothPlayer.PlayVolume = value
          NotifyPropertyChanged("CurrentVolume")
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns False without calling the player when either the player or the change is missing;
  ''' otherwise it returns the player's own result. The log text is built first so a missing change
  ''' object is still recorded.
  ''' </summary>
  Public Overrides Function AddVolumeChange(change As VolumeChange) As Boolean
    Const THIS_METHOD = "AddVolumeChange"

    Dim changeInfo As String = $"playerReference:{Me.Reference}"
    If change Is Nothing Then
      changeInfo &= ", no change object"
    Else
      changeInfo &= $", change:'{change.ToString()}'"

    End If
    EnterMethod2(DebugMode.Maximum, changeInfo, THIS_METHOD)

    If Me._SmoothPlayer Is Nothing Or change Is Nothing Then
      ExitMethod2(DebugMode.Maximum, "No SmoothPlayer/change object", THIS_METHOD)
      Return False
    Else
      Dim result = Me._SmoothPlayer.AddVolumeChange(change)

      ExitMethod2(DebugMode.Maximum, "Result: " & result.ToString, THIS_METHOD)
      Return result
    End If
  End Function

  ''' <summary>
  ''' Returns False when no player exists. Otherwise the enum value is passed straight to the
  ''' player's RemoveVolumeChange and its result is returned.
  ''' </summary>
  Public Overrides Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
    Const THIS_METHOD = "RemoveVolumeChange"

    EnterMethod2(DebugMode.Maximum, $"playerReference:{Reference}, changeReference:'{changeReference}' ({CInt(changeReference)})", THIS_METHOD)

    If Me._SmoothPlayer Is Nothing Then
      ExitMethod2(DebugMode.Maximum, "No SmoothPlayer", THIS_METHOD)
      Return False
    Else
      ' need to convert what we send as the VolumeChangeReason to the Smoothstream required reference value
      Dim result = Me._SmoothPlayer.RemoveVolumeChange(changeReference)
      ExitMethod2(DebugMode.Maximum, "Result: " & result.ToString, THIS_METHOD)
      Return result
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing rather than an empty list when no player exists, so callers must check before
  ''' iterating.
  ''' </summary>
  Public Overrides Function GetVolumeChangeReferences() As List(Of Integer)
    If Me._SmoothPlayer Is Nothing Then
      Return Nothing
    Else
      Return Me._SmoothPlayer.GetVolumeChangeReferences
    End If
  End Function

  ''' <summary>
  ''' Same contract as GetVolumeChangeReferences: Nothing without a player, otherwise the player's
  ''' own VolumeChanges list.
  ''' </summary>
  Public Overrides Function GetVolumeChanges() As List(Of VolumeChange)
    If _SmoothPlayer Is Nothing Then
      Return Nothing
    Else
      Return _SmoothPlayer.VolumeChanges
    End If
  End Function

  ''' <summary>
  ''' The notification is logged only after both the player and the notification are known to exist,
  ''' because the log calls position.ToString.
  ''' </summary>
  Public Overrides Function AddPositionNotification(position As AudioPlayer.PositionNotification) As Boolean
    Const THIS_METHOD = "AddPositionNotification"

    EnterMethod2(DebugMode.Maximum, "", THIS_METHOD)

    If Me._SmoothPlayer Is Nothing Or position Is Nothing Then
      ExitMethod2(DebugMode.Maximum, "No SmoothPlayer/position object", THIS_METHOD)
      Return False
    Else

      Append($"positionNotification: '{position.ToString}'", DebugMode.Maximum, DebugIndent.None)

      Dim result = Me._SmoothPlayer.AddPositionNotification(position)

      ExitMethod2(DebugMode.Maximum, "Result: " & result.ToString, THIS_METHOD)
      Return result
    End If
  End Function

  ''' <summary>
  ''' Both Long arguments are narrowed with CInt, so values outside the Integer range raise an
  ''' OverflowException instead of returning False.
  ''' </summary>
  Public Overrides Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean
    Const THIS_METHOD = "RemovePositionNotification"

    EnterMethod2(DebugMode.Maximum, "", THIS_METHOD)

    If Me._SmoothPlayer Is Nothing Then
      ExitMethod2(DebugMode.Maximum, "No SmoothPlayer", THIS_METHOD)
      Return False
    Else
      Append($"notifyReference: '{notifyReference}'", DebugMode.Maximum, DebugIndent.None)
      Dim result = Me._SmoothPlayer.RemovePositionNotification(CInt(notifyReference), CInt(userData))
      ExitMethod2(DebugMode.Maximum, "Result: " & result.ToString, THIS_METHOD)
      Return result
    End If
  End Function

  ''' <summary>
  ''' Copies the player's levels into the base CurrentLevels on every level event.
  ''' </summary>
  Private Sub _SmoothPlayer_LevelChangedEvent(sender As AudioPlayer, e As LevelChangedEventArgs) Handles _SmoothPlayer.LevelChangedEvent
    CurrentLevels = e.Levels
  End Sub

  Private Sub _SmoothPlayer_CurrentVolumeChangedEvent(sender As AudioPlayer, e As AudioPlayer.VolumeChangedEventArgs) Handles _SmoothPlayer.CurrentVolumeChangedEvent
    CurrentVolumeHasChangedNotification(e.NewVolume)
  End Sub

  ''' <summary>
  ''' Position updates are dropped while a close is in progress, so the stored positions keep their
  ''' last values during shutdown.
  ''' </summary>
  Private Sub _SmoothPlayer_PositionChangedEvent(sender As AudioPlayer, e As AudioPlayer.PositionChangedEventArgs) Handles _SmoothPlayer.PositionChangedEvent
    With e
      If Not _State.ClosingInProgress Then
        _State.SetPlayedPositions(.PlayedTime, .RemainingTime, .Percent)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Forwards the player's marker hits unchanged. The references registered in
  ''' DoCueNewItemWorkAsync come back through here.
  ''' </summary>
  Private Sub _SmoothPlayer_PositionNotifyEvent(sender As AudioPlayer, e As AudioPlayer.PositionNotifyEventArgs) Handles _SmoothPlayer.PositionNotifyEvent
    TriggerPositionNotification(e)
  End Sub

  ''' <summary>
  ''' Both loop queries return 0 when no player exists; ActiveLoopReference 0 is also the value
  ''' DoCueNewItemWorkAsync treats as no active loop.
  ''' </summary>
  Public Overrides Function GetActiveLoopReference() As Integer
    If Me._SmoothPlayer Is Nothing Then
      Return 0
    Else
      Return Me._SmoothPlayer.ActiveLoopReference
    End If
  End Function

  Public Overrides Function GetActiveLoopDoneCount() As Integer
    If Me._SmoothPlayer Is Nothing Then
      Return 0
    Else
      Return Me._SmoothPlayer.ActiveLoopDoneCount
    End If
  End Function

  ''' <summary>
  ''' Each loop handler raises an action event only when the state holds a media item. Activated and
  ''' restarted events carry the player's current loop pass count in NewValue2; completed and
  ''' discarded events do not.
  ''' </summary>
  Private Sub _SmoothPlayer_LoopActivatedEvent(sender As AudioPlayer, e As AudioPlayer.LoopEventArgs) Handles _SmoothPlayer.LoopActivatedEvent
    If _State IsNot Nothing AndAlso _State.MediaItem IsNot Nothing Then
      Dim args = New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.LoopActivated,
                                            e.LoopReference,
                                            _State.MediaItem,
                                            MediaPlayerState.PlayModeEnum.PlayAll,
                                            MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) With {.NewValue2 = _SmoothPlayer.ActiveLoopDoneCount}
      TriggerActionEvent(args)
    End If
  End Sub

  Private Sub _SmoothPlayer_LoopRestartEvent(sender As AudioPlayer, e As AudioPlayer.LoopEventArgs) Handles _SmoothPlayer.LoopRestartEvent
    If _State IsNot Nothing AndAlso _State.MediaItem IsNot Nothing Then
      Dim args = New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.LoopRestarted, e.LoopReference, _State.MediaItem, MediaPlayerState.PlayModeEnum.PlayAll,
                                          MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) With {.NewValue2 = _SmoothPlayer.ActiveLoopDoneCount}
      TriggerActionEvent(args)
    End If
  End Sub

  Private Sub _SmoothPlayer_LoopCompletedEvent(sender As AudioPlayer, e As AudioPlayer.LoopEventArgs) Handles _SmoothPlayer.LoopCompletedEvent
    If _State IsNot Nothing AndAlso _State.MediaItem IsNot Nothing Then
      Dim args = New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.LoopCompleted,
                                          e.LoopReference,
                                          _State.MediaItem,
                                          MediaPlayerState.PlayModeEnum.PlayAll,
                                          MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
      TriggerActionEvent(args)
    End If
  End Sub

  Private Sub _SmoothPlayer_LoopDiscardedEvent(sender As AudioPlayer, e As AudioPlayer.LoopEventArgs) Handles _SmoothPlayer.LoopDiscardedEvent
    If _State IsNot Nothing AndAlso _State.MediaItem IsNot Nothing Then
      Dim args = New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.LoopDiscarded,
                                          e.LoopReference,
                                          _State.MediaItem,
                                          MediaPlayerState.PlayModeEnum.PlayAll,
                                          MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
      TriggerActionEvent(args)
    End If
  End Sub

  ''' <summary>
  ''' Passes the player's error arguments to the base error trigger without filtering.
  ''' DoCueNewItemWorkAsync suppresses these by clearing ReportErrors while a file opens.
  ''' </summary>
  Private Sub _SmoothPlayer_PlayerError(sender As Object, e As AudioPlayer.PlayerErrorEventArgs) Handles _SmoothPlayer.PlayerError
    TriggerPlayerError(e)
  End Sub

#End Region

#Region "Audio Mode Specific Event Handlers"
  Private Async Sub _SmoothPlayer_AudioEndReachedEvent(sender As AudioPlayer, e As EventArgs) Handles _SmoothPlayer.AudioEndReachedEvent
    ' When the engine is DirectSound and auto-close is off, the audio is not ended; the same item
    ' is closed and cued again.
    If _SmoothPlayer.EngineType = PlayerBase.EngineTypeEnum.DirectSound AndAlso Not AutoCloseAtEnd Then

      ' The volume, play rate and pitch flag are read before CloseAudioAsync runs, then passed
      ' into the CueNewItemParams used for the re-cue.
      Dim soundReference = sender.PlayVolume
      Dim mediaItemPlaying = _State.MediaItem

      Dim level = _State.PlayRate

      Dim pitch = _State.PreservePitch

      Await sender.CloseAudioAsync

      Await DoCueNewItemWorkAsync(mediaItemPlaying, New CueNewItemParams(soundReference, level, pitch), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)

    Else

      ' On every other path the base end-of-media handling runs.
      Await OnEndReachedAsync()

    End If

  End Sub

  Private Async Sub _SmoothPlayer_StatusChangeEvent(sender As AudioPlayer, newStatus As AudioPlayer.StatusEnum) Handles _SmoothPlayer.StatusChangeEvent
    Select Case newStatus
      Case AudioPlayer.StatusEnum.Closed
        ' A Closed status that does not come from a requested close, while content is loaded,
        ' means the player stopped on its own. The base class is told so the state can follow.
        If Not _State.ClosingInProgress AndAlso _State.HasContent Then
          ' The media player had closed itself on an EoM condition.
          ' We need to synchronise the player and MIL to its final state
          ' regardless if we are the Active player.
          Await MediaHasSelfClosedAsync()
        End If
    End Select

  End Sub
#End Region

#Region "Player Control Methods"

  Private Async Sub _SmoothPlayer_VolumeChangeNotifyEvent(sender As AudioPlayer, e As AudioPlayer.VolumeNotifyEventArgs) Handles _SmoothPlayer.VolumeChangeNotifyEvent
    With e

      Dim changeItem As VolumeChange
      ' Null arguments or a missing change item end the handler before anything is forwarded.
      If e Is Nothing Then Return
      If e.ChangeItem Is Nothing Then Return

      changeItem = e.ChangeItem

      Select Case changeItem.Reference
        ' A notified volume change with reference 6 closes the player when its End notification
        ' arrives. Begin and Middle notifications, and all other references, fall through to the
        ' forward below.
        Case 6
          If changeItem.Notified Then
            Select Case e.NotifyType
              Case AudioPlayer.VolumeNotifyEventArgs.NotificationTypeEnum.End
                Await CloseAsync(True, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
              Case AudioPlayer.VolumeNotifyEventArgs.NotificationTypeEnum.Middle
              Case AudioPlayer.VolumeNotifyEventArgs.NotificationTypeEnum.Begin
            End Select
          End If
        Case Else
      End Select

      changeItem = Nothing
      ' We need to handle what we do with object here as it is unique to this player.
      TriggerVolumeChangedNotification(e)
    End With

  End Sub

  ''' <summary>
  ''' Does nothing without a player. Exceptions from CloseAudioAsync are swallowed so the base close
  ''' sequence carries on.
  ''' </summary>
  Protected Overrides Async Function DoCloseWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task
    With Me._SmoothPlayer
      If Not Me._SmoothPlayer Is Nothing Then
        Try
          Await .CloseAudioAsync
        Catch ex As Exception
        End Try
      End If
    End With

  End Function

  ''' <summary>
  ''' Requires an initialised player, since there is no Nothing check here. The status moves to Cued
  ''' only when the player reports a successful cue.
  ''' </summary>
  Protected Overrides Async Function DoReCueWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    If Await _SmoothPlayer.CueAudioAsync() Then
      _State.Status = MediaPlayerState.StatusEnum.Cued
      Return True
    Else
      Return False
    End If
  End Function

  Protected Overrides Async Function DoCueNewItemWorkAsync(newMediaItem As MediaItem,
                                                           cueNewItemParams As CueNewItemParams,
                                                           actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)

    ' Returns False for a missing item. Missing parameters are replaced with a new default
    ' CueNewItemParams.
    If newMediaItem Is Nothing Then Return False

    If cueNewItemParams Is Nothing Then
      cueNewItemParams = New CueNewItemParams
    End If

    Dim SmoothPlayer = _SmoothPlayer

    With SmoothPlayer

      Dim newFile As String = newMediaItem.MediaLocation
      ' A local copy is preferred when the item reports its local content exists and the local
      ' path is non-empty.
      If newMediaItem.LocalContentExists = MediaItem.ContentExistsEnum.Yes AndAlso newMediaItem.LocalMediaLocation > "" Then
        newFile = newMediaItem.LocalMediaLocation
      End If
      Dim state As Boolean = False
      ' If the player already holds this file, the open is skipped and the code goes straight to
      ' the Open status and cue below. The markers and state from the earlier open are kept.
      If String.Equals(.AudioFileName, newFile) Then
        state = True
      Else

        Dim musicStart As TimeSpan = newMediaItem.MediaLength.Start
        Dim musicEnd As TimeSpan = newMediaItem.MediaLength.End


        ' In PlaySegment mode the stored segment replaces the item's own start and end times.
        If _State.PlayMode = MediaPlayerState.PlayModeEnum.PlaySegment Then
          musicStart = _State.MediaSegmentToPlay.Start
          musicEnd = _State.MediaSegmentToPlay.End
        End If

        ' Only loops enabled for playback are handed to the player, each with its start, end and
        ' maximum pass count.
        Dim LoopItems = (From l In newMediaItem.Loops Where l.IsEnabledInPlayback Select New LoopItem With {.StartTime = l.Start, .EndTime = l.End, .MaxLoops = l.MaxLoops}).ToList

        ' Create our open options...
        Dim OpenParams = New AudioPlayer.OpenAudioParams(newFile) With {.StartTime = musicStart, .EndTime = musicEnd, .LoopItems = LoopItems, .StartingVolume = cueNewItemParams.StartVolume, .PlayRate = cueNewItemParams.PlayRate, .PreservePitch = cueNewItemParams.PreservePitch}

        ' A file that fails CheckFileExists leaves state False, so the method returns False
        ' without reporting an error.
        If CheckFileExists(newFile) Then
          Dim openResult As AudioPlayer.OpenAudioResult = Nothing
          Dim openFailMessage As String = ""
          Dim reportErrors As Boolean = .ReportErrors
          ' The player's own error reporting is switched off while opening. The Finally block
          ' restores the previous setting even if OpenAudioAsync throws, and an exception's
          ' message is kept for the report below.
          .ReportErrors = False
          Try
            openResult = Await SmoothPlayer.OpenAudioAsync(OpenParams)
          Catch ex As Exception
            openFailMessage = ex.Message
          Finally
            .ReportErrors = reportErrors
          End Try

          If openResult.Result = AudioPlayer.OpenAudioResultEnum.Success Then

            ' Add the external sync events
            With newMediaItem.MediaLength
              ' Markers are registered only for non-zero media ids, with the id carried in
              ' UserData. The fixed references separate the points: 1 and 2 for media start and
              ' end, 11, 5 and 12 for intro start, middle and end, 21 and 22 for hook start and
              ' end, and 41 for extro start.
              If Not .StartMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(1, .Start) With {.UserData = newMediaItem.MediaLength.StartMediaId})
              If Not .EndMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(2, .End) With {.UserData = newMediaItem.MediaLength.EndMediaId})
            End With

            'Non-Contiguous Positions
            'Intro
            With newMediaItem.Intro
              ' Add the external sync events
              If Not .StartMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(11, .Start) With {.UserData = newMediaItem.Intro.StartMediaId})
              If Not .MiddleMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(5, .Middle) With {.UserData = newMediaItem.Intro.MiddleMediaId})
              If Not .EndMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(12, .End) With {.UserData = newMediaItem.Intro.EndMediaId})
            End With
            'Hook
            With newMediaItem.Hook
              ' Add the external sync events
              If Not .StartMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(21, .Start) With {.UserData = newMediaItem.Hook.StartMediaId})
              If Not .EndMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(22, .End) With {.UserData = newMediaItem.Hook.EndMediaId})
            End With
            'Extro
            With newMediaItem.Extro
              ' Add the external sync events
              If Not .StartMediaId = 0 Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(41, .Start) With {.UserData = newMediaItem.Extro.StartMediaId})
            End With

            ' if required set up now playing action markers too
            If Not newMediaItem.NowPlayingItems Is Nothing Then
              ' Now-playing items get references 10001 + i at their start and 20001 + i at their
              ' end. For example, the third item (i = 2) uses 10003 and 20003. Items whose start
              ' falls outside the player's audio start and end get no markers.
              For i As Integer = 0 To newMediaItem.NowPlayingItems.Count - 1
                Dim nowPlayingItem = newMediaItem.NowPlayingItems(i)

                If IsInRange(nowPlayingItem.Start, _SmoothPlayer.AudioStart, _SmoothPlayer.AudioEnd) Then
                  _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(10001 + i, nowPlayingItem.Start))
                  ' An end marker is added only when the item has a length, is not the last item,
                  ' and ends more than 2 seconds before the next item starts. For example, an end
                  ' at 1:00 with the next start at 1:03 gives a threshold of 1:01, so the marker
                  ' is added. If the next item starts at 1:01.5, the threshold is 0:59.5 and no
                  ' end marker is added.
                  If nowPlayingItem.Length > TimeSpan.Zero AndAlso i < newMediaItem.NowPlayingItems.Count - 1 Then
                    If nowPlayingItem.End < newMediaItem.NowPlayingItems(i + 1).Start.Add(TimeSpan.FromSeconds(-2)) Then _SmoothPlayer.AddPositionNotification(New AudioPlayer.PositionNotification(20001 + i, nowPlayingItem.End))
                  End If
                End If
              Next
            End If

            ' The state is updated only after a successful open, so a failed open leaves the
            ' previous item, rate, pitch and positions in place.
            _State.MediaItem = newMediaItem

            _State.PlayRate = cueNewItemParams.PlayRate
            _State.PreservePitch = cueNewItemParams.PreservePitch

            _State.SetPlayedPositions(SmoothPlayer.SecondsPlayed, SmoothPlayer.SecondsRemain, SmoothPlayer.PercentPlayed)

            state = True
          ElseIf openResult.Result <> AudioPlayer.OpenAudioResultEnum.UserStop Then
            If .ReportErrors Then
              ' Here ReportErrors is the restored setting. When it is on, the report runs on a
              ' thread-pool task without being awaited; when it is off, ReportError is called
              ' inline with a different final argument.
              Task.Run(Sub() ReportError($"opening the media item into a player '{newFile}'", If(openResult.FailMessage, openFailMessage), False))
            Else
              ReportError($"opening the media item into a player '{newFile}'", If(openResult.FailMessage, openFailMessage), True)
            End If
          End If
        End If
      End If

      If state Then
        _State.Status = MediaPlayerState.StatusEnum.Open

        Dim args = New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.Open, newMediaItem, MediaPlayerState.PlayModeEnum.PlayAll, actionSource)
        If _State.HasPlayRate Then
          args.NewValue = _State.PlayRate
          ' CInt of a Boolean in Visual Basic gives -1 for True and 0 for False, so NewValue2
          ' carries -1 when pitch is preserved.
          args.NewValue2 = CInt(_State.PreservePitch)
        End If

        ' The Open action event is raised before cueing, so listeners see Open even when the cue
        ' then fails and the method returns False.
        TriggerActionEvent(args)

        If Await .CueAudioAsync() Then
          ' Need to check for active loops??
          If .ActiveLoopReference > 0 Then
            Dim loopEventArgs = New MediaPlayerState.PlayerEventArgs(MediaPlayerState.PlayerEventArgs.ActionEnum.LoopActivated, .ActiveLoopReference, _State.MediaItem, MediaPlayerState.PlayModeEnum.PlayAll, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
            loopEventArgs.NewValue2 = .ActiveLoopDoneCount
            TriggerActionEvent(loopEventArgs)
          End If
          _State.Status = MediaPlayerState.StatusEnum.Cued
          Return True
        Else
          Return False
        End If
      Else
        Return False
      End If
    End With
  End Function

  ''' <summary>
  ''' Pause and play both require an initialised player, and each changes the status only when the
  ''' player reports success.
  ''' </summary>
  Protected Overrides Async Function DoPauseWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    If Await _SmoothPlayer.PauseAudioAsync() Then
      _State.Status = MediaPlayerState.StatusEnum.Paused
      Return True
    Else
      Return False
    End If
  End Function

  Protected Overrides Async Function DoPlayWorkAsync(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)

    If Await _SmoothPlayer.PlayAudioAsync() Then
      _State.Status = MediaPlayerState.StatusEnum.Playing
      Return True
    Else
      Return False
    End If
  End Function

  ' See base class comments
  Protected Overrides Async Function DoSeekWorkAsync(seekPosition As TimeSpan, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
    ' Seeking returns the player's result and leaves the state status unchanged.
    Return Await _SmoothPlayer.SeekTimeAsync(seekPosition)
  End Function

  Public Overrides Async Function CompleteActiveLoopAsync(jumpToLoopEnd As Boolean) As Task(Of Boolean)

    If _SmoothPlayer Is Nothing Then
      Return False
    Else
      With _SmoothPlayer
        ' Whether a loop is playing is read before CompleteActiveLoop runs. Only in that case is
        ' playback restarted through DoPlayWorkAsync; the result of that restart is not checked.
        Dim activeLoop As Boolean = .Status = AudioPlayer.StatusEnum.PlayingLoop
        Dim state = .CompleteActiveLoop(jumpToLoopEnd)
        If activeLoop Then
          Await DoPlayWorkAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System)
        End If
        ' Returns CompleteActiveLoop's result, whatever the outcome of the play call.
        Return state
      End With
    End If
  End Function

#End Region

End Class
