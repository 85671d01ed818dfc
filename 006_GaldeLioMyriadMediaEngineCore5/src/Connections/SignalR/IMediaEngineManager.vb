Imports GaldeLio.MyriadCore5.Connections.Responses

Namespace Connections.SignalR
    ''' <summary>
    ''' See <see cref="Hubs.EngineHostMediaEngineHub"/> for the implementation of this interface
    ''' </summary>
    Public Interface IMediaEngineManager
        ''' <summary>
        ''' Gets the version of the Media Engine
        ''' </summary>
        ''' <returns>Version information</returns>
        Function GetApplicationVersion() As Task(Of ObjectResult(Of MyriadCore5.CoreClasses.ApplicationVersion))
        ''' <summary>
        '''     Name of active profile
        ''' </summary>
        Function GetProfileName() As StringResult
        ''' <summary>
        '''     Check whether the user is authenticated
        ''' </summary>
        Function IsAuthenticated() As Boolean
        ''' <summary>
        '''     Get the instance guid of the media engine hosting the player
        ''' </summary>
        Function GetMediaEngineInstanceGuid() As ObjectResult(Of Guid)
        ''' <summary>
        '''     Get the number of players available
        ''' </summary>
        Function GetNumberPlayers() As IntegerResult
        ''' <summary>
        '''     Get the configuration of the Media Engine
        ''' </summary>
        Function GetMediaEngineSettings() As ObjectResult(Of MediaEngineSettings)
        ''' <summary>
        '''     Gets the current state of the players
        ''' </summary>
        Function GetPlayersState() As ObjectResult(Of List(Of MediaPlayerSummaryState))
        ''' <summary>
        '''     Start events from the engine to this client
        ''' </summary>
        Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        ''' <summary>
        '''     Stop events from the engine to this client
        ''' </summary>
        Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        ''' <summary>
        '''     Closes the player
        ''' </summary>
        ''' <param name="playerReference">Player reference</param>
        Function ClosePlayerAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Cues an item
        ''' </summary>
        ''' <remarks>Will deal with starting from where the item has been seeked</remarks>
        Function CueItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)

        ''' <summary>
        '''     Re-Cues an item (either the one specfied, or the last one played)
        ''' </summary>
        ''' <remarks>Will deal with starting from where the item has been seeked</remarks>
        Function ReCueAsync(playerReference As Integer,  actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Play an item
        ''' </summary>
        ''' <remarks>Cue then Play</remarks>
        ''' <param name="playerReference">Player to run on</param>
        ''' <param name="newMediaItem">Item to play</param>
        Function PlayItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)

        ''' <summary>
        '''     Start playing
        ''' </summary>
        ''' <remarks>Basically the same as Resume, but will always do an audio play</remarks>
        Function PlayAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Pauses the outputs for the player
        ''' </summary>
        Function PauseAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Cue an item at a particular segment
        ''' </summary>
        ''' <remarks>Will deal with starting from where the item has been seeked</remarks>
        Function CueItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming,
                                     segmentType As MediaPlayerState.SegmentTypeEnum,
                                     params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)

        ''' <summary>
        '''     Play an item at a particular segment
        ''' </summary>
        ''' <remarks>Cue then Play</remarks>
        Function PlayItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming,
                                      segmentType As MediaPlayerState.SegmentTypeEnum,
                                      params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)

        ''' <summary>
        '''     Plays a MediaList
        ''' </summary>
        Function CueListAsync(playerReference As Integer, mediaList As MediaList, params As MediaPlayerBase.ItemParams) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Clears the list
        ''' </summary>
        Function ListClearItemsAsync(playerReference As Integer) As Task(Of BooleanResult)

        ''' <summary>
        '''     Seek to a particular point in the mediaItem which has already been cued
        ''' </summary>
        ''' <remarks>If asks for a new mediaItem then cues the new item</remarks>
        Function SeekItemAsync(playerReference As Integer, newMediaItem As MediaItem, newPosition As TimeSpan,
                               params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)

        ''' <summary>
        '''     Jumps to a particular point in the current MediaItem
        ''' </summary>
        ''' <remarks>No MediaItem specified, so just seeks it.  No pre-loading</remarks>
        Function SeekActualPositionAsync(playerReference As Integer, newPosition As TimeSpan,
                                         actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Jumps to a particular point in the current MediaItem
        ''' </summary>
        ''' <remarks>No MageItem specified, so just seeks it.  No pre-loading</remarks>
        ''' <param name="playerReference">Player to use</param>
        ''' <param name="seekPercentage">Percentage to seek to</param>
        Function SeekActualPercentAsync(playerReference As Integer, seekPercentage As Double,
                                        actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Jumps to a particular point in the current MediaItem
        ''' </summary>
        ''' <remarks>No MediaItem specified, so just seeks it.  No pre-loading</remarks>
        Function SeekPositionAsync(playerReference As Integer, newPosition As TimeSpan,
                                   actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Jumps to a particular point in the current MediaItem
        ''' </summary>
        ''' <remarks>No MediaItem specified, so just seeks it.  No pre-loading</remarks>
        ''' <param name="playerReference">Player to use</param>
        ''' <param name="seekPercentage">Percentage to seek to</param>
        Function SeekPercentAsync(playerReference As Integer, seekPercentage As Double,
                                  actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)

        ''' <summary>
        '''     Sets the volume change to do immediately
        ''' </summary>
        ''' <param name="playerReference">Player to change</param>
        ''' <param name="newVolume">New volume</param>
        Function SetCurrentVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult)

        ''' <summary>
        '''     Change the default volume
        ''' </summary>
        Function SetDefaultVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult)

        ''' <summary>
        '''     Add or updates a volume change
        ''' </summary>
        Function AddOrUpdateVolumeChangeAsync(playerReference As Integer, change As SmoothStream5.VolumeChange) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Removes a volume change
        ''' </summary>
        ''' <remarks>Not for the default change</remarks>
        Function RemoveVolumeChangeAsync(playerReference As Integer, changeReference As MediaPlayerState.VolumeChangeReasonEnum) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Gets the list of active volume changes
        ''' </summary>
        Function GetVolumeChangeReferencesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of Integer)))

        ''' <summary>
        '''     Gets the list of active volume changes
        ''' </summary>
        Function GetVolumeChangesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of SmoothStream5.VolumeChange)))

        ''' <summary>
        '''     Execute a fade on a player using the fade out volume
        ''' </summary>
        Function FadeAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single,
                           changeReference As MediaPlayerState.VolumeChangeReasonEnum) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Execute a fade on a player using the fade to to volume
        ''' </summary>
        Function FadeToAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, toVolume As Single,
                             changeReference As MediaPlayerState.VolumeChangeReasonEnum) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Add or updates a position notification
        ''' </summary>
        Function AddPositionNotificationAsync(playerReference As Integer,
                                              position As SmoothStream5.AudioPlayer.PositionNotification) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Removes a position notification
        ''' </summary>
        Function RemovePositionNotificationAsync(playerReference As Integer, notifyReference As Long, userData As Long) _
            As Task(Of BooleanResult)

        ''' <summary>
        '''     Set the preview mode for the player
        ''' </summary>
        ''' <param name="playerReference">Reference of the player to run on</param>
        ''' <param name="newPreviewMode">New Preview Mode</param>
        Function SetPreviewModeAsync(playerReference As Integer, newPreviewMode As Boolean) As Task(Of BooleanResult)

        ''' <summary>
        '''     Tries to exit the current loop on the specified player
        ''' </summary>
        ''' <param name="playerReference">Reference of the player to exit from a Loop</param>
        ''' <param name="jumpToLoopEnd">Should the end of the loop be skipped or not</param>
        Function CompleteActiveLoopAsync(playerReference As Integer, jumpToLoopEnd As Boolean) As Task(Of BooleanResult)

        ''' <summary>
        '''     Gets the active loop on the specified player (if any)
        ''' </summary>
        Function GetActiveLoopAsync(playerReference As Integer) As Task(Of ObjectResult(Of MediaLoopTiming))
    End Interface

    Public Interface IRemoteMediaPlayerCallback
        ''' <summary>
        '''     Something has happened to the player
        ''' </summary>
        Sub MediaPlayerAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)

        ''' <summary>
        '''     Something has happened to the player while in PREVIEW mode
        ''' </summary>
        Sub MediaPlayerPreviewAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)

        ''' <summary>
        '''     The cued or playing item has changed
        ''' </summary>
        Sub MediaPlayerMediaItemChanged(playerReference As Integer, mediaItem As MediaItem)

        ''' <summary>
        '''     An item has been cued
        ''' </summary>
        ''' <remarks>Includes start position and duration</remarks>
        Sub MediaPlayerItemCued(playerReference As Integer, item As ItemCuedEventArgs)

        ''' <summary>
        '''     The audio position or levels have changed
        ''' </summary>
        Sub MediaPlayerPositionLevelsChanged(playerReference As Integer, e As RemoteMediaEngine.PositionLevelChangedEventArgs)

        ''' <summary>
        '''     The current volume has changed
        ''' </summary>
        Sub MediaPlayerCurrentVolumeChanged(playerReference As Integer, newVolume As Single)

        ''' <summary>
        '''     The default volume has changed
        ''' </summary>
        ''' <remarks>Default is always volume change reference SmoothStream.PLAYER_VOLUME_CHANGE_REFERENCE_DEFAULT</remarks>
        Sub MediaPlayerDefaultVolumeChanged(playerReference As Integer, newVolume As Single)

        ''' <summary>
        '''     A positions notification has fired
        ''' </summary>
        Sub MediaPlayerPositionNotification(playerReference As Integer, args As SmoothStream5.AudioPlayer.PositionNotifyEventArgs)
    End Interface
End Namespace
