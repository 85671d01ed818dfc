' Describes one playback loop region: its start and end times, loop limit, reference number and
' current count.
Namespace SmoothStream5
Public Class LoopItem
  Public StartTime As TimeSpan
  Public EndTime As TimeSpan
  Public MaxLoops As Integer
  Public Reference As Integer
  Public CurrentIteration As Integer
End Class
End Namespace
