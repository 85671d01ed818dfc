' Records audio from a wave-in capture device into an encoded destination file. DoRecordFileWork
' validates the device, sets up the capture device and the destination file for the chosen format,
' and starts three things in order: a background writer task, a 50 ms position timer, and the
' device itself. Buffers of 16-bit samples placed on _BufferQueue are moved by the writer task
' into a shared list. That list is written to the file in blocks of about eight seconds, or all at
' once when the writer is finished. Pause and resume record how far the device position runs ahead
' of the samples received. Close and abandon stop the device, drain the writer through
' FinishFileWriterLoop before the file is closed, and reset the shared counters.
Imports NAudio
Imports NAudio.Wave

Imports System.Collections.Concurrent
Imports System.Threading

Namespace SmoothStream5
Partial Public Class PsqAudioRecorder
  Inherits AudioRecorderBase

#Region "Native Methods"
  ''' <summary>
  ''' Passing the first Int16 element ByRef hands the native routine the address of the buffer's
  ''' first sample, with BufLen giving how many samples it should scan.
  ''' </summary>
  Private Declare Ansi Function psAudioScanBufferForMaxLevel Lib "psAudio.dll" Alias "AudioScanBufferForMaxLevel" (ByRef firstBufferElement As Int16, ByVal BufLen As Integer, ByVal NumberChannels As Int16, ByRef pMaxLeftLevel As Single, ByRef pMaxRightLevel As Single, ByVal volStep As Int16) As Single
  Private Declare Ansi Function AudioScanBufferForSampleAboveThreshold Lib "psAudio.dll" Alias "AudioScanBufferForSampleAboveThreshold" (ByRef firstBufferElement As Int16, ByVal BufLen As Integer, ByVal Channels As Int16, ByVal TriggerLevel As Single, ByVal volStep As Int16, ByVal getLastSample As Boolean) As Integer
#End Region

