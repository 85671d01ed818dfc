''' <summary>
''' The preferences a SmartInfo tile keeps in a layout (one of the tile preference kinds the layout
''' serializer knows); it has no settings of its own beyond the base's custom preferences.
''' </summary>
Public Class SmartInfoTilePreferences
    Inherits TilePreferencesBase

    ''' <summary>Adds nothing to props or metrics.</summary>
    Public Overrides Sub GetPreferenceMetrics(props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
    End Sub

End Class
