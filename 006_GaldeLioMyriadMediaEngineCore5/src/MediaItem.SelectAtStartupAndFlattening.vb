Partial Public Class MediaItem

    ''' <summary>
    ''' Fired from a favourite, the player goes back to the item's start (True) rather than
    ''' keeping the position its cue gave.
    ''' </summary>
    Public Property SelectAtStartup As Boolean

    ''' <summary>
    ''' The flattened list of the item tree with no date test: every related item may be chosen,
    ''' whatever its valid dates (the pad's mixdowns).
    ''' </summary>
    Public Function GetSelfAndRelatedAsFlattened(generator As Random) As MediaItems
        Return GetSelfAndRelatedAsFlattened(generator, Nothing)
    End Function

End Class
