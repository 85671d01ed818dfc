Namespace SmoothStream5
''' <summary>
''' What a playback engine (PlayerBase) reports to the AudioPlayer that owns it, and the
''' notifications the AudioPlayer raises for its own listeners.
''' </summary>
Public Interface IPlayerCallback
  Event VolumeChangeNotify As AudioPlayer.VolumeChangeNotifyEventEventHandler
  Event PositionNotifyEvent As AudioPlayer.PositionNotifyEventEventHandler

  Sub Initialised()
  Sub Playing()
  Sub Paused()
  Sub Terminated()
  Sub PlayerError(errorCode As Integer, message As String)
  Sub MediaEndReached(sender As PlayerBase, e As MediaEndReachedEventArgs)
  Sub EndOfFileReached(sender As PlayerBase, e As EndOfFileReachedEventArgs)
  Sub LoopCompleted(sender As PlayerBase, e As EventArgs)
  Sub OnStreamMetadata(metadata As IEnumerable(Of Tuple(Of String, String)))

  Class MediaEndReachedEventArgs
    Inherits EventArgs
    Public Sub New()
    End Sub
    ''' <summary>reason: the engine's end reason (SMX AudioEndReachedReasonEnum).</summary>
    Public Sub New(reason As Integer)
      Me.Reason = reason
    End Sub
    Public Property Reason As Integer
    ''' <summary>True when the end was found by a position update rather than reported by the engine.</summary>
    Public Property FromPositionUpdate As Boolean
  End Class

  Class EndOfFileReachedEventArgs
    Inherits EventArgs
    Public Property FromPositionUpdate As Boolean
  End Class
End Interface
End Namespace
