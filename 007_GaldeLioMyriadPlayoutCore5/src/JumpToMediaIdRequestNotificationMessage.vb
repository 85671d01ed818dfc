''' <summary>
''' Asks the media views to show a media item
''' </summary>
Public Class JumpToMediaIdRequestNotificationMessage
    Public ReadOnly Property MediaId As Integer
    Public ReadOnly Property StationId As Integer

    Public Sub New(mediaId As Integer, stationId As Integer)
        Me.MediaId = mediaId
        Me.StationId = stationId
    End Sub
End Class
