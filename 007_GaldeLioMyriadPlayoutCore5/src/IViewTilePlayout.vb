Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports Prism.Commands

''' <summary>
''' A View Tile that shows and plays the log of a station
''' </summary>
Public Interface IViewTilePlayout
    Inherits IViewTileDatabase

    Property Log As ILog
    Property StationInfo As StationInfo
    Property StationRecentInfo As StationRecentInformation
    ''' <summary>
    ''' Plays the tile's selected item
    ''' </summary>
    ReadOnly Property PlayItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?)
End Interface
