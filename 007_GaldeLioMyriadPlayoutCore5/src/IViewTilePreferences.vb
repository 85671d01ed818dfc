''' <summary>
''' Represents a view that can be used to modify their preferences
''' </summary>
''' <remarks></remarks>
Public Interface IViewTilePreferences
    ''' <summary>
    ''' Resets the preferences for that view
    ''' </summary>
    ''' <remarks></remarks>
    Sub ResetPreferences()
End Interface
