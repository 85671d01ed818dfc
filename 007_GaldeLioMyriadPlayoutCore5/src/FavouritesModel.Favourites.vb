Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5

' The favourites model's watch on the current set's buttons.
Partial Public Class FavouritesModel

    ''' <summary>Which button of the current set changed (its FavouriteIndex).</summary>
    Public Class CurrentSetKeyChangedEventArgs
        Inherits EventArgs

        Public Sub New(key As Integer)
            Me.Key = key
        End Sub

        Public ReadOnly Property Key As Integer
    End Class

    Public Delegate Sub CurrentSetFavouriteChangedEventHandler(sender As FavouritesModel, e As CurrentSetKeyChangedEventArgs)

    ''' <summary>A button of the current set was given another media item (or emptied).</summary>
    Public Event CurrentSetFavouriteChanged As CurrentSetFavouriteChangedEventHandler

    ''' <summary>
    ''' The set whose favourites carry Favourite_PropertyChanged. It is kept so that, when the
    ''' current set changes, the handlers are removed from the same objects they were added to.
    ''' </summary>
    Private _WatchedSet As FavouritesSet

    ''' <summary>
    ''' The old set is unhooked before the new one is hooked, so its changes stop raising
    ''' CurrentSetFavouriteChanged. FavouritesList is read only at this moment, so favourites added
    ''' to it later are not watched.
    ''' </summary>
    Private Sub Me_CurrentSetChanged(sender As FavouritesModel, e As CurrentSetChangedEventArgs) Handles Me.CurrentSetChanged
        If _WatchedSet IsNot Nothing Then
            For Each favourite In _WatchedSet.FavouritesList
                RemoveHandler favourite.PropertyChanged, AddressOf Favourite_PropertyChanged
            Next
        End If
        _WatchedSet = e.CurrentSet
        If _WatchedSet IsNot Nothing Then
            For Each favourite In _WatchedSet.FavouritesList
                AddHandler favourite.PropertyChanged, AddressOf Favourite_PropertyChanged
            Next
        End If
    End Sub

    Private Sub Favourite_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim favourite = TryCast(sender, FavouriteItemViewModel)
        If favourite Is Nothing Then Return
        ' An empty or null name means every property changed, so it counts as a media change.
        ' Example: favourite with FavouriteIndex 3 raises PropertyChanged("MediaItem") → event
        ' with Key 3. Other properties are ignored.
        If String.IsNullOrEmpty(e.PropertyName) OrElse e.PropertyName = NameOf(FavouriteItemViewModel.MediaItem) Then
            RaiseEvent CurrentSetFavouriteChanged(Me, New CurrentSetKeyChangedEventArgs(favourite.FavouriteIndex))
        End If
    End Sub

End Class
