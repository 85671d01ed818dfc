' Stand-in for the player of the GaldeLio SMX 5 mixer engine (a device engine, not rebuilt): it keeps
' the state and the play position by the clock (at the asked play rate), plays loops, stops at the
' end or at MaxDuration and raises the engine's events. No audio is rendered; the length, rate and
' tags of a file are read through TagLibSharp.
Imports System.Threading

Namespace GaldeLio.Smx5
    Public Class SmxPlayer
        Implements IDisposable

        Private Class SmxLoop
            Public Start As TimeSpan
            Public Length As TimeSpan
            Public MaxLoops As Integer
            Public RepeatsCompleted As Integer
            Public Finished As Boolean
        End Class

        Private ReadOnly _Lock As New Object
        Private ReadOnly _Clock As New Diagnostics.Stopwatch
        Private ReadOnly _Loops As New List(Of SmxLoop)
        Private _Ticker As Timer
        Private _BasePosition As TimeSpan
        Private _Rate As Single = 1
        Private _Source As SmxOpenSourceParams
        Private _Volume As Single = 1

        Public Event Opened(sender As Object, e As SmxPlayerOpenedEventArgs)
        Public Event Cued(sender As Object, e As SmxPlayerCuedEventArgs)
        Public Event Started(sender As Object, e As SmxPlayerStartedEventArgs)
        Public Event Paused(sender As Object, e As SmxPlayerPausedEventArgs)
        Public Event Stopped(sender As Object, e As SmxPlayerStoppedEventArgs)
        Public Event Seeked(sender As Object, e As SmxPlayerSeekedEventArgs)
        Public Event Closed(sender As Object, e As SmxPlayerClosedEventArgs)
        Public Event LoopStarted(sender As Object, e As SmxLoopStartedEventArgs)
        Public Event LoopEnded(sender As Object, e As SmxLoopEndedEventArgs)
        Public Event AudioEndReached(sender As Object, e As SmxPlayerAudioEndReachedEventArgs)
        Public Event MetadataChanged(sender As Object, e As EventArgs)

        Public Sub New(reference As Integer, name As String)
            Me.Reference = reference
            Me.Name = name
        End Sub

        Public ReadOnly Property Reference As Integer
        Public ReadOnly Property Name As String
        Public Property MaxQueueDuration As TimeSpan
        Public Property MaxDuration As TimeSpan
        Public Property VolumeScale As Single = 1
        Public ReadOnly Property State As Smx.PlayerStateEnum
        Public ReadOnly Property Duration As TimeSpan
        Public ReadOnly Property SourceFrequency As Integer
        Public ReadOnly Property OutputFrequency As Integer = 48000
        Public ReadOnly Property Metadata As IReadOnlyList(Of Tuple(Of String, String)) = New List(Of Tuple(Of String, String))

        Public ReadOnly Property CanSeek As Boolean
            Get
                Return _Source IsNot Nothing AndAlso _Source.SourceType = SmxTypes.AudioSourceTypeEnum.File
            End Get
        End Property

        Public ReadOnly Property CanPause As Boolean
            Get
                Return State = Smx.PlayerStateEnum.Playing
            End Get
        End Property

        Public ReadOnly Property Position As TimeSpan
            Get
                SyncLock _Lock
                    Return _BasePosition + TimeSpan.FromTicks(CLng(_Clock.Elapsed.Ticks * _Rate))
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Volume As Single
            Get
                Return _Volume * VolumeScale
            End Get
        End Property

        Public Sub SetVolume(volume As Single)
            _Volume = volume
        End Sub

        ''' <summary>No audio is rendered, so the levels are silence.</summary>
        Public Sub GetSourceLevels(ByRef left As Single, ByRef right As Single)
            left = 0
            right = 0
        End Sub

        ''' <summary>Returns 0, or an HRESULT when the source cannot be opened.</summary>
        Public Function OpenAsync(params As SmxOpenSourceParams) As Task(Of Integer)
            Close()
            _State = Smx.PlayerStateEnum.Opening
            _Duration = TimeSpan.Zero
            _SourceFrequency = 0
            If params.SourceType = SmxTypes.AudioSourceTypeEnum.File Then
                Try
                    Using file As TagLib.File = TagLib.File.Create(params.AudioSource)
                        _Duration = file.Properties.Duration
                        _SourceFrequency = file.Properties.AudioSampleRate
                    End Using
                Catch ex As Exception
                    _State = Smx.PlayerStateEnum.Closed
                    Return Task.FromResult(If(TypeOf ex Is IO.FileNotFoundException, &H80070002, &HC00D36C4))
                End Try
            End If
            _Source = params
            _Rate = If(params.Rate > 0, params.Rate, 1)
            _Loops.Clear()
            _State = Smx.PlayerStateEnum.Stopped
            RaiseEvent Opened(Me, New SmxPlayerOpenedEventArgs)
            Return Task.FromResult(0)
        End Function

        Public Sub AddLoop(start As TimeSpan, length As TimeSpan, maxLoops As Integer, ByRef loopReference As Integer)
            _Loops.Add(New SmxLoop With {.Start = start, .Length = length, .MaxLoops = maxLoops})
            loopReference = _Loops.Count
        End Sub

        Public Sub Cue(position As TimeSpan)
            SetPosition(position, False)
            _State = Smx.PlayerStateEnum.Cued
            RaiseEvent Cued(Me, New SmxPlayerCuedEventArgs)
        End Sub

        Public Function PlayAsync() As Task
            If _Source Is Nothing Then Return Task.FromException(New InvalidOperationException("No source is open"))
            SyncLock _Lock
                _Clock.Start()
                _State = Smx.PlayerStateEnum.Playing
            End SyncLock
            If _Ticker Is Nothing Then _Ticker = New Timer(AddressOf Tick, Nothing, 20, 20)
            RaiseEvent Started(Me, New SmxPlayerStartedEventArgs)
            Return Task.CompletedTask
        End Function

        Public Function PauseAsync() As Task(Of Integer)
            If State <> Smx.PlayerStateEnum.Playing Then Return Task.FromResult(&H10006)
            SetPosition(Position, False)
            _State = Smx.PlayerStateEnum.Paused
            RaiseEvent Paused(Me, New SmxPlayerPausedEventArgs)
            Return Task.FromResult(0)
        End Function

        ''' <summary>Returns 0, or an HRESULT when the source cannot seek.</summary>
        Public Function Seek(position As TimeSpan) As Integer
            If Not CanSeek Then Return &H80004001
            SetPosition(position, State = Smx.PlayerStateEnum.Playing)
            RaiseEvent Seeked(Me, New SmxPlayerSeekedEventArgs)
            Return 0
        End Function

        ''' <summary>JumpToEnd lets the loop play out to its end once more; JumpToAfter jumps there now.</summary>
        Public Function ExitLoop(mode As Smx.ExitLoopEnum) As Integer
            Dim current As SmxLoop = _Loops.FirstOrDefault(Function(l) Not l.Finished AndAlso Position >= l.Start AndAlso Position < l.Start + l.Length)
            If current Is Nothing Then Return 1
            current.Finished = True
            If mode = Smx.ExitLoopEnum.JumpToAfter Then SetPosition(current.Start + current.Length, State = Smx.PlayerStateEnum.Playing)
            Return 0
        End Function

        ''' <summary>Reads the source's tags into Metadata.</summary>
        Public Function AcquireMetadataAsync() As Task
            Return Task.Run(
                Sub()
                    If _Source Is Nothing OrElse Not IO.File.Exists(_Source.AudioSource) Then Return
                    Using file As TagLib.File = TagLib.File.Create(_Source.AudioSource)
                        _Metadata = {Tuple.Create("Title", If(file.Tag.Title, "")), Tuple.Create("Artist", If(file.Tag.FirstPerformer, ""))}
                    End Using
                    RaiseEvent MetadataChanged(Me, EventArgs.Empty)
                End Sub)
        End Function

        ''' <summary>Returns 0.</summary>
        Public Function Close() As Integer
            _Ticker?.Dispose()
            _Ticker = Nothing
            SetPosition(TimeSpan.Zero, False)
            Dim wasOpen As Boolean = _Source IsNot Nothing
            _Source = Nothing
            _State = Smx.PlayerStateEnum.Closed
            If wasOpen Then RaiseEvent Closed(Me, New SmxPlayerClosedEventArgs)
            Return 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Sub SetPosition(position As TimeSpan, keepRunning As Boolean)
            SyncLock _Lock
                _BasePosition = position
                _Clock.Reset()
                If keepRunning Then _Clock.Start()
            End SyncLock
        End Sub

        ''' <summary>While playing: repeats loops and stops at the end of the source or at MaxDuration.</summary>
        Private Sub Tick(state As Object)
            If Me.State <> Smx.PlayerStateEnum.Playing Then Return
            Dim now As TimeSpan = Position
            For Each activeLoop As SmxLoop In _Loops
                If activeLoop.Finished OrElse now < activeLoop.Start + activeLoop.Length OrElse now - (activeLoop.Start + activeLoop.Length) > TimeSpan.FromSeconds(1) Then Continue For
                activeLoop.RepeatsCompleted += 1
                activeLoop.Finished = activeLoop.RepeatsCompleted >= activeLoop.MaxLoops
                RaiseEvent LoopEnded(Me, New SmxLoopEndedEventArgs(activeLoop.RepeatsCompleted))
                If Not activeLoop.Finished Then
                    SetPosition(activeLoop.Start, True)
                    RaiseEvent LoopStarted(Me, New SmxLoopStartedEventArgs)
                    Return
                End If
            Next
            Dim reason As SmxTypes.AudioEndReachedReasonEnum
            If MaxDuration > TimeSpan.Zero AndAlso now >= MaxDuration Then
                reason = SmxTypes.AudioEndReachedReasonEnum.MaxDurationReached
            ElseIf Duration > TimeSpan.Zero AndAlso now >= Duration Then
                reason = SmxTypes.AudioEndReachedReasonEnum.EndReached
            Else
                Return
            End If
            SetPosition(If(reason = SmxTypes.AudioEndReachedReasonEnum.EndReached, Duration, MaxDuration), False)
            _State = Smx.PlayerStateEnum.Stopped
            RaiseEvent Stopped(Me, New SmxPlayerStoppedEventArgs)
            RaiseEvent AudioEndReached(Me, New SmxPlayerAudioEndReachedEventArgs(reason, reason.ToString(), Position))
        End Sub
    End Class
End Namespace
