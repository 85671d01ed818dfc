Partial Public Class MediaPlayerBase

    ''' <summary>
    ''' Pauses the player when it is playing, otherwise plays it (the one-click transport of the
    ''' player views).
    ''' </summary>
    Public Function PlayPauseAsync(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.System) As Task(Of Boolean)
        If State IsNot Nothing AndAlso State.IsPlaying Then Return PauseAsync(actionSource)
        Return PlayAsync(actionSource)
    End Function

End Class
