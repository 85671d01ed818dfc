''' <summary>
''' Views that implement this can use the Jogger user control to control the direction of 
''' playback. For example in SegEditor the jogger can be used to jog the cursor forwards or
''' backwards through the waveform and in a voice tracking view it can move through the pages
''' of the voice tracks.
''' </summary>
Public Interface IJogable
    Inherits IMediaView

    ''' <summary>
    ''' Backwards is -1 and Forwards is 1, so the value can serve as a sign. None is 0 and is
    ''' the default.
    ''' </summary>
    Enum JogDirection
        Backwards = -1
        None = 0
        Forwards = 1
    End Enum

    ''' <summary>
    ''' IMediaView is inherited, so implementers must also supply DoPlayPause and DoPlayHook.
    ''' </summary>
    Sub DoJog(ByVal jog As JogDirection)
    Sub DoShuttleStart(ByVal shuttleAmount As Integer)
    Sub DoShuttleChanged(ByVal shuttleAmount As Integer)
    Sub DoShuttleFinish()
End Interface
