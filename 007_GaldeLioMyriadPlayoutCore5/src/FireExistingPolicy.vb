''' <summary>
''' What PlayOutController.FireMediaAsync does when the media item it is asked to fire is already on
''' a player.
''' </summary>
Public Enum FireExistingPolicy
    ''' <summary>Always fire a copy of the item on a free player, leaving the other player alone.</summary>
    AlwaysSnapshot = 0
End Enum
