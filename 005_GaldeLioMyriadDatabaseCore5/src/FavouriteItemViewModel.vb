Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' One favourite button: its place (FavouriteIndex, from 1) in a set of a given type, the media
''' item assigned to it and the player it last played on. With AttachToMediaItemEvents, a change
''' to the media item refreshes the button.
''' </summary>
Public Class FavouriteItemViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New(favouriteIndex As Integer, setType As DbCoreShared.FavouritesTypeEnum)
        Me.FavouriteIndex = favouriteIndex
        Me.SetType = setType
    End Sub

    Public ReadOnly Property FavouriteIndex As Integer
    Public ReadOnly Property SetType As DbCoreShared.FavouritesTypeEnum

    ''' <summary>True to refresh the button whenever the assigned media item changes.</summary>
    Public Property AttachToMediaItemEvents As Boolean = True

    Private _MediaItem As MediaItem
    Public Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
        Set(value As MediaItem)
            If _MediaItem IsNot Nothing Then RemoveHandler _MediaItem.PropertyChanged, AddressOf MediaItemPropertyChanged
            _MediaItem = value
            If _MediaItem IsNot Nothing AndAlso AttachToMediaItemEvents Then AddHandler _MediaItem.PropertyChanged, AddressOf MediaItemPropertyChanged
            NotifyPropertyChanged(Nothing)
        End Set
    End Property

    Private Sub MediaItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        NotifyPropertyChanged(Nothing)
    End Sub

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

    Public ReadOnly Property MediaId As Integer
        Get
            Return If(_MediaItem?.MediaId, 0)
        End Get
    End Property

    Public ReadOnly Property ItemTitle As String
        Get
            Return If(_MediaItem?.ItemTitle, "")
        End Get
    End Property

    Public ReadOnly Property ItemReference As String
        Get
            Return If(_MediaItem?.ExternalReference, "")
        End Get
    End Property

    Public ReadOnly Property IsSweeper As Boolean
        Get
            Return _MediaItem IsNot Nothing AndAlso _MediaItem.IsSweeper
        End Get
    End Property

    Public ReadOnly Property ContentType As MediaItem.ContentTypesEnum
        Get
            Return If(_MediaItem?.ContentType, MediaItem.ContentTypesEnum.AudioFile)
        End Get
    End Property

End Class