#Region "Private Methods"
  ''' <summary>
  ''' Returns a status code instead of throwing. Every failure after the capture object exists calls
  ''' AbandonRecording before returning, so a partly built device or file is torn down.
  ''' </summary>
  Protected Overrides Function DoRecordFileWork(params As AudioRecorderBase.RecordFileParams) As AudioRecorderBase.RecordFileReturnEnum
    _DebugWriter.EnterMethod()

    If params Is Nothing Then
      _DebugWriter.ExitMethod("No params")
      Return RecordFileReturnEnum.NoParams
    End If

    ' The range starts at -1 as well as at the zero-based device indexes, so any value from -1
    ' through DeviceCount - 1 passes.
    If IsInRange(DeviceNumber, -1, WaveInEvent.DeviceCount - 1) = False Then
      _DebugWriter.ExitMethod($"invalid devicenumber {DeviceNumber}")
      Return RecordFileReturnEnum.InvalidDeviceNumber
    End If
    ' These counters and the pending-sample list belong to one recording, so they are reset before
    ' a new device and queue are created.
    _TotalSamplesReceived = 0

    ' Save for later…
    _WriteDataBufferList.Clear()
    _PreviousBuffer = Nothing
    ' A fresh queue means buffers left over from an earlier recording are never written into this
    ' file.
    _BufferQueue = New ConcurrentQueue(Of AudioArrayBuffer)

    ' Create Capture Device Object
    _WaveInRecorder = New WaveInEvent() With {
          .DeviceNumber = DeviceNumber,
          .WaveFormat = New WaveFormat(DeviceSampleRate, DeviceNumberChannels),
          .NumberOfBuffers = WRITEBUFFER_NUMBER_SECONDS,
          .BufferMilliseconds = BufferLength.TotalMilliseconds
        }
    ' This is the number of Int16 samples in eight seconds of interleaved audio, the block size
    ' the writer task waits for before writing. For example, 44100 Hz stereo gives 8 * 44100 * 2 =
    ' 705600 samples.
    _WriteDataBufferToFileTriggerSampleCount = WRITEBUFFER_NUMBER_SECONDS * _WaveInRecorder.WaveFormat.SampleRate * _WaveInRecorder.WaveFormat.Channels

    ' opens the dst file
    _AudioFile = New PSqAUDIOFILE2Lib.AudioFile2()
    With _AudioFile
      Try
        ' The device sample rate and channel count are applied here, again after the destination
        ' format is chosen, and a third time after CreateFile. Any of the three failing abandons
        ' the recording.
        .SetFormatArray(DeviceSampleRate, DeviceNumberChannels)
      Catch ex As Exception
        _DebugWriter.ReportError($"setting the device sample rate ({DeviceSampleRate}) and channels ({DeviceNumberChannels})", ex, SilentMode)
        AbandonRecording()
        _DebugWriter.ExitMethod("Failed to set device samplerate/channels")
        Return RecordFileReturnEnum.InvalidDeviceFormat
      End Try


      ' Holds the container type handed to CreateFile. Only the four cases below assign it.
      Dim wavFormatType As PSqAUDIOFILE2Lib.FormatTypeConstants

      Select Case params.DestinationFormat.FormatType
        Case Multimedia5.AudioFormat.FormatTypeEnum.Wav
          wavFormatType = PSqAUDIOFILE2Lib.FormatTypeConstants.WAV
          If params.DestinationFormat.WavFormatTag = Multimedia5.AudioFormat.WavFormatTagsEnum.WAVFORMAT_DVI_IMA_ADPCM Then
            ' For IMA ADPCM the format is copied from a sample file. A temporary WAV is written in
            ' the destination format, used as the template, and then deleted.
            Dim tempfileName As String = GetTempFilename("WAV")

            If Not CreateAudioFile(tempfileName, params.DestinationFormat, Me.SilentMode) Then
              AbandonRecording()
              _DebugWriter.ExitMethod("failed to create temp wav file")
              Return RecordFileReturnEnum.FailedToOpenFile
            End If
            .SetFormatLikeSample(tempfileName)
            Try
              ' A failure to delete the temporary template is ignored, so it cannot stop the
              ' recording.
              DFSDelete(tempfileName)
            Catch ex As Exception
            End Try
          Else
            .SetFormatPCM(params.DestinationFormat.SampleRate, params.DestinationFormat.Channels, params.DestinationFormat.BitsPerSample)
          End If

        Case Multimedia5.AudioFormat.FormatTypeEnum.Mp2
          wavFormatType = PSqAUDIOFILE2Lib.FormatTypeConstants.MP2
          .SetFormatMP2(params.DestinationFormat.SampleRate, params.DestinationFormat.BitRate, params.DestinationFormat.Channels)

        Case Multimedia5.AudioFormat.FormatTypeEnum.Mp3
          wavFormatType = PSqAUDIOFILE2Lib.FormatTypeConstants.MP3
          ' MP3 settings go through a separate encoder-settings object rather than plain
          ' arguments.
          Dim mp3Ex As New PSqAUDIOFILE2Lib.AudioFile2LameEnc()
          mp3Ex.Bitrate = params.DestinationFormat.BitRate
          mp3Ex.Channels = params.DestinationFormat.Channels
          mp3Ex.Frequency = params.DestinationFormat.SampleRate
          .SetFormatMP3Ex(mp3Ex)

        Case Multimedia5.AudioFormat.FormatTypeEnum.Ogg
          wavFormatType = PSqAUDIOFILE2Lib.FormatTypeConstants.OGG
          .SetFormatOggVorbis(params.DestinationFormat.SampleRate, params.DestinationFormat.Channels, params.DestinationFormat.BitRate, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, PSqAUDIOFILE2Lib.BitrateConstants.BR_NONE, -1)
        Case Else
          'format type not supported
      End Select

      Try
        .SetFormatArray(DeviceSampleRate, DeviceNumberChannels)
      Catch ex As Exception
        _DebugWriter.ReportError($"setting the device sample rate ({DeviceSampleRate}) and channels ({DeviceNumberChannels})", ex, SilentMode)
        AbandonRecording()
        _DebugWriter.ExitMethod("Failed to set device samplerate/channels")
        Return RecordFileReturnEnum.InvalidDeviceFormat
      End Try

      _DebugWriter.Append($"OpenDstAudioFile:About to create file:{_RecordingFilename}")
      Try
        .CreateFile(_RecordingFilename, wavFormatType)
        ' A nonzero LastErrorNum counts as failure even when CreateFile did not throw.
        If .LastErrorNum Then
          _DebugWriter.Append("Finish OpenDstAudioFile:Create NCT File error: lasterrornum:(" & .LastErrorNum & ") err.description:(" & Err.Description & ")")
          AbandonRecording()
          _DebugWriter.ExitMethod($"failed to open file {_RecordingFilename}")
          Return RecordFileReturnEnum.FailedToOpenFile
        End If
      Catch ex As Exception
        _DebugWriter.ReportError("creating a file", ex, SilentMode)
        AbandonRecording()
        _DebugWriter.ExitMethod($"exception opening file {_RecordingFilename}")
        Return RecordFileReturnEnum.FailedToOpenFile
      End Try

      _DebugWriter.Append($"About to SetFormatArray (2)")
      Try
        .SetFormatArray(DeviceSampleRate, DeviceNumberChannels)
      Catch ex As Exception
        _DebugWriter.ReportError($"setting the device sample rate ({DeviceSampleRate}) and channels ({DeviceNumberChannels})", ex, SilentMode)
        AbandonRecording()
        _DebugWriter.ExitMethod("Failed to set device samplerate/channels")
        Return RecordFileReturnEnum.InvalidDeviceFormat
      End Try
      _DebugWriter.Append($"Have set SetFormatArray (2)")
      _DebugWriter.Append("setting temp attribute")
      SetTemporaryFileAttribute(_RecordingFilename)

    End With ' audiofile
    ' The writer task starts before the device, so the queue already has a consumer when capture
    ' begins.
    StartFileWriterLoop()

    ' The timer keeps firing every 50 ms until close or abandon stops it.
    _PositionTimer.AutoReset = True
    _PositionTimer.Start()

    With _WaveInRecorder
      Try
        .StartRecording()
      Catch ex As Exception
        AbandonRecording()

        ' A device that fails to start is reported both through the recorder error event and the
        ' debug log.
        TriggerRecorderErrorEvent(Me, New RecorderErrorEventArgs(ex.HResult, ex.Message))
        _DebugWriter.ReportError($"opening the recording device (ID: {(.DeviceNumber)})", ex, SilentMode)
        _DebugWriter.ExitMethod("failed to open device")
        Return RecordFileReturnEnum.FailedToOpenDevice
      End Try
    End With
    _DebugWriter.ExitMethod("Success")
    Return RecordFileReturnEnum.Ok
  End Function

  ''' <summary>
  ''' Halving the device position treats it as bytes of 16-bit audio, which gives a count of Int16
  ''' samples. For example, 96000 bytes give 48000 samples; with 47000 received, 1000 samples are
  ''' recorded as the post-resume ignore count. Without a device it returns False. A position read
  ''' that throws is only reported, and the method still returns True.
  ''' </summary>
  Protected Overrides Function DoResumeRecordingWork() As Boolean
    _DebugWriter.EnterMethod()

    If _WaveInRecorder Is Nothing Then
      _DebugWriter.ExitMethod("No WaveInRecorder object")
      Return False
    End If

    With _WaveInRecorder
      Try
        Dim pos As Double = CDbl(.GetPosition) / 2
        Dim tempCount As Integer = CInt(Math.Max(0, pos - _TotalSamplesReceived))
        _BaseCurrentSamplesAtLastResume = CInt(pos)
        _DebugWriter.Append($"BaseCurrentSamplesAtLastResume:{_BaseCurrentSamplesAtLastResume.ToString}")

        _PostResumeIgnoreSampleCount = tempCount
      Catch ex As Exception
        ReportError("reading the current position from the WaveIn Device", ex, True)
      End Try
    End With
    _DebugWriter.ExitMethod("Success")

    Return True
  End Function

  ''' <summary>
  ''' Saves the time recorded so far. It then applies the same position arithmetic as resume and
  ''' stores the samples produced but not yet received as the post-pause write count, never less
  ''' than 0. A failed position read is reported, and True is still returned.
  ''' </summary>
  Protected Overrides Function DoPauseRecordingWork() As Boolean
    _DebugWriter.EnterMethod()

    If _WaveInRecorder Is Nothing Then
      _DebugWriter.ExitMethod("No WaveInRecorder object")
      Return False
    End If

    _TimeRecordedBeforeLastPause = _RecordedTime
    _DebugWriter.Append($"TimeRecordedBeforeLastPause:{_TimeRecordedBeforeLastPause.ToString}")

    With _WaveInRecorder
      Try
        Dim pos As Double = CDbl(.GetPosition) / 2
        Dim tempCount As Integer = CInt(Math.Max(0, pos - _TotalSamplesReceived))

        _PostPauseWriteSampleCount = tempCount

      Catch ex As Exception
        ReportError("reading the current position from the WaveIn Device", ex, True)
      End Try

    End With
    _DebugWriter.ExitMethod("Success")
    Return True
  End Function

  ''' <summary>
  ''' Returns False without a device, or when stopping the device throws. Otherwise the device is
  ''' stopped, pending samples are flushed, and the file is closed. A failure while writing or
  ''' closing makes the result False, but the remaining teardown still runs.
  ''' </summary>
  Protected Overrides Function DoCloseAndSaveRecordingWork(writeLastAudio As Boolean) As Boolean
    _DebugWriter.EnterMethod()
    If _WaveInRecorder Is Nothing Then
      _DebugWriter.ExitMethod("No WaveInRecorder object")
      Return False
    End If

    _WriteAllFinalBuffers = writeLastAudio
    Dim saved As Boolean = True

    ' The event starts out set. Resetting it here makes the wait below block until the
    ' RecordingStopped handler sets it again.
    _WaveInRecordingStopped.Reset()
    With _WaveInRecorder
      Try
        _DebugWriter.Append("Stopping AudioRecorder")

        .StopRecording()
        Me.Levels = New Multimedia5.LevelsStructure
      Catch ex As Exception
        _DebugWriter.ReportError("stopping recording", ex, SilentMode)
        AbandonRecording()
        _DebugWriter.ExitMethod("Failed to stop")
        Return False
      End Try
      ' The wait is bounded at 1000 ms, so closing continues even if RecordingStopped is never
      ' raised.
      _WaveInRecordingStopped.Wait(1000)

      Try
        ' Must run before CloseFile. The writer's final passes write everything still queued or
        ' listed into the open file.
        FinishFileWriterLoop()
      Catch ex As Exception
        _DebugWriter.ReportError("writing the recording", ex, SilentMode)
        saved = False
      End Try

      With _AudioFile
        Try
          .CloseFile()
        Catch ex As Exception
          _DebugWriter.ReportError("closing the AudioFile", ex, SilentMode)
          saved = False
        End Try
      End With
      _PositionTimer.Stop()

      _WriteAllFinalBuffers = False

      _WaveInRecorder?.Dispose()
      _WaveInRecorder = Nothing
      _AudioFile = Nothing

      ' Clear Recorder Variables…
      _PostPauseWriteSampleCount = 0
      _PostResumeIgnoreSampleCount = 0
      _TotalSamplesReceived = 0
      ' Save for later…
      _WriteDataBufferList.Clear()
      _PreviousBuffer = Nothing
      _BaseCurrentSamplesAtLastResume = 0
      _TimeRecordedBeforeLastPause = TimeSpan.Zero
    End With
    _DebugWriter.ExitMethod(If(saved, "Success", "Failed to save"))
    Return saved
  End Function


  ''' <summary>
  ''' Tears down whatever exists and is safe to call in any state. The timer stops first so it does
  ''' not read a device being disposed. The writer is drained before the file is closed. Errors
  ''' while stopping or closing are only reported.
  ''' </summary>
  Protected Overrides Sub DoAbandonRecordingWork()
    _DebugWriter.EnterMethod()

    _PositionTimer.Stop()

    If _WaveInRecorder IsNot Nothing Then
      _DebugWriter.Append("Tearing down AudioRecorder")
      With _WaveInRecorder
        Try
          _DebugWriter.Append("Calling StopDevice")
          .StopRecording()
          Me.Levels = New Multimedia5.LevelsStructure
        Catch ex As Exception
          _DebugWriter.ReportError("stopping the AudioRecorder", ex, True)
        End Try
        .Dispose()
      End With

      _WaveInRecorder = Nothing
    End If

    ' Runs even with no device. When the writer already finished, it returns early because its
    ' task and token source were cleared.
    FinishFileWriterLoop()

    If _AudioFile IsNot Nothing Then
      _DebugWriter.Append("Tearing down AudioFile")
      With _AudioFile
        ' CloseFile is called only when Status is truthy.
        If .Status Then
          Try
            _DebugWriter.Append("Calling CloseFile")
            .CloseFile()
          Catch ex As Exception
            _DebugWriter.ReportError("closing the AudioFile", ex, SilentMode)
          End Try
        End If
      End With

      _AudioFile = Nothing
    End If

    ' Clear Recorder Variables…
    _DebugWriter.Append("Clearing Recorder Internal variables")
    _PostPauseWriteSampleCount = 0
    _PostResumeIgnoreSampleCount = 0
    _TotalSamplesReceived = 0
    ' Save for later…
    _BaseCurrentSamplesAtLastResume = 0
    _TimeRecordedBeforeLastPause = TimeSpan.Zero
    _WriteDataBufferList.Clear()
    _PreviousBuffer = Nothing
    _DebugWriter.ExitMethod()
  End Sub

#End Region

#Region "Public Properties"

  Public Overrides ReadOnly Property EngineType As EngineTypeEnum = EngineTypeEnum.PsqAudioRecorder

#End Region

#Region "WaveIn Recording variables and Methods"
  ''' <summary>
  ''' Declared WithEvents so the RecordingStopped handler below is attached to each new WaveInEvent
  ''' assigned here.
  ''' </summary>
  Private WithEvents _WaveInRecorder As WaveInEvent
  Private _PostResumeIgnoreSampleCount As Integer = 0
  Private _PostPauseWriteSampleCount As Integer = 0
  Private _BaseCurrentSamplesAtLastResume As Integer
  Private _TimeRecordedBeforeLastPause As TimeSpan
  ''' <summary>
  ''' A Long rather than Integer, so long recordings do not overflow the sample count.
  ''' </summary>
  Private _TotalSamplesReceived As Long = 0
  Private _PreviousBuffer As Int16()
  Private _WriteAllFinalBuffers As Boolean = False
  ''' <summary>
  ''' Created signaled, so a wait before any stop has been requested returns at once.
  ''' </summary>
  Private _WaveInRecordingStopped As New Threading.ManualResetEventSlim(True)

  Private Sub _WaveInRecorder_RecordingStopped(sender As Object, e As StoppedEventArgs) Handles _WaveInRecorder.RecordingStopped
    _WaveInRecordingStopped.Set()
  End Sub

#End Region


#Region "Recording live position timer"
  Private WithEvents _PositionTimer As New Timers.Timer(50)
  Private _InhibitPositionTimer As Boolean
  ''' <summary>
  ''' Runs on a timer thread. It stops itself once the device is gone and skips ticks while
  ''' _InhibitPositionTimer is set. It calls UpdateAudioTimes only when the position has changed.
  ''' Any exception is swallowed so one bad tick cannot end the timer.
  ''' </summary>
  Private Sub _PositionTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PositionTimer.Elapsed
    If _WaveInRecorder Is Nothing Then
      _PositionTimer.Stop()
      Return
    End If

    If _InhibitPositionTimer Then Return

    Try
      Dim tempTime As TimeSpan = GetExactCurrentPosition()
      If RecordedTime = tempTime Then Return

      UpdateAudioTimes(tempTime, True)

    Catch ex As Exception
    End Try
  End Sub

