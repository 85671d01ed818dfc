Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A log item was highlit in a log view, with the log items shown around it
''' </summary>
Public Class LogItemHighlitNotificationMessage
    Public ReadOnly Property StationId As Integer
    Public ReadOnly Property LogItem As LogItem
    Public ReadOnly Property RelatedLogItems As LogItems

    Public Sub New(stationId As Integer, logItem As LogItem, relatedLogItems As LogItems)
        Me.StationId = stationId
        Me.LogItem = logItem
        Me.RelatedLogItems = relatedLogItems
    End Sub
End Class
