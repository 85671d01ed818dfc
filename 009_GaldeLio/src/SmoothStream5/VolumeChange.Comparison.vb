Namespace SmoothStream5
Partial Public Class VolumeChange

  ''' <summary>
  ''' The same ramp: reference, times, volumes, notify level and what happens when it is done. With
  ''' compareProgress, how far it has run (active, notified) must match too.
  ''' </summary>
  Public Function IsSame(other As VolumeChange, compareProgress As Boolean) As Boolean
    If other Is Nothing Then Return False
    If other.Reference <> Reference OrElse other.StartTime <> StartTime OrElse other.Duration <> Duration Then Return False
    If other.StartVolume <> StartVolume OrElse other.EndVolume <> EndVolume OrElse other.NotifyVolume <> NotifyVolume Then Return False
    If other.SetVolumePermanently <> SetVolumePermanently OrElse other.RemoveWhenComplete <> RemoveWhenComplete Then Return False
    If Not compareProgress Then Return True
    Return other.Active = Active AndAlso other.Notified = Notified AndAlso other.NotifiedStart = NotifiedStart AndAlso other.NotifiedEnd = NotifiedEnd
  End Function

End Class
End Namespace
