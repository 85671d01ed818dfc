Imports NAudio.Wave

Namespace SmoothStream5
''' <summary>
''' The rest of PsqAudioRecorder: what happens to each buffer the capture device delivers, and the
''' recorded position.
''' </summary>
Partial Public Class PsqAudioRecorder

  ''' <summary>
  ''' Measures the levels, then queues the samples for the file writer according to the status:
  ''' recording (less any samples captured before the last resume), paused (only those captured
  ''' before the pause), waiting for a level (from the first sample above the trigger, with the
  ''' pre-roll before it) or closing (all of them when the last audio is to be written).
  ''' </summary>
  Private Sub _WaveInRecorder_DataAvailable(sender As Object, e As WaveInEventArgs) Handles _WaveInRecorder.DataAvailable
    Dim samples(e.BytesRecorded \ 2 - 1) As Int16
    Buffer.BlockCopy(e.Buffer, 0, samples, 0, samples.Length * 2)
    _TotalSamplesReceived += samples.Length
    If samples.Length = 0 Then Return
    Dim channels As Int16 = CShort(DeviceNumberChannels)

    Dim leftLevel, rightLevel As Single
    psAudioScanBufferForMaxLevel(samples(0), samples.Length * 2, channels, leftLevel, rightLevel, VOLUME_STEPPING)
    Levels = New Multimedia5.LevelsStructure With {.LeftLevel = leftLevel, .RightLevel = rightLevel}

    Dim toWrite As Int16() = Nothing
    Select Case Status
      Case StatusEnum.Recording
        Dim ignore As Integer = Math.Min(_PostResumeIgnoreSampleCount, samples.Length)
        _PostResumeIgnoreSampleCount -= ignore
        toWrite = samples.Skip(ignore).ToArray()
      Case StatusEnum.Paused
        Dim keep As Integer = Math.Min(_PostPauseWriteSampleCount, samples.Length)
        _PostPauseWriteSampleCount -= keep
        toWrite = samples.Take(keep).ToArray()
      Case StatusEnum.WaitingForLevel
        Dim triggerIndex As Integer = AudioScanBufferForSampleAboveThreshold(samples(0), samples.Length * 2, channels, LevelTriggerPercent, 4, False)
        If triggerIndex < 0 Then
          ' Only the last pre-roll's worth is kept for when the level is reached.
          Dim preRollSamples As Integer = CInt(LevelTriggerPreRoll.TotalSeconds * DeviceSampleRate) * channels
          Dim previous As Int16() = If(_PreviousBuffer, New Int16() {}).Concat(samples).ToArray()
          _PreviousBuffer = previous.Skip(Math.Max(0, previous.Length - preRollSamples)).ToArray()
        Else
          toWrite = If(_PreviousBuffer, New Int16() {}).Concat(samples.Skip(triggerIndex - triggerIndex Mod channels)).ToArray()
          _PreviousBuffer = Nothing
          ResumeRecording()
          _PostResumeIgnoreSampleCount = 0
        End If
      Case Else
        If _WriteAllFinalBuffers Then toWrite = samples
    End Select

    If toWrite IsNot Nothing AndAlso toWrite.Length > 0 Then
      _BufferQueue.Enqueue(New AudioArrayBuffer With {.Data = toWrite})
      SamplesRecorded += toWrite.Length \ channels
      _ProcessBuffersRequested.Set()
    End If
  End Sub

  ''' <summary>
  ''' The time recorded: what was recorded before the last pause, plus, while recording, what the
  ''' device has captured since the last resume.
  ''' </summary>
  Public Overrides Function GetExactCurrentPosition() As TimeSpan
    If _WaveInRecorder Is Nothing OrElse Status <> StatusEnum.Recording Then Return _RecordedTime
    Dim samplesSinceResume As Double = Math.Max(0, _WaveInRecorder.GetPosition() / 2 - _BaseCurrentSamplesAtLastResume)
    Return _TimeRecordedBeforeLastPause + TimeSpan.FromSeconds(samplesSinceResume / (CInt(DeviceNumberChannels) * CInt(DeviceSampleRate)))
  End Function

End Class
End Namespace
