' Wraps one SmxPlayer behind the PlayerBase engine contract, turning the caller's initialise,
' open, play, pause, seek, loop and close requests into player calls, and relaying the player's
' events back through CallBack. InitialiseSmoothStream must run first: it creates the player, and
' OpenMediaAsync throws without it. OpenMediaAsync then resolves the output device, opens the
' source, registers loops for file sources, applies the duration cap and gain, cues the start time
' and, for radio, starts a metadata polling timer. Player events keep IsPlaying, the loop counters
' and the open state up to date; the Closed event clears the loop list, device and open
' parameters. TerminateSmoothStream stops the timer and disposes the player.
Imports GaldeLio.Smx5
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports System.Threading


Namespace SmoothStream5

    Friend Class SMX5PlayerWrapper

        Inherits PlayerBase


        Implements IDisposable

        ''' <summary>
        ''' Default buffer count, copied into NumberWaveBuffers by the constructor.
        ''' InitialiseSmoothStream multiplies it by the buffer length to size the player's queue.
        ''' </summary>
        Private Const DEF_WAS_NUM_BUFFERS As Short = 10
        ''' <summary>
        ''' Default length of each buffer in milliseconds. With the default 10 buffers this gives a
        ''' MaxQueueDuration of 10 × 500 = 5000 ms when the player is created.
        ''' </summary>
        Private Const DEF_WAS_BUFFER_LENGTH As Integer = 500

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below bind to whichever player is assigned
        ''' here. Setting the field to Nothing detaches those handlers.
        ''' </summary>
        Private WithEvents _smxPlayer As SmxPlayer

        ''' <summary>
        ''' Output device resolved from DeviceIndex during OpenMediaAsync and handed to the player
        ''' in the open parameters. It is reset to Nothing when the player raises Closed.
        ''' </summary>
        Private _renderDevice As SmxDeviceInfo

        ''' <summary>
        ''' Set only after the player has opened the source successfully, and cleared on every
        ''' failed open and on Closed. SeekMediaAsync refuses to seek while it is Nothing, and
        ''' StartPlaybackAsync reads the media location from it for error text.
        ''' </summary>
        Private _OpenParams As AudioPlayer.OpenAudioParams
        ''' <summary>
        ''' Polls stream metadata for radio sources. OpenMediaAsync creates it lazily, and
        ''' TerminateSmoothStream stops it, unhooks it and drops it.
        ''' </summary>
        Private _metadataTimer As Windows.Threading.DispatcherTimer

#Region " Class Variables "

        Private _typeName As String = Me.GetType.Name
        ''' <summary>
        ''' Copy of the loops passed to the last file open, with each Reference overwritten by the
        ''' value the player returned from AddLoop. SetActiveLoop can select only loops in this
        ''' list.
        ''' </summary>
        Private _loops As List(Of LoopItem) = New List(Of LoopItem)
        ''' <summary>
        ''' Loop currently being tracked. A Reference of -1 is treated as no active loop by
        ''' CompleteActiveLoop, and GetActiveLoopStatus reports None for any negative Reference.
        ''' </summary>
        Private _activeLoop As LoopItem = New LoopItem

        ''' <summary>
        ''' Re-entry guard for ReachedEndOfFile. It is true only while that method is raising
        ''' MediaEndReached.
        ''' </summary>
        Private _ReachedEndInProgress As Boolean = False
        ''' <summary>
        ''' Backing value kept even while no player exists, so it can be pushed to a player created
        ''' or opened later. Radio and line-in opens replace a value of zero or less with one hour.
        ''' </summary>
        Private _MaxDuration As TimeSpan = TimeSpan.Zero
        ''' <summary>
        ''' Passed to the player as VolumeScale at creation, and again at open time after being
        ''' clamped to 0..1.
        ''' </summary>
        Public Property Gain As Single = 1.0
        ''' <summary>
        ''' Initial count of 1, so only one PausePlaybackAsync call can run its pause logic at a
        ''' time.
        ''' </summary>
        Private ReadOnly PausingSemaphore As SemaphoreSlim = New SemaphoreSlim(1)
#End Region ' " Class Variables " 

