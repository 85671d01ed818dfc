Namespace News.SendTo
''' <summary>
''' A place stories can be published to (see NewsDatabaseSettings.SendToLocations).
''' </summary>
Public Class SendToLocation
End Class

''' <summary>
''' How a story is published to a send-to location.
''' </summary>
Public Class SendToParams
End Class
End Namespace
