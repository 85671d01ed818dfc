' Plays one audio file at a time through a Digigram card's output pipe, adapting the card's TOOL
' calls to the PlayerBase contract. InitialiseSmoothStream takes a pipe from the shared pool and
' reads whether it can change speed and stretch. OpenMedia then checks a WAV, MP2 or MP3 file,
' opens it as a stream on that pipe and derives its length and sample rate. StartPlayback,
' PausePlayback and SeekMedia drive that stream, and CloseMedia and TerminateSmoothStream release
' stream and pipe in that order. A zero pipe or stream handle means "not acquired", speed and
' stretch requested while not playing wait as pending values, and each TOOL call reports failure
' by returning zero.
Option Explicit On
Option Strict On

Imports GaldeLio.SmoothStream5.SmoothStream5FN
Imports GaldeLio.Smx5.General5

Namespace SmoothStream5



Partial Friend Class DigigramPlayer
  Inherits PlayerBase
  Implements IDisposable


#Region "Member Variables"

  ''' <summary>
  ''' Handle of the pool pipe in use; zero means no pipe is held, and most members return early on
  ''' zero.
  ''' </summary>
  Private mlPipeHandle As Integer
  Private miStreamID As Short
  ''' <summary>
  ''' Stretch factor requested while not playing; zero means none pending. StartPlayback applies and
  ''' clears it, and the TimeStretch getter reports it while it is set.
  ''' </summary>
  Private msTimeStretchPending As Single
  ''' <summary>
  ''' Set by InitPipe from the pipe's capabilities; while False the TimeStretch setter ignores
  ''' requests and the getter reports 1.
  ''' </summary>
  Private bSupportsTimeStretch As Boolean
  ''' <summary>
  ''' Speed requested while not playing; zero means none pending. It is cleared by StartPlayback or
  ''' by setting a speed while playing.
  ''' </summary>
  Private msPipeSpeedPending As Single
  Private bSupportsPipeSpeed As Boolean
  ''' <summary>
  ''' One-bit stream handle built in OpenMedia from miStreamID; zero means no file is open.
  ''' </summary>
  Private mlStreamHandle As Integer
  ''' <summary>
  ''' Path of the open file, kept so SeekMedia can reopen it at a new position; empty when nothing
  ''' is open.
  ''' </summary>
  Private mstrFilename As String
  Private m_lPlayerReference As Integer
  ''' <summary>
  ''' One-based device index chosen through DeviceIndex; each index maps to a pair of card outputs.
  ''' </summary>
  Private m_lOutputIndex As Integer
  Private _Channels As Multimedia5.AudioFormat.ChannelsEnum
  ''' <summary>
  ''' Lifecycle state: InitialiseSmoothStream moves it through Initialising to Running,
  ''' TerminateSmoothStream through Closing to Closed, and both use it to skip repeated calls.
  ''' </summary>
  Private _Status As StatusEnum
  ''' <summary>
  ''' True only after PausePlayback; it makes StartPlayback resume the stream instead of starting
  ''' it.
  ''' </summary>
  Private _IsPaused As Boolean
  ''' <summary>
  ''' Length of the open file in seconds, read in OpenMedia and zeroed by CloseMedia.
  ''' </summary>
  Private msFileAudioLengthSecs As Single
  ''' <summary>
  ''' Length of the open file read in time unit 1, the unit SamplesPlayed and the end-of-file check
  ''' also use.
  ''' </summary>
  Private mlFileNumberSamples As Integer
  ''' <summary>
  ''' Last volume asked for, kept even when no stream is open so that it can be reasserted once one
  ''' is.
  ''' </summary>
  Private m_sLastVolumeSet As Single
  Private m_bReportErrors As Boolean
  ''' <summary>
  ''' Sample rate chosen in OpenMedia from the length ratio; it keeps its previous value when the
  ''' ratio matches no listed rate.
  ''' </summary>
  Private _CurrentMediaItemSampleRate As Integer

#End Region

  ''' <summary>
  ''' Called to get the current Audio Peak Level
  ''' </summary>
  ''' <returns>Current Audio Peak Level</returns>
  Friend Shadows Function GetCurrentLevels() As Multimedia5.LevelsStructure
    Dim Volume As Single
    Dim iVolume As Multimedia5.LevelsStructure
    Dim sngVolumeRight As Single
    Dim Min As Single
    Dim Max As Single
    Dim lPeakLeft As Integer
    Dim lPeakright As Integer

    ' Without both handles there is nothing to meter; Nothing for this structure gives zero for
    ' both channel levels.
    If mlPipeHandle = 0 Or mlStreamHandle = 0 Then Return Nothing

    ' The call fills the left and right levels in dB; its return value is not checked.
    Call DigigramHiCommon.TOOLStreamGetVuMeter(mlPipeHandle, 0, mlStreamHandle, Volume, sngVolumeRight, Min, Max, lPeakLeft, lPeakright)

    ' Convert the dB to a percentage Level
    Volume = (Volume - -110) / Math.Abs(CShort(-110)) * 100
    ' Same mapping for the right channel, turning -110..0 dB into 0..100: -110 gives 0, -55 gives
    ' (-55 + 110) / 110 * 100 = 50, and 0 dB gives 100.
    sngVolumeRight = (sngVolumeRight - -110) / Math.Abs(CShort(-110)) * 100
    ' CShort rounds each percentage to a whole number, so 49.6 becomes 50.
    iVolume.LeftLevel = CShort(Volume)
    iVolume.RightLevel = CShort(sngVolumeRight)
    Return iVolume

  End Function


#Region "Callback from DigiHigh when they want to raise the stream callback"

  ''' <summary>
  ''' Handles the card's end-of-file notification and confirms it before forwarding it. If the
  ''' position cannot be read the event is raised anyway; otherwise it is raised only when the
  ''' position in time unit 1 has reached the recorded file length or the sample part is zero.
  ''' </summary>
  Private Sub ISmoothPlayFrmCallback_EndOfFile()
    Dim lSecs As Integer
    Dim lSample As Integer

    If mlPipeHandle = 0 Then Exit Sub

    ' Time unit 1 matches the unit in which OpenMedia recorded mlFileNumberSamples, so the
    ' comparison below uses like units.
    Call DigigramHiCommon.TOOLSetTimeUnit(1)
    If DigigramHiCommon.TOOLStreamGetPosition(mlPipeHandle, 0, mlStreamHandle, lSecs, lSample) = 0 Then
      If Not CallBack Is Nothing Then
        CallBack.EndOfFileReached(Me, New IPlayerCallback.EndOfFileReachedEventArgs() With {.FromPositionUpdate = False})
      End If
      Exit Sub
    End If

    ' For example, with a recorded length of 441000 a position of 441000 raises the event, while
    ' 200000 with a non-zero sample part does not.
    If lSecs >= mlFileNumberSamples Or lSample = 0 Then
      If Not CallBack Is Nothing Then
        CallBack.EndOfFileReached(Me, New IPlayerCallback.EndOfFileReachedEventArgs() With {.FromPositionUpdate = False})
      End If
    End If

  End Sub

