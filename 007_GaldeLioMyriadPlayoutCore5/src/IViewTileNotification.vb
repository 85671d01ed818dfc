''' <summary>
''' Sends a notification message to the system notification host
''' </summary>
''' <remarks></remarks>
Public Interface IViewTileNotification

    ''' <summary>
    ''' The sender is typed as the interface, so handlers can use it without casting from
    ''' Object.
    ''' </summary>
    Event SendEventNotification(ByVal sender As IViewTileNotification, ByVal notification As EventNotificationStructure)

    ''' <summary>
    ''' Receives the notifications of the other tiles
    ''' </summary>
    ReadOnly Property EventSubscriber As EventSubscriber

End Interface
