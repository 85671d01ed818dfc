''' <summary>
''' What PlayOutController.FireMediaAsync does when the media item it is asked to fire is already on
''' a player.
''' </summary>
Public Enum FireExistingPolicy
    ''' <summary>Always fire a copy of the item on a free player, leaving the other player alone.</summary>
    AlwaysSnapshot = 0
    ''' <summary>Use the player that holds the item: start it again from the top.</summary>
    RestartExisting = 1
    ''' <summary>A player that holds the item is stopped (closed) instead, as a cart button toggles.</summary>
    StopExisting = 2
End Enum
