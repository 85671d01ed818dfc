' Stand-in for the event arguments of the GaldeLio SMX 5 mixer engine's player.
Namespace GaldeLio.Smx5
    Public Class SmxPlayerOpenedEventArgs : Inherits EventArgs : End Class
    Public Class SmxPlayerCuedEventArgs : Inherits EventArgs : End Class
    Public Class SmxPlayerStartedEventArgs : Inherits EventArgs : End Class
    Public Class SmxPlayerPausedEventArgs : Inherits EventArgs : End Class
    Public Class SmxPlayerStoppedEventArgs : Inherits EventArgs : End Class
    Public Class SmxPlayerSeekedEventArgs : Inherits EventArgs : End Class
    Public Class SmxPlayerClosedEventArgs : Inherits EventArgs : End Class
    Public Class SmxLoopStartedEventArgs : Inherits EventArgs : End Class

    Public Class SmxLoopEndedEventArgs
        Inherits EventArgs
        Public Sub New(repeatsCompleted As Integer)
            Me.RepeatsCompleted = repeatsCompleted
        End Sub
        Public ReadOnly Property RepeatsCompleted As Integer
    End Class

    Public Class SmxPlayerAudioEndReachedEventArgs
        Inherits EventArgs
        Public Sub New(reason As SmxTypes.AudioEndReachedReasonEnum, reasonDescription As String, playedDuration As TimeSpan)
            Me.Reason = reason
            Me.ReasonDescription = reasonDescription
            Me.PlayedDuration = playedDuration
        End Sub
        Public ReadOnly Property Reason As SmxTypes.AudioEndReachedReasonEnum
        Public ReadOnly Property ReasonDescription As String
        Public ReadOnly Property PlayedDuration As TimeSpan
    End Class
End Namespace
