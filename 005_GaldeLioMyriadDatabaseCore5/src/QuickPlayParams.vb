Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore5.PlayerOrderSettings
Imports System.Runtime.Serialization

''' <summary>
''' Parameters to launch a quickplay for a media item
''' </summary>
Public Class QuickPlayParams
    'Created this as a class rather than just use ByRef and a ton of parameters 
    'to make it easier to add more functionality in the future

    ''' <summary>
    ''' Allows quickplay to launch via the appropriate engine rather than Myriad.exe
    ''' </summary>
    <IgnoreDataMember>
    Public Property MediaEngine As MediaEngine

    ''' <summary>
    ''' Item to playback, automatically generates playlist elements from the item queue
    ''' </summary>
    Public Property Item As MyriadMediaEngineCore5.MediaItem

    ''' <summary>
    ''' Determines if single, prerolled next item, or square primary items is playing
    ''' </summary>
    Public Property PlayMode As QuickPlayMediaModeEnum

    ''' <summary>
    ''' Determines if the item is played from the network location or clipboard
    ''' </summary>
    Public Property PlayMediaSource As PlayMediaSourceEnum

    ''' <summary>
    ''' Determines what media players types are used to play the material
    ''' </summary>
    Public Property PlayerItemTypeOrder As ItemTypesEnum

    ''' <summary>
    ''' Allows a specific player to be used instead of automatic selection (Only works if you have one player of that type)
    ''' </summary>
    Public Property ForcePlayerIndex As Integer

    ''' <summary>
    ''' Determines if a quickplay item is still valid if delayed due to other windows opening like "Select Category"
    ''' </summary>
    Public Property ValidForDateTimeUtc As Date = Date.UtcNow

    ''' <summary>
    ''' Determines the seed used to get a specific, repeatable random result
    ''' </summary>
    Public Property RandomGeneratorSeed As Integer

    ''' <summary>
    ''' ValidForDateTimeUtc is set from its initializer in every constructor, so it records the time
    ''' the object was built, not the time it is played.
    ''' </summary>
    Public Sub New()
        'Parameterless constructor
    End Sub
    ''' <summary>
    ''' Passes Nothing as the engine to the five-argument constructor, so ForcePlayerIndex stays 0
    ''' and MediaEngine and MyriadDatabase stay Nothing.
    ''' </summary>
    Public Sub New(ByVal item As MyriadMediaEngineCore5.MediaItem, ByVal playMode As QuickPlayMediaModeEnum,
                   ByVal source As PlayMediaSourceEnum, ByVal playerOrder As ItemTypesEnum)
        '4 paremeter constuctor that doesn't force a player
        Me.New(Nothing, item, playMode, source, playerOrder)
    End Sub

    ''' <summary>
    ''' This sets the engine and a forced player index but leaves MyriadDatabase as Nothing.
    ''' </summary>
    Public Sub New(ByVal engine As MediaEngine, ByVal item As MyriadMediaEngineCore5.MediaItem, ByVal playMode As QuickPlayMediaModeEnum,
                   ByVal source As PlayMediaSourceEnum, ByVal forcePlayerIndex As Integer, ByVal playerItemTypeOrder As ItemTypesEnum)
        'This constructor gets used when a player is forced
        MediaEngine = engine
        Me.Item = item
        Me.PlayMode = playMode
        Me.PlayMediaSource = source
        Me.ForcePlayerIndex = forcePlayerIndex
        Me.PlayerItemTypeOrder = playerItemTypeOrder
    End Sub

    ''' <summary>
    ''' ForcePlayerIndex keeps its default of 0 and MyriadDatabase stays Nothing here.
    ''' </summary>
    Public Sub New(ByVal engine As MediaEngine, ByVal item As MyriadMediaEngineCore5.MediaItem, ByVal playMode As QuickPlayMediaModeEnum,
                   ByVal source As PlayMediaSourceEnum, ByVal playerItemTypeOrder As ItemTypesEnum)
        'Opens an item using the settingds for this user (ie. ShuffleRandom or not) and specific engine
        MediaEngine = engine
        Me.Item = item
        Me.PlayMode = playMode
        Me.PlayMediaSource = source
        Me.PlayerItemTypeOrder = playerItemTypeOrder
    End Sub

    ''' <summary>
    ''' This is the only constructor that sets MyriadDatabase. Its argument order differs from the
    ''' others, with engine after playerItemTypeOrder, so check positions when calling it.
    ''' </summary>
    Public Sub New(ByVal item As MyriadMediaEngineCore5.MediaItem, ByVal playMode As QuickPlayMediaModeEnum,
                   ByVal playMediaSource As PlayMediaSourceEnum, ByVal playerItemTypeOrder As ItemTypesEnum, ByVal engine As MediaEngine,
                   ByVal database As MyriadDatabaseBase, ByVal forcePlayerIndex As Integer)
        'Same as above, but extends the constructor to include forced players
        Me.Item = item
        Me.PlayMode = playMode
        Me.PlayMediaSource = playMediaSource
        Me.PlayerItemTypeOrder = playerItemTypeOrder
        MediaEngine = engine
        MyriadDatabase = database
        Me.ForcePlayerIndex = forcePlayerIndex
    End Sub

    ''' <summary>
    ''' Like MediaEngine, this is excluded from data contract serialization, so after deserializing
    ''' it is Nothing and must be assigned again before use.
    ''' </summary>
    <IgnoreDataMember>
    Public Property MyriadDatabase As MyriadDatabaseBase
End Class
