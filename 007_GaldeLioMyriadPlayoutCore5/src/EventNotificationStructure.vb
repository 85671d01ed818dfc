''' <summary>
''' A notification one tile sends to the others through IViewTileNotification.SendEventNotification.
''' The host hands it to each tile's EventSubscriber.
''' </summary>
Public Class EventNotificationStructure

    ''' <summary>
    ''' The kind of tile (or part) the notification comes from
    ''' </summary>
    Public Enum SourceEnum
        Media
        MediaView
        MediaPlayers
        LogView
        SegueEditor
    End Enum

    Public ReadOnly Property Source As SourceEnum
    ''' <summary>
    ''' One of the *NotificationMessage classes
    ''' </summary>
    Public ReadOnly Property Message As Object

    Public Sub New(source As SourceEnum, message As Object)
        Me.Source = source
        Me.Message = message
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Source}: {If(Message Is Nothing, "(none)", Message.GetType.Name)}"
    End Function
End Class
