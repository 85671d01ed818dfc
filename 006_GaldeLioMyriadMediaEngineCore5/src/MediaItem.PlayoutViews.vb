Partial Public Class MediaItem

    ''' <summary>
    ''' The flattened list of the item tree with no date test: every related item may be chosen,
    ''' whatever its valid dates (the pad's mixdowns).
    ''' </summary>
    Public Function GetSelfAndRelatedAsFlattened(generator As Random) As MediaItems
        Return GetSelfAndRelatedAsFlattened(generator, Nothing)
    End Function

End Class
