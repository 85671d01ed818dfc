' Wraps a native player library, reached through the SS4WAS_ calls, as a PlayerBase engine that
' plays one file at a time on a chosen output device. Nearly every native call is pushed onto the
' WPF application dispatcher with Dispatcher.Invoke, so the native player is driven from that one
' thread; a few members call it directly when no Application exists. _WasPlayerId holds the native
' player handle and is -1 when no player exists, and most members return early or return a neutral
' value in that case. The expected order is LoadAudioEngine, then InitialiseSmoothStream to create
' the player, then OpenMediaAsync, then StartPlaybackAsync, PausePlaybackAsync and SeekMediaAsync,
' and finally CloseMedia and TerminateSmoothStream or Dispose. File length, sample count and
' device sample rate are cached when a file opens, and they feed the position and end-of-file
' logic.
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Multimedia5.PsStreamWas4
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading


Namespace SmoothStream5
Friend Class SMX4PlayerWrapper
    Inherits PlayerBase
    Implements IDisposable

#Region "Module Constants"

    ''' <summary>
    ''' Defaults that the constructor copies into NumberWaveBuffers and WaveBufferLengthms.
    ''' InitPlayer pushes them to the native player only when they differ from what it already
    ''' reports.
    ''' </summary>
    Const DEF_WAS_NUM_BUFFERS As Short = 10
    Const DEF_WAS_BUFFER_LENGTH As Integer = 500
#End Region

#Region "Module Variables"
    'The number of the Smx 4 player that this wrapper serves
    Private _WasPlayerId As Short

    ''' <summary>
    ''' Shared by every wrapper instance and keyed by device index, so an out-of-range index is
    ''' reported loudly once per process. Only instances with ReportErrors set add entries here.
    ''' </summary>
    Private Shared _ReportedMissingDevices As New Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' SamplesPlayed multiplies by this rate. For example, 2500 ms at 44100 gives 110250 samples.
    ''' </summary>
    Private _DeviceSampleRate As Integer = 44100 ' as we have anything to play before opening a file we assume a device sample rate of 44100 until OpenMedia Gets a better value.

    'Info on the loaded file
    Private _Filename As String
    ''' <summary>
    ''' Filled in OpenMediaAsync as the native length in milliseconds divided by 1000, so 183500 ms
    ''' becomes 183.5. CloseMediaInternal resets it to 0.
    ''' </summary>
    Private _FileAudioLengthSecs As Single
    'Samples Expected make be non zero for files opened with full sample information (eg via script with metadata)
    Private _FileNumberSamples As Integer

    ''' <summary>
    ''' Re-entrancy guard for ReachedEndOfFile, which can be triggered by both the position report
    ''' and the end-of-stream check.
    ''' </summary>
    Private _ReachedEndInProgress As Boolean = False

#End Region

#Region "Implementing SmxEngine Functions and Properties"

    'Precondition Smx 4 initialised and we are on the Main Thread.
    'in Peak Booster (not 3.x!) Volumes are 0 to 200
    Friend Function GetCurrentLevels() As LevelsStructure

        ' Peaks come back as fractions and are scaled by 100, so a left peak of 0.5 becomes a
        ' LeftLevel of 50.
        Dim returnValue As New LevelsStructure

        ' With no dispatcher the native call cannot be marshalled, so empty levels are returned
        ' instead of touching the player.
        If Application.Current?.Dispatcher Is Nothing Then
            Return New LevelsStructure()
        End If

        If _WasPlayerId = -1 Then
            Return New LevelsStructure()
        End If

        Try
            'get the volumes
            Dim peakLeft, peakRight As Single
            ' The peak values are written through the ByRef arguments inside the dispatcher
            ' lambda, and Invoke blocks until they are set.
            Application.Current.Dispatcher.Invoke(Sub() SS4WAS_GetPlayerBufferPeak(_WasPlayerId, peakLeft, peakRight))
            returnValue.LeftLevel = peakLeft * 100.0
            returnValue.RightLevel = peakRight * 100.0
            Return returnValue
        Catch ex As Exception
            ' Any failure of the native call returns Nothing rather than partly filled levels.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Waits briefly for the native player to report a real state, then raises MediaEndReached with
    ''' the origin of the request passed on to the callback.
    ''' </summary>
    Friend Sub ReachedEndOfFile(ByVal fromPositionUpdate As Boolean)

        If _WasPlayerId = -1 Then Exit Sub

        ' A second caller arriving while a first is still waiting returns at once, so the callback
        ' fires once per burst of end reports.
        If _ReachedEndInProgress Then Exit Sub

        'Called by Position Report as we near End of File
        'Also Called by End of Stream Check when near End of Queue

        Try

            _ReachedEndInProgress = True

            ' The poll is bounded to 250 ms. The loop exits on a known state, on timeout, or when
            ' the player is torn down meanwhile.
            Dim endTime As Date = DateTime.UtcNow.AddMilliseconds(250)
            Dim endState As WasPlayer4StateEnum = WasPlayer4StateEnum.Unknown

            ' Each pass calls State, which itself marshals to the dispatcher, then sleeps 10 ms.
            ' That gives roughly 25 polls before the deadline.
            While Not (endState <> WasPlayer4StateEnum.Unknown Or Date.Compare(Date.UtcNow, endTime) > 0)
                endState = Me.State
                Thread.Sleep(10)
                If _WasPlayerId = -1 Then Exit While
            End While

            ' The end callback is raised whether or not a known state was seen before the timeout.
            If Not Me.CallBack Is Nothing Then Me.CallBack.MediaEndReached(Me, New IPlayerCallback.MediaEndReachedEventArgs With {.FromPositionUpdate = fromPositionUpdate})

        Catch ex As Exception
        Finally
            ' Cleared in Finally so that an exception in the callback cannot leave the guard stuck
            ' and block every later end report.
            _ReachedEndInProgress = False
        End Try

    End Sub

