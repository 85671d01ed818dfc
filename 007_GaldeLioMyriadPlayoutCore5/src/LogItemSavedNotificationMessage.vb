Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A log item was written to a station's log
''' </summary>
Public Class LogItemSavedNotificationMessage
    Public ReadOnly Property StationId As Integer
    Public ReadOnly Property ItemSequence As LogItemSequence

    Public Sub New(stationId As Integer, itemSequence As LogItemSequence)
        Me.StationId = stationId
        Me.ItemSequence = itemSequence
    End Sub
End Class
