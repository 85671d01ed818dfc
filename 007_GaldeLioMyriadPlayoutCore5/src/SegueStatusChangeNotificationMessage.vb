''' <summary>
''' The status of a station's segue editor changed
''' </summary>
Public Class SegueStatusChangeNotificationMessage
    Public ReadOnly Property StationId As Integer
    Public ReadOnly Property Status As SegueEditor.StatusEnum

    Public Sub New(stationId As Integer, status As SegueEditor.StatusEnum)
        Me.StationId = stationId
        Me.Status = status
    End Sub
End Class
