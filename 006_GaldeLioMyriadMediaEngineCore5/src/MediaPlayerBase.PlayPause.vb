Partial Public Class MediaPlayerBase

    ''' <summary>
    ''' Pauses the player while it plays, and plays it otherwise (cued or paused).
    ''' </summary>
    Public Function PlayPause(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Boolean
        If State.IsPlaying Then Return Pause(actionSource)
        Return Play(actionSource)
    End Function

End Class