#End Region


  ''' <summary>
  ''' Takes a pipe from the shared pool for this player's device and records what that pipe can do.
  ''' The pool index is the first output of the device's pair, (index - 1) * 2 + 1, so device 1 uses
  ''' 1 and device 2 uses 3. A zero handle gives False and leaves both capability flags unchanged.
  ''' </summary>
  Friend Function InitPipe() As Boolean

    ' Request a Pipe Handle from the pool
    mlPipeHandle = SmoothStream5FN.RequestDHPipeHandle(CShort((m_lOutputIndex - 1) * 2 + 1), miStreamID)
    If Not mlPipeHandle = 0 Then
      ' Get info on the Pipe
      With SmoothStream5FN.GetPipeInfoStructByPipeHandle(mlPipeHandle)
        bSupportsTimeStretch = .SupportsTimeStretch
        bSupportsPipeSpeed = .SupportsFrequencyChange
      End With

    End If

    Return Not mlPipeHandle = 0

  End Function

  ''' <summary>
  ''' Returns the pipe to the pool with the same output index and stream ID InitPipe used, then
  ''' clears the handle so the zero checks elsewhere see no pipe; it always reports success.
  ''' </summary>
  Friend Function TerminatePipe() As Boolean

    Call SmoothStream5FN.ReleaseDHPipeHandle(CShort((m_lOutputIndex - 1) * 2 + 1), miStreamID)
    mlPipeHandle = 0

    Return True

  End Function

  ''' <summary>
  ''' Loads the default settings profile and checks for PsAudio before setting defaults. No pipe is
  ''' held yet, so both capability flags are still False and the PlaySpeed and TimeStretch
  ''' assignments below exit without storing a pending value.
  ''' </summary>
  Friend Sub New()

    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Start Class_Initialise", DebugMode.Normal, DebugIndent.Indent)

    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Read Settings", DebugMode.Normal, DebugIndent.None)

    SmoothStreamSettings.Current.LoadDefaultProfile()

    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Check PSAudio", DebugMode.Normal, DebugIndent.None)
    SmoothStream5FN.TestForPsAudio()

    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Create fSmPlay", DebugMode.Normal, DebugIndent.None)
    PlaySpeed = 1
    TimeStretch = 1
    ReportErrors = True


    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Set DeviceIndex", DebugMode.Normal, DebugIndent.None)
    ' Goes through the DeviceIndex setter, which checks the card's output count; if the card
    ' reports failure or too few outputs the index stays zero.
    DeviceIndex = 1

    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Finish Class_Initialise", DebugMode.Normal, DebugIndent.Outdent)

  End Sub

  ''' <summary>
  ''' The Engine name
  ''' </summary>
  Overrides ReadOnly Property EngineName As String
    Get
      EngineName = "Digigram (High)"
    End Get
  End Property

  ''' <summary>
  ''' The Engine type
  ''' </summary>
  Overrides ReadOnly Property EngineType As EngineTypeEnum
    Get
      EngineType = EngineTypeEnum.DigigramHigh
    End Get
  End Property

  Overrides ReadOnly Property Flags As EngineFlags
    Get
      ' Advertises speed and stretch at engine level; per-pipe support is still checked through
      ' the flags InitPipe sets.
      Return EngineFlags.SupportsSpeedChange Or EngineFlags.SupportsTimeStretch
    End Get
  End Property

  ''' <summary>
  ''' Buffering does not apply to this engine: the getter returns 0 and assignments are ignored.
  ''' </summary>
  Overrides Property NumberWaveBuffers As Short
    Get
      NumberWaveBuffers = 0
    End Get
    Set(value As Short)
      ' DIGOUT doesn't support buffering
    End Set
  End Property


  ''' <summary>
  ''' The speed to play at
  ''' </summary>
  Property PlaySpeed As Single
    Get

      Dim PipeSpeed As Single

      ' Reports 1 when speed changes are unsupported or no pipe is held; a pending value wins over
      ' the pipe's own speed, so callers see what StartPlayback will apply.
      If Me.bSupportsPipeSpeed = False Then
        PlaySpeed = 1
      ElseIf Me.msPipeSpeedPending <> 0 Then
        ' havent yet started playback
        PlaySpeed = Me.msPipeSpeedPending
      ElseIf Me.mlPipeHandle = 0 Then
        ' no pipe handle
        PlaySpeed = 1
      Else
        ' retrieve speed factor from the output pipe
        If DigigramHiCommon.TOOLPipeGetSpeed(Me.mlPipeHandle, PipeSpeed) <> 0 Then
          ' A non-zero return means the query succeeded; on failure the speed is taken as normal.
          PlaySpeed = PipeSpeed
        Else
          ' assume Speed value is 1
          PlaySpeed = 1
        End If
      End If
    End Get
    Set(ByVal NewVal As Single)
      Dim lRes As Integer

      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Start Set PlaySpeed: " & NewVal, DebugMode.Normal, DebugIndent.Indent)
      ' Validate and set the new Value
      If Me.bSupportsPipeSpeed = False Then AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit Set PlaySpeed: Not Supported", DebugMode.Normal, DebugIndent.Outdent) : Exit Property

      ' While playing the speed goes straight to the pipe and any pending value is dropped;
      ' otherwise it is stored for StartPlayback. Unlike TimeStretch, the pipe's current value is
      ' not read first.
      If Me.IsPlaying() Then
        Me.msPipeSpeedPending = 0
        ' change previous Speed by New Speed
        lRes = DigigramHiCommon.TOOLPipeSetSpeed(Me.mlPipeHandle, NewVal)
        ' A failed write goes to the callback, optionally to a dialog with the card's last error,
        ' and to the debug log.
        If lRes = 0 Then
          If (Not (Me.CallBack Is Nothing)) Then
            CallBack.PlayerError(-1, "Couldn't change Digigram Pipe Speed (Speed)")
          End If
          If (m_bReportErrors = True) Then
            Dim Err As Short
            Err = DigigramHiCommon.TOOLGetLastError(0, 0)
            Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't change Digigram Pipe Speed (Speed)", -1, 0)
          End If
          Call SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLPipeSetSpeed failed", DebugMode.Normal, DebugIndent.None)
        End If
      Else
        Me.msPipeSpeedPending = NewVal
      End If
      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish Set PlaySpeed: " & NewVal, DebugMode.Normal, DebugIndent.Outdent)
    End Set
  End Property

  ''' <summary>
  ''' Records the requested volume first so OpenMedia and InitialiseSmoothStream can reassert it,
  ''' then goes no further unless both handles exist. The 0..100 value maps logarithmically to
  ''' -110..0 dB: 100 gives 0 dB, 10 gives 110 * 0.5 - 110 = -55 dB, 1 gives -110 dB, and anything
  ''' below 1 is clamped to -110 dB.
  ''' </summary>
  Protected Overrides Sub DoSetPlayVolumeWork(ByVal newVolume As Single)
    Dim DigigramLevel As Single
    Dim PlayLevel As Single
    Dim lRes As Integer

    m_sLastVolumeSet = newVolume

    If mlPipeHandle = 0 Or mlStreamHandle = 0 Then Return

    If newVolume >= 1 Then
      PlayLevel = CSng(110 * Math.Log(Me.m_sLastVolumeSet) / Math.Log(100) - 110)
    Else
      PlayLevel = CSng(-110)
    End If

    ' Both lowpass values stay at -110, and the same level is passed as both the play level and
    ' the Digigram level.
    Dim LowpassLeft As Single = CSng(-110)
    DigigramLevel = PlayLevel
    Dim LowpassRight As Single = CSng(-110)
    'OK... this sets DESTINATION volume.
    lRes = DigigramHiCommon.TOOLStreamSetPanLevel(mlPipeHandle, mlStreamHandle, PlayLevel, LowpassLeft, LowpassRight, DigigramLevel)
    If lRes = 0 Then
      If Not CallBack Is Nothing Then
        CallBack.PlayerError(-1, "Couldn't set Digigram Level")
      End If

      If m_bReportErrors Then
        Dim Err As Short
        Err = DigigramHiCommon.TOOLGetLastError(0, 0)
        Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't change Digigram Level", -1, 0)
      End If
      SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLStreamSetPanLevel failed", DebugMode.Normal, DebugIndent.None)
    End If

  End Sub


  ''' <summary>
  ''' Number of Samples Played
  ''' </summary>
  Overrides ReadOnly Property SamplesPlayed As Long
    Get
      Dim msSamples As Integer
      Dim msSecs As Integer

      If mlPipeHandle = 0 Or mlStreamHandle = 0 Then Return 0

      ' Reads the position in time unit 1 and returns its first part; zero when either handle is
      ' missing or the read fails.
      Call DigigramHiCommon.TOOLSetTimeUnit(1)
      If DigigramHiCommon.TOOLStreamGetPosition(mlPipeHandle, 0, mlStreamHandle, msSecs, msSamples) = 0 Then
        Return 0
      End If
      Return CInt(msSecs)

    End Get
  End Property


  ''' <summary>
  ''' Number of Seconds played
  ''' </summary>
  Overrides ReadOnly Property SecondsPlayed As TimeSpan
    Get
      Dim msSamples As Integer
      Dim msSecs As Integer

      If mlPipeHandle = 0 Or mlStreamHandle = 0 Then Return TimeSpan.Zero

      ' Time unit 0 gives the position in milliseconds as used here, so 1500 becomes 1.5 seconds;
      ' a failed read or missing handle gives zero.
      Call DigigramHiCommon.TOOLSetTimeUnit(0)
      If DigigramHiCommon.TOOLStreamGetPosition(mlPipeHandle, 0, mlStreamHandle, msSecs, msSamples) = 0 Then
        Return TimeSpan.Zero
      End If

      Return TimeSpan.FromMilliseconds(msSecs)

    End Get
  End Property

  ''' <summary>
  ''' The length of the Audio Buffer to use in ms (eg 250)
  ''' </summary>
  Overrides Property WaveBufferLengthms As Integer
    Get
      ' Not used by this engine: the getter returns 0 and assignments are ignored.
      Return 0
    End Get
    Set(value As Integer)
    End Set
  End Property

  ''' <summary>
  ''' The output device number
  ''' </summary>
  Overrides Property DeviceIndex As Integer
    Get
      DeviceIndex = Me.m_lOutputIndex
    End Get
    Set(ByVal NewVal As Integer)
      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Start DeviceIndex: " & NewVal, DebugMode.Normal, DebugIndent.Indent)
      Dim lMaxOutputs As Short
      ' If the card cannot report its output count the index is left unchanged. Each device index
      ' covers two card outputs, so the valid range is 1 to half the total: with 8 outputs, 1 to
      ' 4.
      If DigigramHiCommon.TOOLHowManyTotalOutputs(lMaxOutputs) = 0 Then Exit Property
      lMaxOutputs = CShort(lMaxOutputs / 2)
      ' An out-of-range value keeps the previous index and shows a message only when error
      ' reporting is on.
      If NewVal < 1 Or NewVal > lMaxOutputs Then
        If m_bReportErrors Then
          MsgBox("SmoothPlay: Invalid Digigram Output Device Number Specified : " & NewVal & vbLf & "Max = " & lMaxOutputs, MsgBoxStyle.Exclamation)
        End If
        AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit as invalid Digigram Output Device Number specified (Max=" & lMaxOutputs & ")", DebugMode.Normal, DebugIndent.Outdent)
        Exit Property
      Else

        Me.m_lOutputIndex = NewVal

        AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish DeviceIndex", DebugMode.Normal, DebugIndent.Outdent)

      End If
    End Set
  End Property

  ''' <summary>
  ''' FileNumberSamples and FileAudioLengthSecs expose the lengths read in OpenMedia; both are zero
  ''' after CloseMedia.
  ''' </summary>
  Friend ReadOnly Property FileNumberSamples As Integer
    Get
      FileNumberSamples = Me.mlFileNumberSamples
    End Get
  End Property

  Friend ReadOnly Property FileAudioLengthSecs As Single
    Get
      Return Me.msFileAudioLengthSecs
    End Get
  End Property

  Friend Property TimeStretch As Single
    Get

      Dim PipeStretch As Single

      ' Same precedence as PlaySpeed: unsupported stretch or no pipe gives 1, and a pending value
      ' wins. A failed pipe query also gives 1.
      If Me.bSupportsTimeStretch = False Then
        TimeStretch = 1
      ElseIf Me.msTimeStretchPending <> 0 Then
        ' havent yet started playback
        TimeStretch = Me.msTimeStretchPending
      ElseIf Me.mlPipeHandle = 0 Then
        ' no pipe handle
        TimeStretch = 1
      Else
        ' retrieve stretch factor from the output pipe
        If DigigramHiCommon.TOOLPipeGetStretch(Me.mlPipeHandle, PipeStretch) = 0 Then
          TimeStretch = 1
        Else
          'DigigramHiCommon.TOOLPipeGetStretch returns the Stretch Ratio, so 1/sng is the correct way round.
          TimeStretch = 1 / PipeStretch
        End If
      End If
    End Get
    Set(ByVal NewVal As Single)
      Dim PipeStretch As Single
      Dim lRes As Integer

      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Start Set TimeStretch: " & NewVal, DebugMode.Normal, DebugIndent.Indent)
      If Me.bSupportsTimeStretch = False Then AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit Set TimeStretch: Not Supported", DebugMode.Normal, DebugIndent.Outdent) : Exit Property

      ' While playing, the pipe's ratio is read and rewritten only when it differs from 1 /
      ' NewVal; a TimeStretch of 1.25 needs a ratio of 0.8. If the read fails nothing is written.
      ' When not playing, the value waits in msTimeStretchPending.
      If Me.IsPlaying() Then
        Me.msTimeStretchPending = 0
        ' retrieve stretch factor from the output pipe
        PipeStretch = 0
        If DigigramHiCommon.TOOLPipeGetStretch(Me.mlPipeHandle, PipeStretch) <> 0 Then
          'DigigramHiCommon.TOOLPipeGetStretch returns the Stretch Ratio, so 1/sng is the correct way round.
          If PipeStretch <> 1 / NewVal Then
            lRes = DigigramHiCommon.TOOLPipeSetStretch(Me.mlPipeHandle, 1 / NewVal)
            If lRes = 0 Then
              If (Not (Me.CallBack Is Nothing)) Then
                CallBack.PlayerError(-1, "Couldn't change Digigram Pipe Speed (Stretch)")
              End If
              If (m_bReportErrors = True) Then
                Dim Err As Short
                Err = DigigramHiCommon.TOOLGetLastError(0, 0)
                Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't change Digigram Pipe Speed (Stretch)", -1, 0)
              End If
              Call SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLPipeSetStretch failed", DebugMode.Normal, DebugIndent.None)
            End If
          End If
        End If
      Else
        Me.msTimeStretchPending = NewVal
      End If

      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish Set TimeStretch: " & NewVal, DebugMode.Normal, DebugIndent.Outdent)

    End Set
  End Property

  ''' <summary>
  ''' Initilises the SmoothStream Engine
  ''' </summary>
  ''' <returns></returns>
  Overrides Function InitialiseSmoothStream() As Integer

    AppendToSSDebugFile("DHPlay4", m_lPlayerReference, "Start InitialiseSmoothStream", DebugMode.Normal, DebugIndent.Indent)

    ' A second call while Running does nothing and returns 0. A failed pipe request tears down
    ' through TerminateSmoothStream and returns -1.
    If Me._Status = StatusEnum.Running Then AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit as already running", DebugMode.Normal, DebugIndent.Outdent) : Return 0

    Me._Status = StatusEnum.Initialising

    If Me.InitPipe = False Then
      If Not Me.CallBack Is Nothing Then
        Me.CallBack.PlayerError(-1, "Couldn't Initialise Digigram Pipe")
      End If
      TerminateSmoothStream()
      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit - Failed to InitPipe ", DebugMode.Normal, DebugIndent.Outdent)
      Return -1
    End If

    ' Reassigns the volume last recorded in m_sLastVolumeSet, so a volume chosen before
    ' initialisation is carried forward.
    PlayVolume = m_sLastVolumeSet

    ' Status becomes Running only once the pipe is held, and the player starts out neither playing
    ' nor paused.
    Me._Status = StatusEnum.Running
    Me.IsPlaying = False

    Me._IsPaused = False

    ' Callback that we have initialised
    If Not Me.CallBack Is Nothing Then
      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Raising Initialised Callback", DebugMode.Normal, DebugIndent.None)
      Call Me.CallBack.Initialised()
    End If

    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish InitialiseSmoothStream", DebugMode.Normal, DebugIndent.Outdent)

    Return 0

  End Function

  ''' <summary>
  ''' Determines if the engine can be loaded
  ''' </summary>
  ''' <returns>True if it can be loaded, otherwise false</returns>
  Overrides Function LoadAudioEngine() As Boolean
    Dim lMaxOutputs As Short

    ' The engine counts as loadable when the card reports at least one output. The pipe request is
    ' only a trial: a pipe it gets is released at once, and a failed request does not change the
    ' result. Any exception gives False.
    Try
      ' Check we have at least 1 Digigram Output
      If DigigramHiCommon.TOOLHowManyTotalOutputs(lMaxOutputs) = 0 Then Return False

      ' No outputs so exit
      If lMaxOutputs = 0 Then Return False

      ' Try and lock an output
      If Me.InitPipe Then
        ' successful, release it
        Me.TerminatePipe()
      End If

      Return True

    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Pauses the playback
  ''' </summary>
  Sub PausePlayback()

    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Start PausePlayback", DebugMode.Normal, DebugIndent.Indent)

    If mlPipeHandle = 0 Or mlStreamHandle = 0 Then AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit as no Pipehandle or StreamHandle", DebugMode.Normal, DebugIndent.Outdent) : Exit Sub

    ' Pause flag -1 pauses the stream, and StartPlayback later passes 0 to resume it. The result
    ' is not checked, so the flags and the Paused callback change either way.
    Call DigigramHiCommon.TOOLStreamPause(mlPipeHandle, 0, mlStreamHandle, -1)
    Me.IsPlaying = False

    Me._IsPaused = True

    ' Raise Paused event
    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Raising Pause Callback", DebugMode.Normal, DebugIndent.None)
    If Me.CallBack IsNot Nothing Then Me.CallBack.Paused()

    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish PausePlayback", DebugMode.Normal, DebugIndent.Outdent)

  End Sub

  ''' <summary>
  ''' Starts the playback
  ''' </summary>
  Sub StartPlayback()

    Dim lPlayResult As Integer

    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Start StartPlayback", DebugMode.Normal, DebugIndent.Indent)

    If (mlPipeHandle = 0) Or (mlStreamHandle = 0) Then AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit as no Pipe or Stream open", DebugMode.Normal, DebugIndent.Outdent) : Exit Sub

    ' Pending stretch and speed are applied before the stream starts so playback begins at the
    ' requested rate. Each is written only when the pipe's current value differs, and each pending
    ' value is cleared even when the query or write fails.
    Dim sngTest As Single

    ' if there is a time stretch factor pending then apply it to the pipe
    If Me.msTimeStretchPending <> 0 And Me.bSupportsTimeStretch Then
      ' retrieve stretch factor from the output pipe
      sngTest = 0
      ' For example, a pending stretch of 2 is compared against, and written as, a pipe ratio of
      ' 0.5.
      If DigigramHiCommon.TOOLPipeGetStretch(Me.mlPipeHandle, sngTest) <> 0 Then
        'DigigramHiCommon.TOOLPipeGetStretch returns the Stretch Ratio, so the ratio is reversed.
        If sngTest <> 1 / Me.msTimeStretchPending Then
          If DigigramHiCommon.TOOLPipeSetStretch(Me.mlPipeHandle, 1 / Me.msTimeStretchPending) = 0 Then
            If (Not (Me.CallBack Is Nothing)) Then
              CallBack.PlayerError(-1, "Couldn't change Digigram Pipe Speed (Stretch)")
            End If
            If (m_bReportErrors = True) Then
              Dim Err As Short
              Err = DigigramHiCommon.TOOLGetLastError(0, 0)
              Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't change Digigram Pipe Speed (Stretch)", -1, 0)
            End If
            Call SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLPipeSetStretch failed", DebugMode.Normal, DebugIndent.None)
          End If
        End If
      End If
      msTimeStretchPending = 0
    End If

    ' if there is a play speed factor pending then apply it to the pipe
    If Me.msPipeSpeedPending <> 0 And Me.bSupportsPipeSpeed Then
      ' retrieve speed factor from the output pipe
      sngTest = 0
      If DigigramHiCommon.TOOLPipeGetSpeed(Me.mlPipeHandle, sngTest) <> 0 Then
        If sngTest <> Me.msPipeSpeedPending Then

          If DigigramHiCommon.TOOLPipeSetSpeed(Me.mlPipeHandle, Me.msPipeSpeedPending) = 0 Then
            If (Not (Me.CallBack Is Nothing)) Then
              CallBack.PlayerError(-1, "Couldn't change Digigram Pipe Speed")
            End If
            If (m_bReportErrors = True) Then
              Dim Err As Short
              Err = DigigramHiCommon.TOOLGetLastError(0, 0)
              Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't change Digigram Pipe Speed", -1, 0)
            End If
            Call SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLPipeSetSpeed failed", DebugMode.Normal, DebugIndent.None)
          End If
        End If
      End If
      msPipeSpeedPending = 0
    End If

    ' A paused stream is resumed with pause flag 0 rather than restarted, so it keeps its
    ' position.
    If Me._IsPaused Then
      lPlayResult = DigigramHiCommon.TOOLStreamPause(mlPipeHandle, 0, mlStreamHandle, 0)
    Else
      lPlayResult = DigigramHiCommon.TOOLStreamStart(mlPipeHandle, 0, mlStreamHandle)
    End If

    ' On failure the playing and paused flags stay as they were and no Playing callback is raised.
    If lPlayResult = 0 Then
      If (Not (Me.CallBack Is Nothing)) Then
        CallBack.PlayerError(-1, "Couldn't start Digigram Playing")
      End If
      If (m_bReportErrors = True) Then
        Dim Err As Short
        Err = DigigramHiCommon.TOOLGetLastError(0, 0)
        Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't start Digigram Playing", -1, 0)
      End If
      Call SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to ToolStreamPause/Start failed", DebugMode.High, DebugIndent.None)
      Exit Sub
    Else
      Me.IsPlaying = True
      Me._IsPaused = False

      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Raising Playing Callback", DebugMode.Normal, DebugIndent.None)
      If Me.CallBack IsNot Nothing Then Me.CallBack.Playing()

      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish StartPlayback", DebugMode.Normal, DebugIndent.Outdent)

    End If

  End Sub

  ''' <summary>
  ''' Terminates the SmoothStream sub system.
  ''' </summary>
  Overrides Sub TerminateSmoothStream()

    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Start TerminateSmoothStream", DebugMode.Normal, DebugIndent.Indent)

    ' Calls after closing do nothing. The stream is stopped before its pipe goes back to the pool.
    If Me._Status = StatusEnum.Closed Then AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Exit - already closed", DebugMode.Normal, DebugIndent.Outdent) : Exit Sub

    Me._Status = StatusEnum.Closing

    ' Check if we have finished with a file
    If Not Me.mlStreamHandle = 0 Then
      Call Me.CloseMedia()
    End If

    ' Finish with the Pipe
    If Not Me.mlPipeHandle = 0 Then
      ' release Pipe handle
      Call Me.TerminatePipe()
    End If

    ' Flags are reset and Terminated is raised even when this runs from a failed
    ' InitialiseSmoothStream.
    Me._Status = StatusEnum.Closed
    Me.IsPlaying = False
    Me._IsPaused = False


    ' Raise the terminate event
    If Not Me.CallBack Is Nothing Then
      AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Raising Terminated Callback", DebugMode.Normal, DebugIndent.None)
      Call Me.CallBack.Terminated
    End If

    AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Finish TerminateSmoothStream", DebugMode.Normal, DebugIndent.Outdent)

  End Sub

  ''' <summary>
  ''' Opens the media ready for playback
  ''' </summary>
  ''' <param name="params">Details of the media to open</param>
  ''' <returns>The result of opening the media</returns>
  Function OpenMedia(params As OpenMediaParams) As OpenMediaResultsEnum

    If params Is Nothing Then Return OpenMediaResultsEnum.InvalidParameters

    ' A pipe from InitialiseSmoothStream must be held before a file can be opened.
    If mlPipeHandle = 0 Then Return OpenMediaResultsEnum.NotInitialised

    With params

      If Not ___BRGeneral.CheckFileExists(.MediaLocation) Then
        Return OpenMediaResultsEnum.FileNotFound
      End If

      ' Check if its a playable format
      Select Case LCase(IO.Path.GetExtension(.MediaLocation))
        ' Only these extensions, compared in lower case, get through. A WAV must be PCM, a
        ' duration below 0.1 counts as empty, and any exception while reading the header gives
        ' OtherError.
        Case ".wav", ".mp2", ".mp3"

          Dim newInfo As New QuareRaAUDIOINFORMATION2Lib.AudioInformation2()
          With newInfo
            Try

              .GetAudioInformation(params.MediaLocation)

              If .Type = QuareRaAUDIOINFORMATION2Lib.AudioInformationTypes.aiWAVE Then
                If Not .FormatTag = QuareRaAUDIOINFORMATION2Lib.WaveFormatTags.wfPCM Then 'Nearly all WAV files are in PCM Format
                  Return OpenMediaResultsEnum.NotPlayableFormat
                End If
              End If

              If .Duration < 0.1 Then
                Return OpenMediaResultsEnum.FileIsEmpty
              End If

            Catch ex As Exception
              Return OpenMediaResultsEnum.OtherError
            End Try
          End With

        Case Else
          Return OpenMediaResultsEnum.NotPlayableFormat

      End Select


      ' Request a stream ID
      mlStreamHandle = CInt(2 ^ (miStreamID - 1))
      ' The handle just built is a one-bit mask from miStreamID: ID 1 gives 1 and ID 3 gives 4.
      mstrFilename = .MediaLocation

      ' Open the file ready for playback
      If DigigramHiCommon.TOOLPlayFile(mlPipeHandle, mlStreamHandle, .MediaLocation, 1, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0, -1999, 0) = 0 Then
        ' If the card refuses the file, handle and name are cleared so that other members see no
        ' open stream.
        mstrFilename = ""
        mlStreamHandle = 0

        ' Raise Error
        If (Not (Me.CallBack Is Nothing)) Then
          CallBack.PlayerError(-1, "Couldn't Open Digigram Stream")
        End If

        If (m_bReportErrors = True) Then
          Dim Err As Short
          Err = DigigramHiCommon.TOOLGetLastError(0, 0)
          Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't Open Digigram Stream", -1, 0)
        End If


        AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLPlayFile failed ", DebugMode.Normal, DebugIndent.None)
        Return OpenMediaResultsEnum.OtherError
      End If

      ' Get file length in secs
      Dim msSamples As Integer
      Dim msSecs As Integer

      ' The figures read right after opening are taken as the file length, in two units: unit 1 is
      ' summed into mlFileNumberSamples, and unit 0, in milliseconds, is summed and divided by
      ' 1000 into seconds. A failed read leaves the earlier value, which is zero after CloseMedia.
      Call DigigramHiCommon.TOOLSetTimeUnit(1)
      If DigigramHiCommon.TOOLStreamGetPosition(mlPipeHandle, 0, mlStreamHandle, msSecs, msSamples) <> 0 Then
        mlFileNumberSamples = msSecs + msSamples
      End If

      Call DigigramHiCommon.TOOLSetTimeUnit(0)
      If DigigramHiCommon.TOOLStreamGetPosition(mlPipeHandle, 0, mlStreamHandle, msSecs, msSamples) <> 0 Then
        msFileAudioLengthSecs = CSng((msSecs + msSamples) / 1000.0#)
      End If

      ' The rate is the length ratio in thousands, rounded by CShort and mapped to a standard
      ' rate: 441000 over 10 seconds gives 44.1, rounded to 44, so 44100; 88200 per second gives
      ' 88. An unmatched ratio keeps the earlier rate and shows a message when error reporting is
      ' on.
      If msFileAudioLengthSecs > 0 Then

        ' Calculate the Sample Rate.
        'Typical sample rates are -32000, 44100 or 48000
        Select Case CShort(mlFileNumberSamples / msFileAudioLengthSecs / 1000)
          Case 96
            _CurrentMediaItemSampleRate = 96000
          Case 88
            _CurrentMediaItemSampleRate = 88200
          Case 48
            _CurrentMediaItemSampleRate = 48000
          Case 44
            _CurrentMediaItemSampleRate = 44100
          Case 33
            _CurrentMediaItemSampleRate = 33075
          Case 32
            _CurrentMediaItemSampleRate = 32000
          Case 22
            _CurrentMediaItemSampleRate = 22050
          Case 16
            _CurrentMediaItemSampleRate = 16000
          Case 11
            _CurrentMediaItemSampleRate = 11025
          Case 8
            _CurrentMediaItemSampleRate = 8000
          Case Else
            If m_bReportErrors = True Then MsgBox("There was problem calculating the Sample Rate - File Length=" & mlFileNumberSamples & ", Length=" & msFileAudioLengthSecs, MsgBoxStyle.Exclamation)
        End Select

      End If

      ' Attempt to reassert previous set volume
      PlayVolume = m_sLastVolumeSet

      Return OpenMediaResultsEnum.OK

    End With

  End Function


  ''' <summary>
  ''' Changes to a new position in the file
  ''' </summary>
  ''' <param name="newPosition">New position to move to</param>
  ''' <returns>true if successful</returns>
  Function SeekMedia(newPosition As TimeSpan) As Boolean

    ' Pipe, stream and file name are all needed. If the current position is already within 0.005
    ' of the target by IsTimeNear, nothing is reopened and True is returned.
    If mlPipeHandle = 0 Then Return False
    If mlStreamHandle = 0 Then Return False
    If mstrFilename = "" Then Return False

    If ModGeneral.IsTimeNear(SecondsPlayed, newPosition, 0.005) Then Return True

    ' bPaused records whether playback was running; only then is playback restarted after the file
    ' is reopened at the new position.
    Dim bPaused = Me.IsPlaying

    ' Reopen the file ready for playback and position it at the correct posting
    If DigigramHiCommon.TOOLPlayFile(mlPipeHandle, mlStreamHandle, mstrFilename, 1, 0, 0, 0, 10, CInt(newPosition.TotalMilliseconds), 0, 0, 0, 20, 20, -1999, 0) = 0 Then

      ' Raise Error
      If (Not (Me.CallBack Is Nothing)) Then
        CallBack.PlayerError(-1, "Couldn't Open Digigram Stream")
      End If

      If (m_bReportErrors = True) Then
        Dim Err As Short
        Err = DigigramHiCommon.TOOLGetLastError(0, 0)
        Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't Open Digigram Stream", -1, 0)
      End If

      SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLPlayFile failed ", DebugMode.Normal, DebugIndent.None)
      Return False
    End If

    ' Reopening resets the stream, so the paused state is dropped; a player that was not running
    ' stays stopped at the new position, and StartPlayback will start it rather than resume it.
    Me._IsPaused = False

    If bPaused Then Call StartPlayback()

    Return True

  End Function

  ''' <summary>
  ''' Closes the currently open Media File
  ''' </summary>
  ''' <returns>True if successful</returns>
  Overrides Function CloseMedia() As Boolean

    ' Pipe, stream and file name are all needed. A failed stop is reported, but the file state is
    ' still cleared and True is returned.
    If mlPipeHandle = 0 Then Return False
    If mlStreamHandle = 0 Then Return False
    If mstrFilename = "" Then Return False

    If DigigramHiCommon.TOOLStreamStop(mlPipeHandle, 0, mlStreamHandle, 0) = 0 Then

      ' Raise Error
      If (Not (Me.CallBack Is Nothing)) Then
        CallBack.PlayerError(-1, "Couldn't stop Digigram Stream")
      End If

      If (m_bReportErrors = True) Then
        Dim Err As Short
        Err = DigigramHiCommon.TOOLGetLastError(0, 0)
        Call DigigramHiCommon.TOOLDisplayError(Err, "Couldn't stop Digigram stream", -1, 0)
      End If


      SmoothStream5FN.AppendToSsDebugFile("DHPlay4", m_lPlayerReference, "Call to TOOLStreamStop failed ", DebugMode.Normal, DebugIndent.None)
    End If
    mlFileNumberSamples = 0
    msFileAudioLengthSecs = 0
    mlStreamHandle = 0
    mstrFilename = ""

    Return True


  End Function

  ''' <summary>
  ''' This engine has no loop support: the loop queries report nothing active, completing a loop
  ''' returns True, and setting one is refused.
  ''' </summary>
  Overrides Function GetActiveLoopReference() As Integer
    Return 0
  End Function

  Overrides Function GetActiveLoopDoneCount() As Integer
    Return 0
  End Function

  Overrides Function GetActiveLoopStatus() As LoopStatusEnum
    Return LoopStatusEnum.None
  End Function

  Overrides Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean
    Return True
  End Function

  Overrides Function SetActiveLoop(loopInfo As LoopItem) As Boolean
    Return False
  End Function


#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ''' <summary>
  ''' On an explicit dispose it terminates the stream and pipe and drops the callback; disposedValue
  ''' keeps a second call from repeating the work.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        Me.TerminateSmoothStream()
        Me.CallBack = Nothing
      End If

    End If
    Me.disposedValue = True
  End Sub


  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub
#End Region


End Class

End Namespace
