Namespace SmoothStream5
''' <summary>
''' A volume ramp applied by AudioPlayer while the file plays: from StartVolume to EndVolume (0 to
''' 100) over Duration, starting at StartTime. A NotifyVolume of zero or more raises the Notify event
''' when the ramp passes it; a negative one turns that off. Sorting orders changes by StartTime.
''' </summary>
Public Class VolumeChange
  Implements IComparable(Of VolumeChange)

  Public Sub New()
  End Sub

  Public Sub New(reference As Integer)
    Me.Reference = reference
  End Sub

  Public Property Reference As Integer
  Public Property StartTime As TimeSpan
  Public Property Duration As TimeSpan
  Public Property StartVolume As Single
  Public Property EndVolume As Single
  Public Property NotifyVolume As Single = -1
  ''' <summary>Keeps EndVolume as the player's volume once the change is done.</summary>
  Public Property SetVolumePermanently As Boolean
  Public Property RemoveWhenComplete As Boolean
  Public Property Active As Boolean
  Public Property Notified As Boolean
  Public Property NotifiedStart As Boolean
  Public Property NotifiedEnd As Boolean

  Public ReadOnly Property EndTime As TimeSpan
    Get
      Return StartTime + Duration
    End Get
  End Property

  Public Function CompareTo(other As VolumeChange) As Integer Implements IComparable(Of VolumeChange).CompareTo
    If other Is Nothing Then Return 1
    Return StartTime.CompareTo(other.StartTime)
  End Function

  Public Overrides Function ToString() As String
    Return $"Ref:{Reference} {StartTime}+{Duration} {StartVolume}->{EndVolume} notify:{NotifyVolume}"
  End Function
End Class
End Namespace
