Option Explicit On
Option Strict On

Namespace SmoothStream5
''' <summary>
''' The Digigram engine's calls complete at once, so the asynchronous members of PlayerBase hand on
''' to them.
''' </summary>
Partial Friend Class DigigramPlayer

  Public Overrides Function OpenMediaAsync(params As OpenMediaParams) As Task(Of OpenMediaResult)
    Return Task.FromResult(New OpenMediaResult(OpenMedia(params)))
  End Function

  Public Overrides Function SeekMediaAsync(newPosition As TimeSpan) As Task(Of Boolean)
    Return Task.FromResult(SeekMedia(newPosition))
  End Function

  Public Overrides Function StartPlaybackAsync() As Task
    StartPlayback()
    Return Task.CompletedTask
  End Function

  Public Overrides Function PausePlaybackAsync() As Task
    PausePlayback()
    Return Task.CompletedTask
  End Function

End Class
End Namespace
