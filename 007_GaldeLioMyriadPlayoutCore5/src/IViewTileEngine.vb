Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A View Tile that plays media through the media engine
''' </summary>
Public Interface IViewTileEngine
    Inherits IViewTile

    Property MediaEngine As MediaEngine
    ''' <summary>
    ''' The media list shared by the tiles for the items they play
    ''' </summary>
    Property PadMediaList As MediaList
End Interface
