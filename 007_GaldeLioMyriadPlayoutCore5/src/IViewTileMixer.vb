' A tile that, beyond IViewTile, exposes a settable MixerInterface.
Imports GaldeLio.MyriadDatabaseCore5

Public Interface IViewTileMixer
    Inherits IViewTile

    Property MixerInterface As MixerInterface

End Interface
