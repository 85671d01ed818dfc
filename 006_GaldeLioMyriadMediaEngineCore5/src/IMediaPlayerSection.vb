Public Interface IMediaPlayerSection
    Property CurrentSection As MediaPlayerState.CurrentSectionEnum
    ''' <summary>
    ''' Whole seconds only, so warnings shorter than one second cannot be expressed.
    ''' </summary>
    Property WarningSeconds As Integer
    ''' <summary>
    ''' How much of the current section has played, as a percentage (0-100).
    ''' </summary>
    ReadOnly Property SectionPercentPlayed As Double
End Interface
