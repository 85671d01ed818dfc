''' <summary>
''' Implemented by views that want to have the PlayPause method called when the user
''' presses the Play/Pause slate button or SPACE on the keyboard. This allows those views
''' to provide their own implementations instead of playing or pausing the QAE.
''' </summary>
''' <remarks></remarks>
Public Interface IMediaView

    ''' <summary>
    ''' Called when the user presses the Play/Pause slate button or SPACE on the keyboard. 
    ''' </summary>
    Sub DoPlayPause()

    ''' <summary>
    ''' Call when enter key is pressed.
    ''' </summary>
    ''' <remarks></remarks>
    Sub DoPlayHook()

End Interface
