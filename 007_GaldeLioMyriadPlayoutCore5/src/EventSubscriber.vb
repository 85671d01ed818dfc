''' <summary>
''' Receives the notifications the host passes on from the other tiles, and raises OnNextEvent for
''' each one for the tile that owns it.
''' </summary>
Public Class EventSubscriber
    Implements IObserver(Of EventNotificationStructure)

    Public Class OnNextEventEventArgs
        Inherits EventArgs

        Public ReadOnly Property Notification As EventNotificationStructure

        Public Sub New(notification As EventNotificationStructure)
            Me.Notification = notification
        End Sub
    End Class

    Public Event OnNextEvent(sender As EventSubscriber, e As OnNextEventEventArgs)

    ''' <summary>
    ''' True once the source has completed or failed; later notifications are ignored.
    ''' </summary>
    Public ReadOnly Property IsCompleted As Boolean

    Public Sub OnNext(value As EventNotificationStructure) Implements IObserver(Of EventNotificationStructure).OnNext
        If value Is Nothing OrElse IsCompleted Then Return
        RaiseEvent OnNextEvent(Me, New OnNextEventEventArgs(value))
    End Sub

    Public Sub OnError([error] As Exception) Implements IObserver(Of EventNotificationStructure).OnError
        ___BRDebug.Append($"EventSubscriber.OnError: {[error]?.Message}", DebugMode.Normal, DebugIndent.None)
        _IsCompleted = True
    End Sub

    Public Sub OnCompleted() Implements IObserver(Of EventNotificationStructure).OnCompleted
        _IsCompleted = True
    End Sub
End Class
