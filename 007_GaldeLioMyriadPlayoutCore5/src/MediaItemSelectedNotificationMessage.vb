''' <summary>
''' A media item was selected in a view: Item is the view's item (a log item or a media item view
''' model)
''' </summary>
Public Class MediaItemSelectedNotificationMessage
    Public ReadOnly Property Item As Object
    Public ReadOnly Property StationId As Integer

    Public Sub New(item As Object, stationId As Integer)
        Me.Item = item
        Me.StationId = stationId
    End Sub
End Class
