''' <summary>
''' How a single player opens a new item: its start volume, play rate and whether the pitch is
''' kept when the rate changes.
''' </summary>
Public Class CueNewItemParams

    Public Sub New()
    End Sub

    Public Sub New(startVolume As Single, playRate As Single, preservePitch As Boolean)
        Me.StartVolume = startVolume
        Me.PlayRate = playRate
        Me.PreservePitch = preservePitch
    End Sub

    Public Property StartVolume As Single = 100.0!
    Public Property PlayRate As Single = 1.0!
    Public Property PreservePitch As Boolean = True

End Class
