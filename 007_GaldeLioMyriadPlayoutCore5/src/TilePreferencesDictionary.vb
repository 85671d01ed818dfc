' Maps string keys to tile preferences, serialized with entries named Items.
Imports System.Runtime.Serialization

<CollectionDataContract(Name:="TilePreferencesDictionary", ItemName:="Items")>
Public Class TilePreferencesDictionary
  Inherits Dictionary(Of String, TilePreferencesBase)

End Class
