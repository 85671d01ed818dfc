Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A View Tile that uses the hardware lines
''' </summary>
Public Interface IViewTileHardware
    Inherits IViewTile

    Property HardwareManager As Hardware.HardwareManager
End Interface