#End Region

#Region "WAV File Writer"
  ''' <summary>
  ''' Represents the data to later be written to the Dst file
  ''' </summary>
  Private Structure AudioArrayBuffer
    ''' <summary>
    ''' the buffer data array
    ''' </summary>
    Public Data() As Int16

  End Structure
  'buffer to hold the incoming data needed to be written to the dst file
  Private Const WRITEBUFFER_NUMBER_SECONDS As Int16 = 8
  ''' <summary>
  ''' Filled with captured buffers and drained only by the writer task. It is replaced with a new
  ''' queue at the start of each recording.
  ''' </summary>
  Private _BufferQueue As New ConcurrentQueue(Of AudioArrayBuffer)
  ''' <summary>
  ''' Samples waiting to be written. Changes made in the writer loop are made under _WriteDataLock.
  ''' </summary>
  Private ReadOnly _WriteDataBufferList As New List(Of Int16)
  Private ReadOnly _WriteDataLock As New Object
  ''' <summary>
  ''' Created signaled, so the writer's first wait returns immediately.
  ''' </summary>
  Private ReadOnly _ProcessBuffersRequested As New Threading.ManualResetEventSlim(True)
  ''' <summary>
  ''' The count of pending samples at which the writer writes a block. It is set per recording from
  ''' the device format.
  ''' </summary>
  Private _WriteDataBufferToFileTriggerSampleCount As Integer = 0
  Private _AudioFile As PSqAUDIOFILE2Lib.AudioFile2

