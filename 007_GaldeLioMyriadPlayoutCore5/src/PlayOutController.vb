Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Fires media onto the media engine's players from anywhere in the playout (favourites, cart
''' buttons): one Global controller, given its media engine by the host when the engine starts.
''' </summary>
Public Class PlayOutController

    ''' <summary>The playout's controller.</summary>
    Public Shared ReadOnly Property [Global] As New PlayOutController

    ''' <summary>The engine whose players the controller fires media on; Nothing until the host sets it.</summary>
    Public Property MediaEngine As MediaEngine

    ''' <summary>
    ''' Cues a media item on a free player (the preview player's kind when sampling, otherwise a
    ''' favourite's) and, when play is True, plays it. Returns the player used, or Nothing when none
    ''' could take the item.
    ''' </summary>
    ''' <param name="selectAtStartup">Cue the item at its start (True) or leave the player's position where the cue puts it.</param>
    ''' <param name="userAction">The user fired it (True) or the program did.</param>
    Public Async Function FireMediaAsync(mediaItem As MediaItem, selectAtStartup As Boolean, userAction As Boolean, existingPolicy As FireExistingPolicy,
                                         Optional isSampling As Boolean = False, Optional play As Boolean = True) As Task(Of MediaPlayerBase)
        Dim engine As MediaEngine = MediaEngine
        If engine Is Nothing OrElse mediaItem Is Nothing Then Return Nothing

        Dim actionSource = If(userAction, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Automation)
        Dim playSource = If(isSampling, MediaEngCoreShared.PlayMediaSourceEnum.Preview, MediaEngCoreShared.PlayMediaSourceEnum.Favourites)

        Dim itemType = If(isSampling, PlayerOrderSettings.ItemTypesEnum.PreviewItem, PlayerOrderSettings.ItemTypesEnum.FavouriteItem)
        Dim player As MediaPlayerBase = engine.GetAvailablePlayerByItemType(mediaItem.EffectiveContentType, itemType)
        If player Is Nothing Then Return Nothing

        If Not Await player.CueItemAsync(mediaItem.DeepCopy(), New MediaPlayerBase.ItemParams(actionSource, playSource)) Then Return Nothing
        If selectAtStartup Then Await player.SeekActualPositionAsync(TimeSpan.Zero, actionSource)
        If play Then Await player.PlayAsync(actionSource)
        Return player
    End Function

End Class
