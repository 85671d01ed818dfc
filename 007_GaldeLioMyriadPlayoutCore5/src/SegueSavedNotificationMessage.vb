Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A segue editor saved these log items of a station
''' </summary>
Public Class SegueSavedNotificationMessage
    Public ReadOnly Property StationId As Integer
    Public ReadOnly Property ItemSequences As List(Of LogItemSequence)

    Public Sub New(stationId As Integer, itemSequences As List(Of LogItemSequence))
        Me.StationId = stationId
        Me.ItemSequences = itemSequences
    End Sub
End Class