#Region "Loop and Cancellation stuff"
  Private _FileWriterCancellationTokenSource As CancellationTokenSource
  Private _FileWriterLoopTask As Task

  ''' <summary>
  ''' Builds and starts the writer task with a new token source. If Start throws, the error is
  ''' ignored, and FinishFileWriterLoop will later wait on a task that never ran.
  ''' </summary>
  Private Sub StartFileWriterLoop()
    _DebugWriter.Append("StartFileWriterLoop")
    _FileWriterCancellationTokenSource = New CancellationTokenSource

    Dim cToken As System.Threading.CancellationToken = _FileWriterCancellationTokenSource.Token()
    _FileWriterLoopTask = New Task(
        Sub()
          _DebugWriter.Append("DoFileWriterLoop Start")

          Const bufferTimeoutMs As Integer = 100

          Dim lastPass As Boolean = False
          While Not lastPass
            ' lastPass is read before the wait, so a cancellation seen during a pass leads to one
            ' more complete pass. Buffers queued before Cancel are therefore still dequeued and
            ' flushed before the loop ends.
            lastPass = cToken.IsCancellationRequested
            Try
              ' Returns on a Set or after 100 ms, so queued buffers are moved at least that often
              ' without any signal. If cancellation is already requested, this throws and the pass
              ' goes on to its dequeue and flush.
              _ProcessBuffersRequested.Wait(bufferTimeoutMs, cToken)
            Catch ex As OperationCanceledException
              ' This will be triggered via cancellation token
            Catch ex As Exception
            End Try
            Try
              Dim numBuffersQueued As Integer = 0
              Dim nextArrayBuffer As New AudioArrayBuffer
              ' Each dequeued buffer is appended to the pending list and, when peak writing is on,
              ' also passed to the peak file. Errors while dequeuing are swallowed.
              While _BufferQueue.TryDequeue(nextArrayBuffer)
                numBuffersQueued += 1
                SyncLock _WriteDataLock

                  'Add to the next data list
                  _WriteDataBufferList.AddRange(nextArrayBuffer.Data)
                  If _WritePeakFile Then _PeakFile.WriteRealtimePeakFile(nextArrayBuffer.Data)
                End SyncLock
              End While
            Catch ex As Exception
            End Try

            ' Do we have enough to write a file?
            If _WriteDataBufferList.Count >= _WriteDataBufferToFileTriggerSampleCount Or cToken.IsCancellationRequested Then
              ' See if we have any pre-audio buffer…
              Dim numBuffersToWrite As Integer = _WriteDataBufferList.Count

              If numBuffersToWrite > 0 Then
                ' We have something to write; make a copy and clear the GlobalBufferList
                _DebugWriter.Append($"Copying {numBuffersToWrite} bytes from Write Buffer to local variable")
                Dim bufBytes(numBuffersToWrite - 1) As Int16
                Dim actuallyFlush As Boolean = False
                SyncLock _WriteDataLock
                  Try
                    _WriteDataBufferList.CopyTo(bufBytes, 0)
                    actuallyFlush = True
                  Catch ex As Exception
                    ' This should probably never actually be triggered
                  Finally
                    ' The list is cleared in Finally, so it is emptied even when the copy fails;
                    ' those samples are then dropped rather than written later.
                    _WriteDataBufferList.Clear()
                  End Try
                End SyncLock

                ' The disk write happens outside the lock, so _WriteDataLock is held only for the
                ' copy.
                If actuallyFlush Then
                  ' Let's actually write something to disk
                  _DebugWriter.Append($"Flushing to disk '{ToInvariantString(numBuffersToWrite)}'")
                  Try
                    ' A failed write is reported and raised as a recorder error, and the loop
                    ' keeps running.
                    _AudioFile.WriteFile(bufBytes)
                  Catch ex As Exception
                    _DebugWriter.ReportError("writing to the AudioFile", ex, True)
                    TriggerRecorderErrorEvent(Me, New RecorderErrorEventArgs(ex.HResult, ex.Message))
                  End Try
                End If
              End If

            End If

            ' A Set that arrives during a pass is cleared here, so the next pass may rely on the
            ' 100 ms timeout instead.
            _ProcessBuffersRequested.Reset()

          End While

          _DebugWriter.Append("DoFileWriterLoop Finish")
        End Sub)

    Try
      _FileWriterLoopTask.Start()
    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Stops the writer and blocks until its last passes have written everything pending. Clearing
  ''' the task and token source afterward makes a second call return early, as when close is
  ''' followed by abandon.
  ''' </summary>
  Private Sub FinishFileWriterLoop()
    _DebugWriter.EnterMethod()
    If _FileWriterCancellationTokenSource Is Nothing OrElse _FileWriterLoopTask Is Nothing Then
      _DebugWriter.ExitMethod("No file writer to finish")
      Return
    End If

    _ProcessBuffersRequested.Set() ' stops the infinite signal wait
    ' Cancel runs after Set. The waiting pass wakes, and the following pass sees the token as
    ' cancelled and exits after flushing.
    _FileWriterCancellationTokenSource.Cancel()
    ' Blocks until the loop task ends. Any exception that ended the loop is rethrown to the
    ' caller here.
    _FileWriterLoopTask.GetAwaiter().GetResult()
    _FileWriterLoopTask = Nothing
    _FileWriterCancellationTokenSource = Nothing
    _DebugWriter.ExitMethod()
  End Sub
#End Region

#End Region


End Class
End Namespace