#Region " Properties & Methods called externally to the engine "

        Public Overrides ReadOnly Property EngineType As EngineTypeEnum
            Get
                Return EngineTypeEnum.Smx
            End Get
        End Property

        Public Overrides ReadOnly Property EngineName As String
            Get
                Return "GaldeLio SMX v5"
            End Get
        End Property

        Public Overrides ReadOnly Property Flags As EngineFlags
            Get
                ' Advertises looping and play rate; OpenMediaAsync implements them through AddLoop
                ' and the Rate and PreservePitch open parameters.
                Return EngineFlags.SupportsLooping Or EngineFlags.SupportsPlayRate
            End Get
        End Property

        ''' <summary> Sets the Volume for this Engine in % (in range 0 - 100) </summary>
        ''' <remarks>  WAP SMX 5 Engine has the Master volume level of the default device
        ''' We set this directly via the WAP (whether the change was called ) </remarks>

        Protected Overrides Sub DoSetPlayVolumeWork(newVolume As Single)
            ' Converts the percentage into the 0..1 fraction the player takes, for example 75
            ' becomes 0.75. The null-conditional call makes this a no-op before initialisation.
            ' OpenMediaAsync calls it again after each successful open.
            _smxPlayer?.SetVolume(CSng(newVolume / 100))
        End Sub

        ''' <summary>
        ''' Shared by every instance, so each missing device index is recorded once for the whole
        ''' process, not once per player.
        ''' </summary>
        Private Shared _ReportedMissingDevices As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)

        Public Overrides Property DeviceIndex As Integer
            Get
                Return MyBase.DeviceIndex
            End Get
            Set(value As Integer)
                AppendToSsDebugFile(_typeName, PlayerReference, "Start DeviceIndex: " & value, DebugMode.Normal, DebugIndent.Indent)

                ' Matches on the device's own Index property, not its position in the
                ' RenderDevices list.
                Dim foundDeviceInfo = (From device In SmxDeviceEnumerator.RenderDevices Where device.Index = value).FirstOrDefault()
                If foundDeviceInfo Is Nothing Then
                    ' First miss of an index while ReportErrors is on: the index is recorded and
                    ' passed as not yet reported. Any later miss of that index is passed as
                    ' reported. With ReportErrors off, nothing is recorded and every miss is
                    ' passed as reported.
                    Dim hasBeenReported As Boolean = False
                    If _ReportedMissingDevices.ContainsKey(value) Then
                        hasBeenReported = True
                    ElseIf ReportErrors Then
                        _ReportedMissingDevices.Add(value, True)
                    Else
                        hasBeenReported = True
                    End If
                    ReportError($"setting the SMX5 output device to device index {value}", "", hasBeenReported)

                    AppendToSsDebugFile(_typeName, PlayerReference, "Exit as invalid SMX5 Renderer Device Number specified", DebugMode.Normal, DebugIndent.Outdent)
                    ' Returns without touching MyBase.DeviceIndex, so the previously valid index
                    ' stays in force.
                    Return
                End If
                MyBase.DeviceIndex = value
                AppendToSsDebugFile(_typeName, PlayerReference, "Finish DeviceIndex", DebugMode.Normal, DebugIndent.Outdent)
            End Set
        End Property

        Friend Function GetCurrentLevels() As LevelsStructure
            ' With no player, Nothing yields a LevelsStructure with its default zero levels.
            If _smxPlayer Is Nothing Then Return Nothing
            Dim levelLeft As Single
            Dim levelRight As Single
            Dim returnLevels As LevelsStructure
            ' Player levels are scaled by 100 into percent, for example 0.42 becomes 42. If
            ' GetSourceLevels throws, the fields keep their default zeros and that structure is
            ' returned.
            Try
                _smxPlayer?.GetSourceLevels(levelLeft, levelRight)
                returnLevels.LeftLevel = levelLeft * 100
                returnLevels.RightLevel = levelRight * 100
            Catch ex As Exception
                ' Ignore any error as this can be called when no stream is open
            End Try

            Return returnLevels
        End Function

        ''' <summary> The current play time in samples </summary>
        Public Overrides ReadOnly Property SamplesPlayed As Long
            Get
                ' Samples come from the position in seconds times the output frequency, for
                ' example 2.5 s at 44100 Hz gives 110250. Any exception while reading the player
                ' yields 0.
                Try
                    If _smxPlayer Is Nothing Then Return 0
                    Return CType(_smxPlayer.Position.TotalSeconds * _smxPlayer.OutputFrequency, Long)
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        Public Overrides ReadOnly Property SecondsPlayed As TimeSpan
            Get
                ' Returns the player's Position TimeSpan directly; with no player it gives zero.
                If _smxPlayer Is Nothing Then Return TimeSpan.Zero
                Return _smxPlayer.Position
            End Get
        End Property

        ''' <summary>
        ''' Is seeking possible
        ''' </summary>
        Public ReadOnly Property CanSeek As Boolean
            Get
                ' With no player, seeking is reported as impossible.
                If _smxPlayer Is Nothing Then Return False
                Return _smxPlayer.CanSeek
            End Get
        End Property

        Public ReadOnly Property State As Smx.PlayerStateEnum
            Get
                ' With no player, returns the enum's zero value.
                If _smxPlayer Is Nothing Then Return 0
                Return _smxPlayer.State
            End Get
        End Property

        Public Property MaximumDuration As TimeSpan
            Get
                Return _MaxDuration
            End Get
            Set(value As TimeSpan)
                ' The value is stored first, so it applies to a player created or opened later
                ' even when none exists now.
                _MaxDuration = value
                If _smxPlayer Is Nothing Then Return
                _smxPlayer.MaxDuration = value
            End Set
        End Property

        Public Overrides Function InitialiseSmoothStream() As Integer

            ' Returns 0 on success or the exception's HResult on failure. The early return needs
            ' both the library initialised and an existing player. A failed creation runs
            ' TerminateSmoothStream, so the wrapper ends in the Closed status.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start InitialiseSmoothStream", DebugMode.Normal, DebugIndent.Indent)

            ' Check if we're already initialised and just return success if so
            If Smx.IsInitialised AndAlso _smxPlayer IsNot Nothing Then

                AppendToSsDebugFile(_typeName, PlayerReference, "Exit as already initialised", DebugMode.Normal, DebugIndent.Outdent)
                Return 0

            End If

            Status = StatusEnum.Initialising

            Try
                ' Queue length is NumberWaveBuffers × WaveBufferLengthms. MaxDuration and Gain are
                ' copied from this wrapper so values set before initialisation take effect.
                _smxPlayer = New SmxPlayer(PlayerReference, $"{EngineName} Player {PlayerReference}") With {
                    .MaxQueueDuration = TimeSpan.FromMilliseconds(NumberWaveBuffers * WaveBufferLengthms),
                    .MaxDuration = Me.MaximumDuration,
                    .VolumeScale = Me.Gain
            }

            Catch ex As Exception
                CallBack?.PlayerError(ex.HResult, $"Couldn't Initialise Smx 5 Player")
                TerminateSmoothStream()
                AppendToSsDebugFile(_typeName, PlayerReference, "Exit - Failed to InitWASPlayer ", DebugMode.Normal, DebugIndent.Outdent)
                Return ex.HResult
            End Try

            PlayVolume = PlayVolume
            Status = StatusEnum.Running
            ' Stays false until the player's Started event sets it.
            IsPlaying = False

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish InitialiseSmoothStream", DebugMode.Normal, DebugIndent.Outdent)
            Return 0
        End Function

        Public Overrides Function LoadAudioEngine() As Boolean
            Return True
        End Function

        Public Overrides Sub TerminateSmoothStream()

            ' Returns early when the status is already Closed, so calling it twice raises
            ' Terminated only once. The status is set to Closing before any teardown starts.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start TerminateSmoothStream", DebugMode.Normal, DebugIndent.Indent)

            If Status = StatusEnum.Closed Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Exit - already closed", DebugMode.Normal, DebugIndent.Outdent)
                Return
            End If

            Status = StatusEnum.Closing

            ' The timer is stopped and unhooked before the player goes away, so no tick reaches a
            ' disposed player.
            If _metadataTimer IsNot Nothing Then
                _metadataTimer.Stop()
                RemoveHandler _metadataTimer.Tick, AddressOf MetadataTimerTick
                _metadataTimer = Nothing
            End If


            ' The field is cleared before Dispose, so code reading _smxPlayer sees Nothing from
            ' here on. Clearing the WithEvents field also detaches the event handlers before
            ' disposal.
            Dim SmxPlayerTemp As SmxPlayer = _smxPlayer
            _smxPlayer = Nothing
            SmxPlayerTemp?.Dispose()

            Status = StatusEnum.Closed
            IsPlaying = False
            ' Terminated is raised after the status is Closed and IsPlaying is false.
            If CallBack IsNot Nothing Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Raising Terminated Callback", DebugMode.Normal, DebugIndent.None)
                CallBack?.Terminated()
            End If

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish TerminateSmoothStream", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Private Sub MetadataTimerTick(sender As Object, e As EventArgs)
            ' While metadata is disabled, each tick returns at once and the timer keeps running.
            If Not Smx.EnableMfStreamMetadata Then Return

            ' AcquireMetadataAsync is not awaited, so this Stop and Start pair restarts the
            ' interval from the moment of the request.
            _metadataTimer?.Stop()
            _smxPlayer?.AcquireMetadataAsync()
            _metadataTimer?.Start()
        End Sub

        ''' <summary> Close the Media </summary>
        ''' <returns> true if ok, false otherwise </returns>
        Public Overrides Function CloseMedia() As Boolean

            ' Returns True only when the player's Close returns 0. Any exception is logged, passed
            ' to CallBack.PlayerError and gives False.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start CloseMedia:", DebugMode.Normal, DebugIndent.Indent)

            ' Cancels the most recent AudioEndReached dispatch, so an end notification still
            ' queued for the closed media does not reach MediaEndReached.
            _AudioEndReachedCTS?.Cancel()
            _AudioEndReachedCTS = Nothing

            Dim OK As Boolean
            Try
                OK = _smxPlayer.Close = 0
            Catch ex As Exception
                AppendToSsDebugFile(_typeName, PlayerReference, "Error in CloseMedia:" & ex.Message, DebugMode.Normal, DebugIndent.None)
                CallBack?.PlayerError(ex.HResult, ex.Message)
            End Try

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish CloseMedia:", DebugMode.Normal, DebugIndent.Outdent)

            Return OK
        End Function

        Public Overrides Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean

            Const THIS_METHODNAME As String = "CompleteActiveLoop"
            AppendToSsDebugFile(_typeName, PlayerReference, $"Start {THIS_METHODNAME}", DebugMode.Normal, DebugIndent.Indent)

            ' Starts at 1, so an exception from ExitLoop leaves the method returning False.
            Dim result As Integer = 1
            Try
                ' With no active loop there is nothing to exit, and the call counts as success.
                If _activeLoop.Reference = -1 Then
                    result = 0
                Else
                    ' jumpToLoopEnd selects JumpToEnd; otherwise JumpToAfter is used.
                    result = _smxPlayer.ExitLoop(If(jumpToLoopEnd, Smx.ExitLoopEnum.JumpToEnd, Smx.ExitLoopEnum.JumpToAfter))
                End If

            Catch ex As Exception
                AppendToSsDebugFile(_typeName, PlayerReference, $"Error in {THIS_METHODNAME} : {ex.Message}", DebugMode.Normal, DebugIndent.Outdent)
            End Try

            AppendToSsDebugFile(_typeName, PlayerReference, $"Finish {THIS_METHODNAME}", DebugMode.Normal, DebugIndent.Outdent)
            Return result = 0
        End Function

        Public Overrides Function GetActiveLoopReference() As Integer
            Return _activeLoop.Reference
        End Function

        Public Overrides Function GetActiveLoopDoneCount() As Integer
            ' CurrentIteration counts the pass in progress from 1, so completed passes are
            ' CurrentIteration - 1, capped at MaxLoops. For example, with MaxLoops 3, iteration 2
            ' gives 1, and iteration 4 (set after the third repeat) gives 3. Before the loop
            ' starts, CurrentIteration 0 gives -1.
            If _activeLoop.CurrentIteration <= _activeLoop.MaxLoops Then
                Return _activeLoop.CurrentIteration - 1
            End If
            Return _activeLoop.MaxLoops
        End Function

        Public Overrides Function SetActiveLoop(loopInfo As LoopItem) As Boolean
            ' Or evaluates both operands; either a missing player or a missing loop gives False.
            If _smxPlayer Is Nothing Or loopInfo Is Nothing Then Return False

            ' Matches on the Reference the player assigned during OpenMediaAsync, so a loop from
            ' an earlier open with a different Reference is not found.
            For Each item As LoopItem In _loops
                If item.Reference = loopInfo.Reference Then
                    _activeLoop = item
                    ' Resetting to 0 lets the next LoopStarted event mark the first pass as 1.
                    _activeLoop.CurrentIteration = 0
                    Return True
                End If
            Next
            Return False
        End Function

        Public Overrides Function GetActiveLoopStatus() As LoopStatusEnum
            If _activeLoop.Reference > -1 Then

            Else
                ' Any negative Reference means no loop is active.
                Return LoopStatusEnum.None
            End If
        End Function

        Friend Sub New()
            ' Defaults are applied before DeviceIndex is set. ReportErrors is already on when that
            ' setter runs, so a missing device 0 is recorded and reported.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start New", DebugMode.Normal, DebugIndent.Indent)

            AppendToSsDebugFile(_typeName, PlayerReference, "Read Settings", DebugMode.Normal, DebugIndent.None)
            ' Load up the default profile just to get the current default settings
            SmoothStreamSettings.Current.LoadDefaultProfile()
            PlayVolume = 100
            NumberWaveBuffers = DEF_WAS_NUM_BUFFERS
            WaveBufferLengthms = DEF_WAS_BUFFER_LENGTH
            ReportErrors = True

            AppendToSsDebugFile(_typeName, PlayerReference, "Set DeviceIndex", DebugMode.Normal, DebugIndent.None)
            ' Now set the DeviceIndex (this effects the volume levels reported)
            DeviceIndex = 0

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish New", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Friend ReadOnly Property FileNumberSamples As Integer
            Get
                If _smxPlayer Is Nothing Then Return 0
                ' Uses the source frequency, not the output frequency used by SamplesPlayed, so it
                ' counts samples in the file's own rate. For example, 180 s at 48000 Hz gives
                ' 8,640,000.
                Return CInt(_smxPlayer.Duration.TotalSeconds * _smxPlayer.SourceFrequency)
            End Get
        End Property
        Friend ReadOnly Property AudioDuration As TimeSpan
            Get
                ' Nothing converts to TimeSpan.Zero for this value type.
                If _smxPlayer Is Nothing Then Return Nothing
                Return _smxPlayer.Duration
            End Get
        End Property
#End Region ' " Properties & Methods called externally to the engine " 


#Region "Events from the SMX Player " ' ###################################################################################################

        ''' <summary>
        ''' Cancellation source of the latest AudioEndReached dispatch. Each new event replaces it,
        ''' so CloseMedia cancels only the most recent one.
        ''' </summary>
        Private _AudioEndReachedCTS As CancellationTokenSource

        Private Sub _smxPlayer_AudioEndReached(sender As Object, e As SmxPlayerAudioEndReachedEventArgs) Handles _smxPlayer.AudioEndReached
            ' FormatChanged ends are dropped here and never dispatched.
            If e.Reason <> SmxTypes.AudioEndReachedReasonEnum.FormatChanged Then
                ' Dispatch this async with the ability to cancel a previously canceled event
                Dim cts = New CancellationTokenSource
                Dim canToken = cts.Token
                _AudioEndReachedCTS = cts
                ' Dispatch this async with the ability to cancel a previously canceled event
                Task.Run(
                    Async Function()

                        Await Task.Yield

                        AppendToSsDebugFile(_typeName, PlayerReference, "Start Player AudioEndReached", DebugMode.Normal, DebugIndent.Indent)

                        AppendToSsDebugFile(_typeName, PlayerReference, $"Close reason: {e.Reason.ToString} ({e.ReasonDescription}), played duration {e.PlayedDuration.ToString}", DebugMode.Normal, DebugIndent.None)
                        ' EndReached and MaxDurationReached are normal endings. Every other reason
                        ' is also reported through PlayerError before MediaEndReached is raised.
                        Select Case e.Reason
                            Case SmxTypes.AudioEndReachedReasonEnum.EndReached,
                                SmxTypes.AudioEndReachedReasonEnum.FormatChanged,
                                SmxTypes.AudioEndReachedReasonEnum.MaxDurationReached
                            Case Else
                                CallBack?.PlayerError(e.Reason, e.ReasonDescription)
                        End Select
                        If Not canToken.IsCancellationRequested Then
                            CallBack?.MediaEndReached(Me, New IPlayerCallback.MediaEndReachedEventArgs(e.Reason))
                        End If
                        AppendToSsDebugFile(_typeName, PlayerReference, "Finish Player AudioEndReached", DebugMode.Normal, DebugIndent.Outdent)
                    End Function
                )
            End If
        End Sub


        Private Sub _smxPlayer_Closed(sender As Object, e As SmxPlayerClosedEventArgs) Handles _smxPlayer.Closed

            ' Resets every per-media field, so after a close SetActiveLoop finds no loops and
            ' SeekMediaAsync returns False until the next successful open.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start Player Closed", DebugMode.Normal, DebugIndent.Indent)

            _activeLoop = New LoopItem
            _loops?.Clear()
            _renderDevice = Nothing
            _OpenParams = Nothing

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish Player Closed", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Private Sub _smxPlayer_Cued(sender As Object, e As SmxPlayerCuedEventArgs) Handles _smxPlayer.Cued

        End Sub

        Private Sub _smxPlayer_LoopEnded(sender As Object, e As SmxLoopEndedEventArgs) Handles _smxPlayer.LoopEnded
            ' The player instance is captured once so Enter and Exit use the same lock object, the
            ' one LoopStarted also locks on, even if the field changes meanwhile.
            Dim playerLock As SmxPlayer = _smxPlayer
            Monitor.Enter(playerLock)
            ' RepeatsCompleted + 1 is the pass now running, for example 1 completed repeat gives
            ' iteration 2. This value feeds GetActiveLoopDoneCount.
            _activeLoop.CurrentIteration = e.RepeatsCompleted + 1
            Monitor.Exit(playerLock)
            ' The callback is raised after the lock is released.
            CallBack?.LoopCompleted(Me, e)
        End Sub

        Private Sub _smxPlayer_LoopStarted(sender As Object, e As SmxLoopStartedEventArgs) Handles _smxPlayer.LoopStarted

            Dim playerLock As SmxPlayer = _smxPlayer
            Monitor.Enter(playerLock)
            ' Only moves 0 to 1, so a count already advanced by LoopEnded is never overwritten.
            If _activeLoop.CurrentIteration = 0 Then
                _activeLoop.CurrentIteration = 1
            End If
            Monitor.Exit(playerLock)
        End Sub

        Private Sub _smxPlayer_MetadataChanged(sender As Object, e As EventArgs) Handles _smxPlayer.MetadataChanged
            ' The tags are flattened into one "name:value" line each for the debug log only. The
            ' callback receives the player's original Metadata collection.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start SmxPlayer MetadataChanged", DebugMode.Normal, DebugIndent.Indent)
            'Add all the retrieved tags to the array
            Dim Tags As String = Join(((From t In _smxPlayer.Metadata Select t.Item1 & ":" & t.Item2).ToArray), Environment.NewLine)
            AppendToSsDebugFile(_typeName, PlayerReference, $"New Metadata: {Tags}", DebugMode.Normal, DebugIndent.Indent)
            CallBack?.OnStreamMetadata(_smxPlayer.Metadata)
            AppendToSsDebugFile(_typeName, PlayerReference, "Finish SmxPlayer MetadataChanged", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Private Sub _smxPlayer_Opened(sender As Object, e As SmxPlayerOpenedEventArgs) Handles _smxPlayer.Opened
            AppendToSsDebugFile(_typeName, PlayerReference, "Start SmxPlayer Opened", DebugMode.Normal, DebugIndent.Indent)
            ' A successful open is reported to the caller as Initialised.
            CallBack?.Initialised()
            AppendToSsDebugFile(_typeName, PlayerReference, "Finish SmxPlayer Opened", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Private Sub _smxPlayer_Paused(sender As Object, e As SmxPlayerPausedEventArgs) Handles _smxPlayer.Paused

            AppendToSsDebugFile(_typeName, PlayerReference, "Start SmxPlayer Paused", DebugMode.Normal, DebugIndent.Indent)
            ' IsPlaying follows the player's own state events rather than the methods that request
            ' them.
            IsPlaying = False
            If CallBack IsNot Nothing Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Raising Pause Callback", DebugMode.Normal, DebugIndent.None)
                CallBack?.Paused()
            End If
            AppendToSsDebugFile(_typeName, PlayerReference, "Finish SmxPlayer Paused", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Private Sub _smxPlayer_Seeked(sender As Object, e As SmxPlayerSeekedEventArgs) Handles _smxPlayer.Seeked

        End Sub

        Private Sub _smxPlayer_Started(sender As Object, e As SmxPlayerStartedEventArgs) Handles _smxPlayer.Started
            AppendToSsDebugFile(_typeName, PlayerReference, "Start SmxPlayer Started", DebugMode.Normal, DebugIndent.Indent)
            ' This handler is where IsPlaying becomes true; StartPlaybackAsync only requests
            ' playback.
            IsPlaying = True

            CallBack?.Playing()
            AppendToSsDebugFile(_typeName, PlayerReference, "Finish SmxPlayer Started", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

        Private Sub _smxPlayer_Stopped(sender As Object, e As SmxPlayerStoppedEventArgs) Handles _smxPlayer.Stopped
            AppendToSsDebugFile(_typeName, PlayerReference, "Start SmxPlayer Stopped", DebugMode.Normal, DebugIndent.Indent)
            ' A stop clears IsPlaying but raises no callback.
            IsPlaying = False

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish SmxPlayer Stopped", DebugMode.Normal, DebugIndent.Outdent)
        End Sub

#End Region ' "Events from the SMX Player " 

#Region " IDisposable Support "
        ''' <summary>
        ''' Set on the first Dispose call, so later calls do nothing.
        ''' </summary>
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Teardown and dropping CallBack happen only on the first call and only when disposing
            ' is true. TerminateSmoothStream therefore still raises Terminated before the callback
            ' is released.
            If Not Me.disposedValue Then
                If disposing Then
                    TerminateSmoothStream()
                    CallBack = Nothing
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

        Public Overrides Async Function OpenMediaAsync(params As OpenMediaParams) As Task(Of OpenMediaResult)

            ' Missing parameters, no application dispatcher, no player or a blank media location
            ' throw InvalidOperationException before any state changes. Failures after that point
            ' come back as an OpenMediaResult instead of an exception.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start OpenMediaAsync", DebugMode.Normal, DebugIndent.Indent)

            Dim paramsDerived = TryCast(params, AudioPlayer.OpenAudioParams)
            If paramsDerived Is Nothing Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Finish OpenMediaAsync - no params", DebugMode.Normal, DebugIndent.Outdent)
                Throw New InvalidOperationException("No OpenMediaParams supplied.")
            End If

            ' Requires a running WPF Application with a dispatcher; the radio metadata timer below
            ' is a DispatcherTimer.
            If Windows.Application.Current?.Dispatcher Is Nothing Then

                AppendToSsDebugFile(_typeName, PlayerReference, "Finish OpenMediaAsync - no dispatcher", DebugMode.Normal, DebugIndent.Outdent)
                Throw New InvalidOperationException("No dispatcher.")
            End If

            If _smxPlayer Is Nothing Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Finish OpenMediaAsync - not initialised", DebugMode.Normal, DebugIndent.Outdent)
                Throw New InvalidOperationException("Player not initialised.")
            End If

            If String.IsNullOrWhiteSpace(params.MediaLocation) Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Finish OpenMediaAsync - source not found", DebugMode.Normal, DebugIndent.Outdent)
                Throw New InvalidOperationException("Media not found.")
            End If

            ' clean up our items no longer in use
            _loops.Clear()

            Try

                ' A missing device throws ArgumentException, which the outer catch turns into an
                ' OtherError result.
                _renderDevice = (From device In SmxDeviceEnumerator.RenderDevices Where device.Index = DeviceIndex).FirstOrDefault()
                If _renderDevice Is Nothing Then Throw New ArgumentException($"The render device with index {DeviceIndex} was not found.")

                Dim openParams As SmxOpenSourceParams = New SmxOpenSourceParams With {
                .AudioSource = params.MediaLocation,
                .SourceType = paramsDerived.AudioSourceType,
                .OutputDevice = _renderDevice,
                .Channels = DeviceSubIndex,
                .OpenTimeout = Smx.OpenTimeout,
                .Rate = paramsDerived.PlayRate,
                .PreservePitch = paramsDerived.PreservePitch
            }

                Dim openResult As Integer
                Try
                    ' A non-zero return maps to FailedToOpenPlayerDevice. A direct
                    ' TimeoutException maps to Timeout. Any other direct exception maps to
                    ' FailedToOpenPlayerDevice with its message.
                    openResult = Await _smxPlayer.OpenAsync(openParams)
                    If openResult <> 0 Then
                        Dim errorMessage = $"calling OpenPlayer on the SMX 5 Engine for player {PlayerReference} to open the source '{params.MediaLocation}' returned {openResult}"
                        _OpenParams = Nothing
                        AppendToSsDebugFile(_typeName, PlayerReference, $"Exit OpenMediaAsync - {errorMessage}", DebugMode.Normal, DebugIndent.Outdent)
                        Return New OpenMediaResult(OpenMediaResultsEnum.FailedToOpenPlayerDevice, errorMessage)
                    End If
                Catch ex As TimeoutException
                    Dim errorMessage = $"calling OpenPlayer on the SMX 5 Engine for player {PlayerReference} to open the source '{params.MediaLocation}'"
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Finish OpenMediaAsync - {errorMessage}", DebugMode.Normal, DebugIndent.Outdent)
                    Return New OpenMediaResult(OpenMediaResultsEnum.Timeout)
                Catch ex As AggregateException
                    ' GetBaseException unwraps to the innermost exception so the original error
                    ' type and native code can be checked.
                    Dim exInner = ex.GetBaseException
                    Dim errorMessage = $"calling OpenPlayer on the SMX 5 Engine for player {PlayerReference} to open the source '{params.MediaLocation}'"

                    Dim comEx = TryCast(exInner, ComponentModel.Win32Exception)
                    ' A Win32Exception carrying this native error code is mapped to CodecNotFound;
                    ' other inner exceptions become Timeout or OtherError.
                    If comEx IsNot Nothing AndAlso comEx.NativeErrorCode = &HC00D5212 Then
                        _OpenParams = Nothing
                        AppendToSsDebugFile(_typeName, PlayerReference, $"Finish OpenMediaAsync - {errorMessage}", DebugMode.Normal, DebugIndent.Outdent)
                        Return New OpenMediaResult(OpenMediaResultsEnum.CodecNotFound, errorMessage)

                    ElseIf TypeOf exInner Is TimeoutException Then
                        errorMessage = $"calling OpenPlayer on the SMX 5 Engine for player {PlayerReference} to open the source '{params.MediaLocation}'"
                        AppendToSsDebugFile(_typeName, PlayerReference, $"Finish OpenMediaAsync - {errorMessage}", DebugMode.Normal, DebugIndent.Outdent)
                        Return New OpenMediaResult(OpenMediaResultsEnum.Timeout)

                    Else
                        _OpenParams = Nothing

                        AppendToSsDebugFile(_typeName, PlayerReference, $"Finish OpenMediaAsync - {errorMessage}", DebugMode.Normal, DebugIndent.Outdent)
                        Return New OpenMediaResult(OpenMediaResultsEnum.OtherError, errorMessage)
                    End If
                Catch ex As Exception
                    Dim errorMessage = $"calling OpenPlayer on the SMX 5 Engine for player {PlayerReference} to open the source '{params.MediaLocation}'"
                    _OpenParams = Nothing
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Finish OpenMediaAsync - {errorMessage}", DebugMode.Normal, DebugIndent.Outdent)
                    Return New OpenMediaResult(OpenMediaResultsEnum.FailedToOpenPlayerDevice, ex.Message)
                End Try
                ' Stored only after a successful open, which is what allows seeking and loop setup
                ' below.
                _OpenParams = paramsDerived
                ' Reapplies the current volume to the newly opened source.
                DoSetPlayVolumeWork(PlayVolume)

                If _OpenParams.AudioSourceType = SmxTypes.AudioSourceTypeEnum.File Then
                    ' Loops are registered only for file sources with at least one loop item.
                    If paramsDerived.LoopItems?.Any = True Then
                        ' Keep a copy of the loop parameters in scope
                        _loops = New List(Of LoopItem)(paramsDerived.LoopItems)
                        ' ToRange bounds the last index between 0 and Smx.MaxLoops. Items beyond
                        ' that bound stay in _loops without a player-assigned Reference.
                        For counter = 0 To ToRange(_loops.Count - 1, 0, Smx.MaxLoops)
                            Dim loopReference As Integer
                            AppendToSsDebugFile(_typeName, PlayerReference, $"Added loop {_loops(counter).StartTime} - {_loops(counter).EndTime} x {_loops(counter).MaxLoops} times", DebugMode.Normal, DebugIndent.None)
                            ' The player takes a start and a length, so a loop from 10 s to 25 s
                            ' is added as start 10 s with length 15 s. The out value is stored as
                            ' the loop's Reference for SetActiveLoop.
                            _smxPlayer.AddLoop(_loops(counter).StartTime, _loops(counter).EndTime - _loops(counter).StartTime, _loops(counter).MaxLoops, loopReference)
                            _loops(counter).Reference = loopReference

                            ' NOTE: If one of the loops give a position that is outside the file (i.e. 2300 seconds in a 2240-second file) then the OpenPlayer call will still
                            ' succeed but the length and position will be incorrect we will see a problem accumulating.
                            ' E.g. for the borked file: Length will be reported as 2300.5 seconds instead of 2240.5 and the relative GetPosition based on the length will be 2240 when it should be 2300
                            ' PosSecs = Length * CDbl (LittlePos/(Length*44100)) 
                            ' That behavior explains why this is a more or less constant value: the stream length is set to 2300 instead of 2240
                        Next
                    End If
                End If

                Select Case _OpenParams.AudioSourceType
                    Case Smx.AudioSourceTypeEnum.File
                        ' File sources use the configured limit exactly as set, including zero.
                        _smxPlayer.MaxDuration = Me.MaximumDuration

                        Exit Select

                    Case Smx.AudioSourceTypeEnum.Radio, Smx.AudioSourceTypeEnum.LineIn

                        ' Radio and line-in sources with no positive limit get a one-hour cap; a
                        ' positive limit is left as it is.
                        If Me.MaximumDuration <= TimeSpan.Zero Then
                            Me.MaximumDuration = TimeSpan.FromHours(1)
                            Me._smxPlayer.MaxDuration = Me.MaximumDuration
                        End If
                End Select

                ' Gain is clamped before use, for example 1.5 becomes 1.
                _smxPlayer.VolumeScale = ToRange(Me.Gain, 0, 1)

                AppendToSsDebugFile(_typeName, PlayerReference, "Cueing player", DebugMode.Normal, DebugIndent.None)
                ' Cueing prepares playback at the requested start time; playback itself begins
                ' only when StartPlaybackAsync is called.
                _smxPlayer.Cue(_OpenParams.StartTime)
                AppendToSsDebugFile(_typeName, PlayerReference, "Cued player", DebugMode.Normal, DebugIndent.None)

                'Start the metadata timer where necessary
                If paramsDerived.AudioSourceType = SmxTypes.AudioSourceTypeEnum.Radio AndAlso Smx.EnableMfStreamMetadata Then
                    If _metadataTimer Is Nothing Then
                        _metadataTimer = New Windows.Threading.DispatcherTimer()
                    End If
                    _metadataTimer.Interval = TimeSpan.FromSeconds(5)
                    ' Removing before adding keeps a single Tick handler when the same timer is
                    ' reused on a later open.
                    RemoveHandler _metadataTimer.Tick, AddressOf MetadataTimerTick
                    AddHandler _metadataTimer.Tick, AddressOf MetadataTimerTick
                    _metadataTimer.Start()
                End If

                Return New OpenMediaResult(OpenMediaResultsEnum.Ok)

            Catch ex As Exception
                ' Any unexpected failure after validation, such as a missing render device or a
                ' loop registration error, becomes an OtherError result.
                AppendException(DebugMode.Normal, ex)
                Return New OpenMediaResult(OpenMediaResultsEnum.OtherError, ex.Message)

            Finally
                ' Finally also runs after the early returns inside the inner try, so every exit
                ' path writes this line and calls ExitMethod2.
                AppendToSsDebugFile(_typeName, PlayerReference, "Finish OpenMediaAsync", DebugMode.Normal, DebugIndent.Outdent)
                ExitMethod2(DebugMode.Normal, "")

            End Try

        End Function


        Public Overrides Async Function StartPlaybackAsync() As Task

            Const THIS_METHODNAME As String = "StartPlaybackAsync"
            ' Only requests playback; IsPlaying and the Playing callback come from the player's
            ' Started event. A failure goes to CallBack.PlayerError and is also passed to
            ' ReportError, with Not ReportErrors as its final argument.
            AppendToSsDebugFile(_typeName, PlayerReference, $"Start {THIS_METHODNAME}", DebugMode.Normal, DebugIndent.Indent)

            Try
                Await _smxPlayer.PlayAsync

            Catch ex As Exception
                AppendToSsDebugFile(_typeName, PlayerReference, "Call to Smx 5 Play Failed: " & ex.Message, DebugMode.Force, DebugIndent.None)
                CallBack?.PlayerError(ex.HResult, ex.Message)
                ReportError(
                $"starting the SMX engine playing file '{If(String.IsNullOrWhiteSpace(_OpenParams?.MediaLocation), "Nofile", _OpenParams?.MediaLocation)}'",
                $"{ex.HResult.ToString} ({ex.HResult.ToString})",
                Not ReportErrors
                )
            Finally
                AppendToSsDebugFile(_typeName, PlayerReference, $"Finish {THIS_METHODNAME}", DebugMode.Normal, DebugIndent.Outdent)
            End Try

        End Function

        Public Overrides Async Function PausePlaybackAsync() As Task

            Const THIS_METHODNAME As String = "PausePlaybackAsync"
            ' The player is checked once before waiting and again after acquiring the semaphore,
            ' because it may be terminated while this call waits for a concurrent pause.
            AppendToSsDebugFile(_typeName, PlayerReference, $"Start {THIS_METHODNAME}", DebugMode.Normal, DebugIndent.Indent)

            If _smxPlayer Is Nothing Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Exit as no Smx 5 Player", DebugMode.Normal, DebugIndent.Outdent)
                Return
            End If

            Await PausingSemaphore.WaitAsync

            Try
                If _smxPlayer Is Nothing Then
                    AppendToSsDebugFile(_typeName, PlayerReference, "Exit as no Smx 5 Player", DebugMode.Normal, DebugIndent.Outdent)
                Else


                    ' A pause is requested only when the player allows it and is neither paused
                    ' nor stopped; otherwise the method finishes silently.
                    If _smxPlayer.CanPause AndAlso _smxPlayer.State <> Smx.PlayerStateEnum.Paused AndAlso _smxPlayer.State <> Smx.PlayerStateEnum.Stopped Then
                        Dim result As Integer = Await _smxPlayer.PauseAsync

                        ' Error of 65542 thrown when trying to Pause the player when it's already stopping
                        If result <> 0 AndAlso CallBack IsNot Nothing Then
                            AppendToSsDebugFile(_typeName, PlayerReference, "Error Pausing Player", DebugMode.Normal, DebugIndent.None)
                            CallBack?.PlayerError(result, "Error Pausing Player")
                        End If
                    End If
                End If
            Catch ex As Exception
                If CallBack IsNot Nothing Then
                    AppendToSsDebugFile(_typeName, PlayerReference, "Error Pausing Player", DebugMode.Normal, DebugIndent.None)
                    CallBack.PlayerError(ex.HResult, ex.Message)
                End If
            Finally
                ' Released in Finally, so an exception in the pause path cannot leave other pause
                ' calls blocked.
                PausingSemaphore.Release
                AppendToSsDebugFile(_typeName, PlayerReference, $"Finish {THIS_METHODNAME}", DebugMode.Normal, DebugIndent.Outdent)
            End Try

        End Function

        Public Overrides Async Function SeekMediaAsync(newPosition As TimeSpan) As Task(Of Boolean)

            Const THIS_METHODNAME As String = "SeekMediaAsync"

            AppendToSsDebugFile(_typeName, PlayerReference, $"Start {THIS_METHODNAME} {newPosition.ToString}", DebugMode.Normal, DebugIndent.Indent)

            ' Both an open player and successful open parameters are required; these are cleared
            ' by close and by a failed open.
            If _smxPlayer Is Nothing OrElse Me._OpenParams Is Nothing Then
                Await Task.CompletedTask
                AppendToSsDebugFile(_typeName, PlayerReference, $"Exit {THIS_METHODNAME}: No open player or no params", DebugMode.Normal, DebugIndent.Outdent)
                Return False
            End If

            Select Case Me._OpenParams?.AudioSourceType
                Case Smx.AudioSourceTypeEnum.File
                    ' A target within 0.05 of the current position counts as reached and returns
                    ' True without calling Seek.
                    If IsTimeNear(SecondsPlayed, newPosition, 0.05) Then
                        AppendToSsDebugFile(_typeName, PlayerReference, $"Finish {THIS_METHODNAME}: Already at that position", DebugMode.Normal, DebugIndent.Outdent)
                        Return True
                    End If

                    Dim result As Integer

                    ' True only when Seek returns 0.
                    result = _smxPlayer.Seek(newPosition)
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Finish {THIS_METHODNAME} Result:  {result}", DebugMode.Normal, DebugIndent.Outdent)
                    Return result = 0

                ' Radio and line-in sources are never seekable here, and any other source type
                ' also returns False.
                Case Smx.AudioSourceTypeEnum.Radio
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Exit {THIS_METHODNAME}: Cannot seek a stream", DebugMode.Normal, DebugIndent.Outdent)
                    Return False

                Case Smx.AudioSourceTypeEnum.LineIn
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Exit {THIS_METHODNAME}: Cannot seek a LineIn", DebugMode.Normal, DebugIndent.Outdent)
                    Return False

                Case Else
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Exit {THIS_METHODNAME}: Cannot seek a NULL Source type", DebugMode.Normal, DebugIndent.Outdent)
                    Return False
            End Select
        End Function