#End Region

#Region "Initialisation and Termination of Smx 4 library"

    'Precondition Smx 4 initialised and we are on the Main Thread.
    Friend Function InitPlayer() As Boolean

        'Unload existing player if exist
        'Release memory used by player and associated resources
        TerminatePlayer()

        ' The native setup is wrapped in a lambda so it can run on the dispatcher when an
        ' Application exists, or inline otherwise.
        Dim initialise As Func(Of Boolean) = Function()
                                                 'Initialise the player

                                                 _WasPlayerId = SS4WAS_CreatePlayer()
                                                 ' The buffer count is written only when the query
                                                 ' succeeded (returned 0) and the current value
                                                 ' differs from the configured NumberWaveBuffers.
                                                 Dim numberBuffers As Short
                                                 If SS4WAS_GetBufferCount(_WasPlayerId, numberBuffers) = 0 And Not numberBuffers = MyBase.NumberWaveBuffers Then SS4WAS_SetBufferCount(_WasPlayerId, MyBase.NumberWaveBuffers)

                                                 ' The same rule applies to buffer length in
                                                 ' milliseconds: a failed query leaves the native
                                                 ' default untouched.
                                                 Dim bufferLength As Integer
                                                 If SS4WAS_GetBufferSize(_WasPlayerId, bufferLength) = 0 And Not bufferLength = MyBase.WaveBufferLengthms Then SS4WAS_SetBufferSize(_WasPlayerId, MyBase.WaveBufferLengthms)

                                                 ' Success means the native initialise on DeviceIndex
                                                 ' and DeviceSubIndex returned 0. Any other code
                                                 ' gives False, with _WasPlayerId still holding the
                                                 ' created handle.
                                                 If SS4WAS_InitialisePlayer(_WasPlayerId, MyBase.DeviceIndex, MyBase.DeviceSubIndex) = 0 Then Return True

                                                 Return False

                                             End Function

        ' If this runs on the dispatcher thread already, Dispatcher.Invoke runs the lambda
        ' directly, so callers on either thread get a synchronous result.
        If Not Application.Current Is Nothing Then
            Return Application.Current.Dispatcher.Invoke(initialise)
        Else
            Return initialise.Invoke()
        End If

    End Function

    'Precondition Smx 4 initialised and we are on the Main Thread.
    Friend Function TerminatePlayer() As Boolean
        'Terminate the player.
        If _WasPlayerId = -1 Then Return False

        ' Exceptions from the native terminate are swallowed, so the handle below is always reset
        ' to -1 and the wrapper is treated as having no player afterwards.
        Try
            DispatchService.Invoke(Sub()
                                       'terminate the player
                                       SS4WAS_TerminatePlayer(_WasPlayerId)
                                   End Sub)
        Catch ex As Exception
        End Try

        _WasPlayerId = -1

        ' False is returned only when there was no player to terminate.
        Return True

    End Function

    ''' <summary>
    ''' Reads the native state code as a Short and casts it straight to WasPlayer4StateEnum. With no
    ''' player it reports Closed without a native call.
    ''' </summary>
    Friend Function State() As WasPlayer4StateEnum

        If _WasPlayerId = -1 Then Return WasPlayer4StateEnum.Closed

        Dim playerState As Short
        Application.Current.Dispatcher.Invoke(Sub() SS4WAS_GetPlayerState(_WasPlayerId, playerState))

        Return CType(playerState, WasPlayer4StateEnum)

    End Function

    ''' <summary>
    ''' The constructor loads the default settings profile and sets up the native library before
    ''' choosing device 0. The DeviceIndex setter validates against the live device count, so a
    ''' machine with no output devices reports a missing device here.
    ''' </summary>
    Friend Sub New()

        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Start New", DebugMode.Normal, DebugIndent.Indent)
        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Read Settings", DebugMode.Normal, DebugIndent.None)
        SmoothStreamSettings.Current.LoadDefaultProfile()
        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Check PSAudio", DebugMode.Normal, DebugIndent.None)
        TestForPsAudio()

        ' The wrapper starts with no native player. InitialiseSmoothStream creates one later.
        _WasPlayerId = -1

        'set the default volume
        PlayVolume = 100
        NumberWaveBuffers = DEF_WAS_NUM_BUFFERS
        WaveBufferLengthms = DEF_WAS_BUFFER_LENGTH
        ' Initialises the native library with the current debug mode; the player itself is created
        ' later by InitPlayer.
        InitialiseWasLibrary(___BRDebug.DebugMode, False)

        ReportErrors = True ' default for actual player. If this an offline player then reporting should be shut off on the wrapper instance

        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Set DeviceIndex", DebugMode.Normal, DebugIndent.None)
        ' Goes through the overriding setter below, so index 0 is checked against the device count
        ' rather than just stored.
        Me.DeviceIndex = 0

        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Finish New", DebugMode.Normal, DebugIndent.Outdent)

    End Sub

#End Region

    Public Overrides ReadOnly Property EngineName As String
        Get
            Return "GaldeLio SMX v4"
        End Get
    End Property

    Public Overrides ReadOnly Property EngineType As PlayerBase.EngineTypeEnum
        Get
            Return PlayerBase.EngineTypeEnum.Smx
        End Get
    End Property

    Public Overrides ReadOnly Property Flags As PlayerBase.EngineFlags
        Get
            ' Looping is the only capability this engine advertises.
            Return EngineFlags.SupportsLooping

        End Get
    End Property

#Region "Player functions requiring Smx Calls"

    ''' <summary>
    ''' Applies volume only to an existing player. The Single is converted with CShort, so
    ''' fractional volumes are rounded.
    ''' </summary>
    Protected Overrides Sub DoSetPlayVolumeWork(newVolume As Single)

        'precondition are we initialised?
        If _WasPlayerId = -1 Then Exit Sub

        ' When there is no dispatcher the native call is made on the current thread instead of
        ' being skipped.
        If Not Application.Current?.Dispatcher Is Nothing Then
            Application.Current.Dispatcher.Invoke(Sub() SS4WAS_SetVolumePlayer(_WasPlayerId, CShort(newVolume)))
        Else
            SS4WAS_SetVolumePlayer(_WasPlayerId, CShort(newVolume))
        End If
    End Sub

    Overrides ReadOnly Property SamplesPlayed() As Long
        Get
            ' With no dispatcher or no player, zero samples is reported rather than an error.
            If Application.Current Is Nothing OrElse Application.Current.Dispatcher Is Nothing Then
                Return 0
            End If

            If _WasPlayerId = -1 Then Return 0

            Dim theCurrentMs As Integer
            Application.Current.Dispatcher.Invoke(Sub() SS4WAS_GetPlayerPositionMs(_WasPlayerId, theCurrentMs))

            ' Position is converted from milliseconds to samples using the cached device rate.
            ' Before any file is opened that rate is still the assumed 44100.
            Return CLng((theCurrentMs / 1000.0F) * _DeviceSampleRate)

        End Get
    End Property

    Public Overrides ReadOnly Property SecondsPlayed As TimeSpan
        Get
            ' Returning Nothing for a TimeSpan yields TimeSpan.Zero in Visual Basic, so callers
            ' see position zero when no dispatcher or player exists.
            If Application.Current Is Nothing OrElse Application.Current.Dispatcher Is Nothing Then
                Return Nothing
            End If
            If _WasPlayerId = -1 Then Return Nothing

            Dim theCurrentMs As Integer

            Application.Current.Dispatcher.Invoke(
                                       Sub()
                                           ' A failing native position read is swallowed, and
                                           ' theCurrentMs stays 0.
                                           Try
                                               SS4WAS_GetPlayerPositionMs(_WasPlayerId, theCurrentMs)
                                           Catch ex As Exception
                                           End Try
                                       End Sub)

            Return TimeSpan.FromMilliseconds(theCurrentMs)

        End Get

    End Property

    ''' <summary>
    ''' Validates the index against the native playback device count before storing it in the base.
    ''' An invalid index leaves the previous value unchanged.
    ''' </summary>
    Public Overrides Property DeviceIndex As Integer
        Get
            Return MyBase.DeviceIndex
        End Get
        Set(value As Integer)
            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Start DeviceIndex: " & value, DebugMode.Normal, DebugIndent.Indent)

            Dim num As Short
            If Not Application.Current Is Nothing Then
                ' The device count is fetched on the dispatcher when an Application exists, and
                ' directly otherwise.
                num = Application.Current.Dispatcher.Invoke(Function() SS4WAS_GetPlaybackDeviceCount())
            Else
                num = SS4WAS_GetPlaybackDeviceCount()
            End If
            ' Valid indices are 0 to num-1. With 2 devices, index 2 is rejected and reported with
            ' Max=1.
            If value < 0 Or value >= num Then

                'Remember/Report missing devices only once
                Dim silent As Boolean = False
                ' An index already in the shared dictionary is reported silently. When
                ' ReportErrors is off, the index is reported silently and not recorded, so a later
                ' instance that does report errors still reports it once.
                If _ReportedMissingDevices.ContainsKey(value) Then
                    silent = True
                Else
                    If Me.ReportErrors = True Then

                        _ReportedMissingDevices.Add(value, True)
                    Else
                        silent = True
                    End If
                End If

                ' ReportError is called every time, with only its visibility controlled by silent,
                ' so every rejection still goes through the error path.
                ReportError(String.Format("setting the SMX5 output device to device index {0} (Max={1})", value, num - 1), "", silent)

                AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Exit as invalid WASAPI Output Device Number specified (Max=" & num & ")", DebugMode.Normal, DebugIndent.Outdent)
                Exit Property
            End If

            MyBase.DeviceIndex = value

            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Finish DeviceIndex", DebugMode.Normal, DebugIndent.Outdent)
        End Set
    End Property

#End Region

#Region "Implementing Smx Open/Close and Set/Unset Loop Mark Functions of SmxEngine"

    'Only Valid to call these 2 variables immediately after a successful Open Media or before any subsequent Close Media
    Friend ReadOnly Property FileNumberSamples As Integer
        Get
            ' Filled from the native sample count in OpenMediaAsync and reset to 0 by
            ' CloseMediaInternal.
            Return _FileNumberSamples
        End Get
    End Property
    ''' <summary>
    ''' Length in seconds derived from the native millisecond length. It is 0 when no file is open.
    ''' </summary>
    Friend ReadOnly Property FileAudioLengthSecs As Single
        Get
            Return _FileAudioLengthSecs
        End Get
    End Property

    ''' <summary>
    ''' Initialise the Smooth Stream library and prepare for use
    '''  Set the output devices that this instance of the library will use
    ''' </summary>
    ''' <returns>0 if success </returns>
    Overrides Function InitialiseSmoothStream() As Int32

        ' Creates the native player and moves Status from Initialising to Running. It returns 0 on
        ' success and -1 if already running or if creation fails.
        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Start InitialiseSmoothStream", DebugMode.Normal, DebugIndent.Indent)

        ' Guards against a second initialise while running. Without it InitPlayer would terminate
        ' and recreate the live player.
        If Me.Status = StatusEnum.Running Then
            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Exit as already running", DebugMode.Normal, DebugIndent.Outdent)
            Return -1
        End If

        Me.Status = StatusEnum.Initialising
        'Initialise the player
        If Not InitPlayer() Then
            ' On failure the callback hears about the error first, then TerminateSmoothStream
            ' tidies up status, which also raises the Terminated callback.
            If Not Me.CallBack Is Nothing Then Me.CallBack.PlayerError(-1, "Couldn't Initialise Smx 4 Player")

            Me.TerminateSmoothStream()
            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Exit - Failed to InitWASPlayer ", DebugMode.Normal, DebugIndent.Outdent)
            Return -1
        End If

        'Set the volume on the player.
        Me.PlayVolume = Me.PlayVolume

        ' IsPlaying is false after initialise because no file has been opened or started yet.
        Me.Status = StatusEnum.Running
        Me.IsPlaying = False

        If Not Me.CallBack Is Nothing Then
            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Raising Initialised Callback", DebugMode.Normal, DebugIndent.None)
            Me.CallBack.Initialised()
        End If

        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Finish InitialiseSmoothStream", DebugMode.Normal, DebugIndent.Outdent)
        Return 0


    End Function

    ''' <summary>
    ''' Load the drivers etc ready for running - check the Audio Engine is ready to go
    ''' </summary>
    Public Overrides Function LoadAudioEngine() As Boolean

        ' The check fails when there are no playback devices. Otherwise it does a trial create and
        ' terminate of a player. It still returns True when the trial create fails, as long as
        ' nothing throws.
        Dim checkEngine As Func(Of Boolean) =
            Function() As Boolean
                Try

                    If SS4WAS_GetPlaybackDeviceCount() = 0 Then Return False
                    ' InitPlayer begins by terminating any existing player, so calling
                    ' LoadAudioEngine while a player is live removes it.
                    If InitPlayer() Then TerminatePlayer()
                    Return True

                Catch ex As Exception
                    Return False
                End Try
            End Function

        If Not Application.Current Is Nothing Then
            ' Runs the check on the dispatcher when an Application exists so the native calls stay
            ' on that thread.
            Return Application.Current.Dispatcher.Invoke(checkEngine)
        Else
            Return checkEngine.Invoke()
        End If

    End Function

    ''' <summary>
    ''' Unload the Smooth Stream
    ''' </summary>
    Overrides Sub TerminateSmoothStream()

        ' Tears down in order: close any open file, terminate the native player, mark Closed, then
        ' notify. Calling it again after Closed does nothing.
        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Start TerminateSmoothStream", DebugMode.Normal, DebugIndent.Indent)

        If Me.Status = StatusEnum.Closed Then
            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Exit - already closed", DebugMode.Normal, DebugIndent.Outdent)
            Exit Sub
        End If

        ' The Closing status is visible to anything that reads Status while the teardown runs.
        Me.Status = StatusEnum.Closing

        'Close the media if loaded
        If _Filename > "" Then Me.CloseMediaInternal()

        'Terminate the player
        If _WasPlayerId <> 0 Then
            ' TerminatePlayer returns False harmlessly when the handle is already -1.
            TerminatePlayer()
        End If

        'Mainly for reporting callback

        Me.Status = StatusEnum.Closed
        ' After teardown, IsPlaying is false no matter what state playback was in.
        Me.IsPlaying = False

        If Not Me.CallBack Is Nothing Then
            AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Raising Terminated Callback", DebugMode.Normal, DebugIndent.None)
            Me.CallBack.Terminated()
        End If

        AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Finish TerminateSmoothStream", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Overrides Function CloseMedia() As Boolean
        ' The public close delegates to the private routine that TerminateSmoothStream also uses.
        Return CloseMediaInternal()
    End Function

    ''' <summary>
    ''' Release the file from the Smx Player
    ''' </summary>
    Private Function CloseMediaInternal() As Boolean

        ' The native close may run on the dispatcher or inline. Any exception is swallowed, and
        ' the cached file information is cleared in Finally, so the method always returns True.
        Try

            If _WasPlayerId <> 0 Then
                If Application.Current?.Dispatcher Is Nothing Then
                    SS4WAS_ClosePlayer(_WasPlayerId)
                Else
                    Application.Current.Dispatcher.Invoke(Sub() SS4WAS_ClosePlayer(_WasPlayerId))
                End If
            End If

        Catch ex As Exception
        Finally
            ' Resetting these marks the wrapper as having no file. SeekMediaAsync and
            ' TerminateSmoothStream test _Filename to decide whether a file is loaded.
            _FileNumberSamples = 0
            _FileAudioLengthSecs = 0
            _Filename = ""
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Passes loop marks to the native player. A MaxLoops of zero or less clears any loop instead.
    ''' </summary>
    Overrides Function SetActiveLoop(loopInfo As LoopItem) As Boolean

        If _WasPlayerId = -1 Then Return False

        If loopInfo Is Nothing Then Return False

        ' Returns True once a player exists and loopInfo is given, even when the native call
        ' reports an error or throws. Native error codes are only written to the debug log.
        Try

            ' The null-conditional means nothing is sent when there is no Application, yet the
            ' method still returns True.
            Application.Current?.Dispatcher.Invoke(
                                       Sub()

                                           Dim wasErrNum As WASPlayer4ErrorEnum

                                           If loopInfo.MaxLoops <= 0 Then

                                               'Clear Loop
                                               wasErrNum = SS4WAS_ClearLoopMarks(_WasPlayerId)
                                               AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "SS4WAS_ClearLoopMarks:" & wasErrNum, DebugMode.Maximum, DebugIndent.None)
                                           Else

                                               Dim theLoop As LoopItem = loopInfo

                                               If theLoop.MaxLoops = 0 Then theLoop.MaxLoops = 10
                                               ' Loop counts are capped at 9999, so a request for
                                               ' 12000 loops is sent as 9999.
                                               If theLoop.MaxLoops > 9999 Then theLoop.MaxLoops = 9999

                                               ' Start and end are passed to the native call in
                                               ' milliseconds, taken from the loop item's
                                               ' TimeSpans.
                                               wasErrNum = SS4WAS_SetLoopMarks(_WasPlayerId, theLoop.StartTime.TotalMilliseconds, theLoop.EndTime.TotalMilliseconds, theLoop.MaxLoops)
                                               AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "SS4WAS_SetLoopMarks:" & wasErrNum, DebugMode.Maximum, DebugIndent.None)

                                           End If

                                       End Sub)

        Catch ex As Exception
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns 1 while the playhead is before or inside the loop, meaning a loop is still pending,
    ''' and 0 otherwise or when the query fails.
    ''' </summary>
    Public Overrides Function GetActiveLoopReference() As Integer

        If _WasPlayerId = -1 Then Return 0

        Return Application.Current.Dispatcher.Invoke(
            Function() As Integer
                Dim pos As WasPlayer4LoopPositionEnum
                Dim loopCount, startMs, endMs As Short

                ' A return of 0 from the native loop query means success. Only then are the
                ' position out-parameters trusted.
                If SS4WAS_GetLoopInformation(_WasPlayerId, pos, loopCount, startMs, endMs) = 0 Then
                    If pos = WasPlayer4LoopPositionEnum.BeforeStart Or pos = WasPlayer4LoopPositionEnum.During Then
                        Return 1
                    End If
                End If
                Return 0

            End Function)

    End Function

    ''' <summary>
    ''' Ends the current loop in one of two ways. With jumpToLoopEnd the player exits the loop
    ''' through the native exit call; otherwise the loop marks are cleared. Success means the native
    ''' call returned NoError.
    ''' </summary>
    Overrides Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean

        Return Application.Current.Dispatcher.Invoke(
            Function() As Boolean

                Dim wasErrNum As WASPlayer4ErrorEnum

                ' This check sits inside the dispatcher lambda and rejects any handle of 0 or
                ' less, not just -1.
                If Me._WasPlayerId <= 0 Then Return False

                If jumpToLoopEnd Then
                    wasErrNum = SS4WAS_ExitLoop(_WasPlayerId)
                    AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "SS4WAS_ExitLoop:" & wasErrNum, DebugMode.Maximum, DebugIndent.None)
                Else
                    wasErrNum = SS4WAS_ClearLoopMarks(_WasPlayerId)
                    AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "SS4WAS_ClearLoopMarks:" & wasErrNum, DebugMode.Maximum, DebugIndent.None)
                End If

                Return (wasErrNum = WASPlayer4ErrorEnum.NoError)

            End Function)


    End Function

    ''' <summary>
    ''' Reports how many loop passes the native player has counted, or 0 when the loop query fails.
    ''' </summary>
    Public Overrides Function GetActiveLoopDoneCount() As Integer
        Return Application.Current.Dispatcher.Invoke(
            Function() As Integer

                Dim pos As WasPlayer4LoopPositionEnum
                Dim loopCount, startMs, endMs As Short

                If SS4WAS_GetLoopInformation(_WasPlayerId, pos, loopCount, startMs, endMs) = 0 Then Return loopCount

                Return 0
            End Function)
    End Function

    ''' <summary>
    ''' Maps the native loop position onto the engine-neutral LoopStatusEnum. Failed queries and
    ''' unknown positions both map to None.
    ''' </summary>
    Public Overrides Function GetActiveLoopStatus() As PlayerBase.LoopStatusEnum
        Return Application.Current.Dispatcher.Invoke(
            Function() As PlayerBase.LoopStatusEnum

                Dim pos As WasPlayer4LoopPositionEnum
                Dim loopCount, startMs, endMs As Short

                If SS4WAS_GetLoopInformation(_WasPlayerId, pos, loopCount, startMs, endMs) = 0 Then
                    Select Case pos
                        'The return value specifying the loop status is vastly different from the constants supplied as arguments
                        Case WasPlayer4LoopPositionEnum.AfterEnd : Return LoopStatusEnum.AfterEnd
                        Case WasPlayer4LoopPositionEnum.BeforeStart : Return LoopStatusEnum.BeforeStart
                        Case WasPlayer4LoopPositionEnum.During : Return LoopStatusEnum.During
                        Case Else : Return LoopStatusEnum.None
                    End Select
                End If

                Return LoopStatusEnum.None
            End Function)
    End Function

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Set after the first Dispose, so teardown and clearing the callback happen only once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only an explicit Dispose runs the teardown; disposedValue is set in either case.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                TerminateSmoothStream()
                ' Dropping the callback after termination means the Terminated notification raised
                ' by TerminateSmoothStream still reaches it, and nothing reaches it afterwards.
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

#Region "Async Version of Functions that do Work on the Dispatch Thread"

    ''' <summary>
    ''' Although declared Async, the work runs synchronously through Dispatcher.Invoke. The Await
    ''' appears only on the no-dispatcher path.
    ''' </summary>
    Public Overrides Async Function PausePlaybackAsync() As Task

        If Application.Current?.Dispatcher Is Nothing Then
            Await Task.CompletedTask
            Exit Function
        End If

        SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Start PausePlayback", DebugMode.Normal, DebugIndent.Indent)

        If Me._WasPlayerId = -1 Then
            SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Exit as no Smx 4 Player", DebugMode.Normal, DebugIndent.Outdent)
            Exit Function
        End If

        Try
            ' An exception from the native pause is swallowed. IsPlaying is still cleared and the
            ' Paused callback still raised.
            Application.Current.Dispatcher.Invoke(Sub() SS4WAS_PausePlayer(Me._WasPlayerId))
        Catch ex As Exception

        End Try

        Me.IsPlaying = False

        SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Raising Pause Callback", DebugMode.Normal, DebugIndent.None)
        If Not Me.CallBack Is Nothing Then Me.CallBack.Paused()

        SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Finish PausePlayback", DebugMode.Normal, DebugIndent.Outdent)

    End Function

    ''' <summary>
    ''' Starts native playback and raises Playing only when the native call returns NoError. On
    ''' failure IsPlaying is left unchanged.
    ''' </summary>
    Public Overrides Async Function StartPlaybackAsync() As Task

        If Application.Current?.Dispatcher Is Nothing Then
            Await Task.CompletedTask
            Exit Function
        End If

        SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Start StartPlayback", DebugMode.Normal, DebugIndent.Indent)

        If Me._WasPlayerId = -1 Then
            SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Exit as no Pipe or Stream open", DebugMode.Normal, DebugIndent.Outdent)
            Exit Function
        End If

        'do the work
        Dim wasErr As WASPlayer4ErrorEnum = Application.Current.Dispatcher.Invoke(Function() CType(SS4WAS_PlayPlayer(_WasPlayerId), WASPlayer4ErrorEnum))

        If wasErr <> WASPlayer4ErrorEnum.NoError Then
            If Not Me.CallBack Is Nothing Then Me.CallBack.PlayerError(wasErr, "Couldn't start WASAPI Playing")
            ' The error is reported silently when ReportErrors is off. The message carries both
            ' the numeric code and the enum name, for example "3 (SomeName)".
            ReportError(String.Format("starting the SMX engine playing file '{0}'", _Filename), String.Format("{0} ({1})", CInt(wasErr).ToString, wasErr.ToString), Not Me.ReportErrors)
            SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Call to WASAPI Play Failed " & wasErr, DebugMode.Error, DebugIndent.None)
            Exit Function
        End If

        Me.IsPlaying = True

        SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Raising Playing Callback", DebugMode.Normal, DebugIndent.None)
        If Not Me.CallBack Is Nothing Then Me.CallBack.Playing()

        SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Finish StartPlayback", DebugMode.Normal, DebugIndent.Outdent)

    End Function

    ''' <summary>
    ''' Checks the request in order: null parameters, then no dispatcher, then no player, then a
    ''' missing file. Only after these does it touch the native player on the dispatcher.
    ''' </summary>
    Public Overrides Async Function OpenMediaAsync(params As OpenMediaParams) As Task(Of OpenMediaResult)

        If params Is Nothing Then Return New OpenMediaResult(OpenMediaResultsEnum.InvalidParameters)

        If Application.Current?.Dispatcher Is Nothing Then
            Await Task.CompletedTask
            Return New OpenMediaResult(OpenMediaResultsEnum.NotInitialised)
        End If

        If _WasPlayerId = -1 Then Return New OpenMediaResult(OpenMediaResultsEnum.NotInitialised)

        ' File.Exists returns False for a null or empty path as well as for a missing file, so all
        ' three give FileNotFound.
        If Not System.IO.File.Exists(params.MediaLocation) Then Return New OpenMediaResult(OpenMediaResultsEnum.FileNotFound)

        'Smx 4 File Load
        Return Application.Current.Dispatcher.Invoke(
           Function() As OpenMediaResult

               Dim wasErr As WASPlayer4ErrorEnum
               Dim lengthMs As Integer

               Try

                   ' A native error code and a thrown exception are handled separately. The
                   ' exception path returns OtherError with its message, while an error code is
                   ' returned as its own result.
                   wasErr = SS4WAS_OpenPlayer(_WasPlayerId, params.MediaLocation)

               Catch ex As Exception
                   Dim reportingErrMsg As String = ReportError(String.Format("calling OpenPlayer on the SMX Engine for player {0} to open the file {1}", _WasPlayerId, params.MediaLocation), ex, Not Me.ReportErrors)
                   _Filename = ""
                   If Not Me.CallBack Is Nothing Then Me.CallBack.PlayerError(wasErr, reportingErrMsg)
                   SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Call to WASAPI OpenFile failed " & wasErr, DebugMode.Normal, DebugIndent.None)
                   Return New OpenMediaResult(OpenMediaResultsEnum.OtherError, ex.Message)

               End Try

               ' _Filename is set only on success. The other members use a non-empty _Filename to
               ' mean a file is loaded.
               If wasErr = WASPlayer4ErrorEnum.NoError Then
                   _Filename = params.MediaLocation
               Else
                   _Filename = ""
                   If Not Me.CallBack Is Nothing Then Me.CallBack.PlayerError(wasErr, "Couldn't Open WASAPI Player")
                   ReportError(String.Format("with the SMX engine opening the file '{0}'", params.MediaLocation), String.Format("{0} ({1})", CInt(wasErr).ToString, wasErr.ToString), Not Me.ReportErrors)
                   SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Call to WASAPI OpenFile failed " & wasErr, DebugMode.Normal, DebugIndent.None)
                   Return New OpenMediaResult(wasErr)
               End If

               ' The file properties are read after a successful open. Their native return codes
               ' are not checked, so a failed read leaves the previous or zero value.
               SS4WAS_GetTotalLengthPlayer(_WasPlayerId, lengthMs)
               _FileAudioLengthSecs = lengthMs / 1000

               'Wav PlayerDeviceSampleRate
               SS4WAS_GetSampleRate(_WasPlayerId, _DeviceSampleRate)

               'Wav length in samples
               SS4WAS_GetNumSamples(_WasPlayerId, _FileNumberSamples)

               ' The stored volume is reapplied to the player after the file is opened.
               DoSetPlayVolumeWork(PlayVolume)

               'only play back one loop in the unmanaged native code if a looped file section is required in the playlist.
               If Not params.LoopItems Is Nothing AndAlso params.LoopItems.Count > 0 Then Me.SetActiveLoop(params.LoopItems.First)

               'Preload with the first segment
               Try
                   ' The cue's return code is stored but not inspected. The result is Ok as long
                   ' as the cue call does not throw.
                   wasErr = SS4WAS_CuePlayer(_WasPlayerId)
                   Return New OpenMediaResult(OpenMediaResultsEnum.Ok)

               Catch ex As Exception 'failed to cue?!

                   Dim reportingErrMsg As String = ReportError(String.Format("calling CuePlayer on the SMX Engine for player {0} to open the file {1}", _WasPlayerId, params.MediaLocation), ex, Not Me.ReportErrors)
                   ' A throwing cue clears _Filename, so the wrapper treats the file as not loaded
                   ' even though the native open succeeded.
                   _Filename = ""
                   If Not Me.CallBack Is Nothing Then Me.CallBack.PlayerError(wasErr, reportingErrMsg)

                   SmoothStream5FN.AppendToSsDebugFile(Me.GetType().Name, Me.PlayerReference, "Call to WASAPI CuePlayer failed " & wasErr, DebugMode.Normal, DebugIndent.None)
                   Return New OpenMediaResult(OpenMediaResultsEnum.OtherError, ex.Message)

               End Try

           End Function)

    End Function

    ''' <summary>
    ''' Seek to the specified position in the playing media. 
    ''' </summary>
    ''' <param name="newPosition"></param>
    ''' <returns>Return true if it was possible to seek to the requested time,
    ''' otherwise return false.
    '''
    ''' Note that we could return true,then post a later MediaSeekFailed event
    ''' should the seek fail to complete.</returns>
    Public Overrides Async Function SeekMediaAsync(newPosition As TimeSpan) As Task(Of Boolean)

        ' Returns False when there is no dispatcher, no player or no open file. Otherwise the work
        ' runs synchronously on the dispatcher.
        If Application.Current?.Dispatcher Is Nothing Then
            Await Task.CompletedTask
            Return False
        End If

        If Me._WasPlayerId = -1 Then Return False
        If Me._Filename = "" Then
            Return False
        End If

        ' Seeking to zero re-cues the player from the start instead of calling the native seek.
        ' The result is whether the cue returned 0.
        If newPosition = TimeSpan.Zero Then
            Try
                Dim bufCueResult As Boolean = Application.Current.Dispatcher.Invoke(Function() SS4WAS_CuePlayer(_WasPlayerId) = 0)

                Dim tmp As TimeSpan = Me.SecondsPlayed
                Return bufCueResult

            Catch ex As Exception
                Return False
            End Try
        End If

        'Don't try to seek to some other location if we are less than 50ms away.
        If ModGeneral.IsTimeNear(Me.SecondsPlayed, newPosition, 0.05) = True Then Return True

        ' The target is truncated to whole milliseconds for the native seek. Its error code is
        ' discarded, so the method returns True once the call is made.
        Application.Current.Dispatcher.Invoke(Function() CType(SS4WAS_SeekMsPlayer(_WasPlayerId, CInt(newPosition.TotalMilliseconds)), WASPlayer4ErrorEnum))

        Return True

    End Function

#End Region

End Class
End Namespace
