Public Interface IMediaPlayerSection
    Property CurrentSection As MediaPlayerState.CurrentSectionEnum
    ''' <summary>
    ''' Whole seconds only, so warnings shorter than one second cannot be expressed.
    ''' </summary>
    Property WarningSeconds As Integer
End Interface
