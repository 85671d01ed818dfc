' Gives the tile preference types one abstract base under the shared preferences base, and names
' each subtype so data contract serialization can handle it where the base is declared.
Imports System.Runtime.Serialization

<KnownType(GetType(MediaGridTilePreferences))>
<KnownType(GetType(MediaLibraryTilePreferences))>
<KnownType(GetType(LogTilePreferences))>
<KnownType(GetType(FavouritesTilePreferences))>
<KnownType(GetType(QuickPlayTilePreferences))>
<KnownType(GetType(PadTilePreferences))>
<KnownType(GetType(SegEditTilePreferences))>
<KnownType(GetType(SmartInfoTilePreferences))>
Public MustInherit Class TilePreferencesBase
    Inherits MyriadDatabaseCore5.PreferencesBase

End Class
