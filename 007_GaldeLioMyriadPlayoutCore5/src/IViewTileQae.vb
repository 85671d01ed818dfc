Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands

''' <summary>
''' A View Tile that works with the station's automatic playout (QAE)
''' </summary>
Public Interface IViewTileQae
    Inherits IViewTile

    Property Qae As QnxtAudioEngine
    ''' <summary>
    ''' Cues the tile's selected item
    ''' </summary>
    ReadOnly Property CueItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?)
    ''' <summary>
    ''' Previews the tile's selected item
    ''' </summary>
    ReadOnly Property PreviewItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum?)
End Interface
