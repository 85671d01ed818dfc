''' <summary>
''' Interface resource point referencing time points in a media item
''' </summary>
Public Enum MediaItemTimingPointsEnum
    ''' <summary>
    '''     No timing point specified
    ''' </summary>
    None = 0

    ''' <summary>
    '''     The cue in and cue out points
    ''' </summary>
    <ComponentModel.Description("Overall")> MediaLength = 1
    Intro = 11
    ''' <summary>
    ''' IntroMid is 5, out of order. These values match MediaItemTimingPositionNotificationEnum.
    ''' </summary>
    IntroMid = 5
    Hook = 21
    Extro = 41

    ''' <summary>
    ''' Base Value for loop points
    ''' </summary>
    <ComponentModel.Description("Loop")> LoopBase = 1000
    ''' <summary>
    ''' Loop values run from LoopBase to LoopMax inclusive, which is 1000 values. Now Playing
    ''' likewise uses 2000 to 2999.
    ''' </summary>
    <ComponentModel.Description("LoopMax")> LoopMax = 1999

    ''' <summary>
    ''' Base Value for Now Playing timings
    ''' </summary>
    <ComponentModel.Description("Now Playing")> NowPlayingItemBase = 2000
    <ComponentModel.Description("Now Playing Max")> NowPlayingItemMax = 2999
End Enum
