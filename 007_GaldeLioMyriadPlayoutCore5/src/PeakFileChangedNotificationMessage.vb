''' <summary>
''' The peak (waveform) file of a media item was written again
''' </summary>
Public Class PeakFileChangedNotificationMessage
    Public ReadOnly Property MediaId As Integer

    Public Sub New(mediaId As Integer)
        Me.MediaId = mediaId
    End Sub
End Class