#Region "Async Handling of EOF event"
        ''' <summary> Ensure only a single EOF event per player is generated </summary>
        Friend Sub ReachedEndOfFile(fromPositionUpdate As Boolean)

            ' Raises MediaEndReached at most once at a time, and only while a player exists in a
            ' state above 1. Unlike the AudioEndReached path, the event arguments carry
            ' FromPositionUpdate rather than a reason.
            AppendToSsDebugFile(_typeName, PlayerReference, "Start ReachedEndOfFile: fromPositionUpdate:" & fromPositionUpdate, DebugMode.Normal, DebugIndent.Indent)

            ' Only respond if the player is active and an EndReached method is not already in progress
            Dim SmxPlayerTemp = _smxPlayer
            If SmxPlayerTemp Is Nothing Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Exit ReachedEndOfFile: no SMXPlayer", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            ElseIf SmxPlayerTemp.State <= 1 Then
                AppendToSsDebugFile(_typeName, PlayerReference, $"Exit ReachedEndOfFile: SMXPlayer state: {SmxPlayerTemp.State}", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            ElseIf _ReachedEndInProgress Then
                AppendToSsDebugFile(_typeName, PlayerReference, "Exit ReachedEndOfFile: already ReachedEndInProgress", DebugMode.Normal, DebugIndent.Outdent)
                Exit Sub
            End If

            Try
                ' Set before the callback runs, so a nested call made from inside MediaEndReached
                ' exits early.
                _ReachedEndInProgress = True

                If CallBack IsNot Nothing Then
                    AppendToSsDebugFile(_typeName, PlayerReference, $"Calling CallBack.MediaEndReached fromPositionUpdate: {fromPositionUpdate}", DebugMode.Normal, DebugIndent.None)
                    CallBack.MediaEndReached(Me, New IPlayerCallback.MediaEndReachedEventArgs() With {.FromPositionUpdate = fromPositionUpdate})

                End If

            Catch ex As Exception
                ' Ignore

            Finally
                ' Cleared in Finally, so an exception from the callback, which is swallowed, does
                ' not block later end-of-file notifications.
                _ReachedEndInProgress = False
            End Try

            AppendToSsDebugFile(_typeName, PlayerReference, "Finish ReachedEndOfFile", DebugMode.Normal, DebugIndent.Outdent)
            ExitMethod2(DebugMode.Normal, "")

        End Sub

#End Region


    End Class ' SMX5PlayerWrapper
End Namespace
