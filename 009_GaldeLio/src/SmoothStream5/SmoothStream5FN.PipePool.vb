Namespace SmoothStream5
''' <summary>
''' The Digigram pipe pool: one output pipe per playback channel, shared by up to
''' MAX_NUM_STREAMSPERPIPE streams. Digigram calls return non-zero on success.
''' </summary>
Partial Friend Module SmoothStream5FN

  ''' <summary>
  ''' Returns the handle of the channel's pipe (allocating the pipe on first use) and a free stream
  ''' ID (1 to MAX_NUM_STREAMSPERPIPE) in streamID; 0 when no pipe or stream can be had.
  ''' </summary>
  Friend Function RequestDHPipeHandle(channel As Short, ByRef streamID As Short) As Integer
    If Not _ToolRegistered Then
      _ToolRegistered = DigigramHiCommon.TOOLRegister(0, "SmoothStream", 0, 0) <> 0
      If Not _ToolRegistered Then Return 0
    End If
    If _PipeInfos Is Nothing Then ReDim _PipeInfos(DigigramHiCommon.MAX_STEREO_OUTAUDIO_BOARD * 2)
    If channel < 1 OrElse channel >= _PipeInfos.Length Then Return 0

    If _PipeInfos(channel) Is Nothing Then
      Dim physicalChannel As Short = channel
      Dim pipeHandle As Integer
      If DigigramHiCommon.TOOLAllocatePipe(0, physicalChannel, MAX_NUM_STREAMSPERPIPE, 0, 0, 0, pipeHandle) = 0 OrElse pipeHandle = 0 Then Return 0
      Dim speed, stretch As Single
      _PipeInfos(channel) = New DigiHighPipeInfo With {
        .Handle = pipeHandle,
        .SupportsFrequencyChange = DigigramHiCommon.TOOLPipeGetSpeed(pipeHandle, speed) <> 0,
        .SupportsTimeStretch = DigigramHiCommon.TOOLPipeGetStretch(pipeHandle, stretch) <> 0}
    End If

    With _PipeInfos(channel)
      For id As Short = 1 To MAX_NUM_STREAMSPERPIPE
        If Not .StreamIDsInUse(id) Then
          .StreamIDsInUse(id) = True
          .UsageCount += 1
          streamID = id
          Return .Handle
        End If
      Next
    End With
    Return 0
  End Function

  ''' <summary>Frees the stream ID; the pipe is released when its last stream goes.</summary>
  Friend Sub ReleaseDHPipeHandle(channel As Short, streamID As Short)
    If _PipeInfos Is Nothing OrElse channel < 1 OrElse channel >= _PipeInfos.Length OrElse _PipeInfos(channel) Is Nothing Then Return
    With _PipeInfos(channel)
      If streamID < 1 OrElse streamID > MAX_NUM_STREAMSPERPIPE OrElse Not .StreamIDsInUse(streamID) Then Return
      .StreamIDsInUse(streamID) = False
      .UsageCount -= 1
      If .UsageCount > 0 Then Return
      DigigramHiCommon.TOOLReleasePipe(.Handle, 0)
    End With
    _PipeInfos(channel) = Nothing
  End Sub

  ''' <summary>The pool entry of a pipe; an empty entry (no capabilities) for an unknown handle.</summary>
  Friend Function GetPipeInfoStructByPipeHandle(pipeHandle As Integer) As DigiHighPipeInfo
    If _PipeInfos IsNot Nothing Then
      For Each info As DigiHighPipeInfo In _PipeInfos
        If info IsNot Nothing AndAlso info.Handle = pipeHandle Then Return info
      Next
    End If
    Return New DigiHighPipeInfo
  End Function

End Module
End Namespace
