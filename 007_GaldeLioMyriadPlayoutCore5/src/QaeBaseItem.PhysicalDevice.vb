Partial Public MustInherit Class QaeBaseItem

    ''' <summary>
    ''' The device the item plays on at this computer: a media item's player, Nothing for the other
    ''' kinds. Set to Nothing, a media item lets go of its player (as a remote client does with the
    ''' items it receives, the server's players not being its own); set to a player, it adopts it.
    ''' </summary>
    Public Property PhysicalDevice As MediaDeviceBase
        Get
            Return TryCast(Me, QaeMediaItem)?.MediaPlayer
        End Get
        Set(value As MediaDeviceBase)
            Dim mediaItem = TryCast(Me, QaeMediaItem)
            If mediaItem Is Nothing Then Return
            If value Is Nothing Then
                mediaItem.DoCompletedWork()
            Else
                mediaItem.AdoptPlayer(TryCast(value, MediaPlayerBase))
            End If
        End Set
    End Property

End Class
