Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' One favourite button, a media item view coloured from the database like the others: its place
''' (FavouriteIndex, from 1) in a set of a given type, the media item assigned to it and the player
''' it last played on. With AttachToMediaItemEvents, a change to the media item refreshes the button.
''' </summary>
Public Class FavouriteItemViewModel
    Inherits MediaItemViewModel

    Public Sub New(favouriteIndex As Integer, setType As DbCoreShared.FavouritesTypeEnum)
        _ObserveChanges = True
        Me.FavouriteIndex = favouriteIndex
        Me.SetType = setType
    End Sub

    Public ReadOnly Property FavouriteIndex As Integer
    Public ReadOnly Property SetType As DbCoreShared.FavouritesTypeEnum

    ''' <summary>True to refresh the button whenever the assigned media item changes.</summary>
    Public Property AttachToMediaItemEvents As Boolean
        Get
            Return _ObserveChanges
        End Get
        Set(value As Boolean)
            _ObserveChanges = value
        End Set
    End Property

    Private _MediaPlayer As MediaPlayerBase
    ''' <summary>The player the item was last played on.</summary>
    Public Property MediaPlayer As MediaPlayerBase
        Get
            Return _MediaPlayer
        End Get
        Set(value As MediaPlayerBase)
            _MediaPlayer = value
            NotifyPropertyChanged(NameOf(MediaPlayer))
        End Set
    End Property

    Public ReadOnly Property ItemReference As String
        Get
            Return If(MediaItem?.ExternalReference, "")
        End Get
    End Property

    Public ReadOnly Property IsSweeper As Boolean
        Get
            Return MediaItem IsNot Nothing AndAlso MediaItem.IsSweeper
        End Get
    End Property

End Class
