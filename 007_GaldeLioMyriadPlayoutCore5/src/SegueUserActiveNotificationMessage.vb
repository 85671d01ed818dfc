''' <summary>
''' The user is working in a segue editor of a station
''' </summary>
Public Class SegueUserActiveNotificationMessage
    Public ReadOnly Property StationId As Integer

    Public Sub New(stationId As Integer)
        Me.StationId = stationId
    End Sub
End Class
