Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    ''' <summary>A candidate item of a category (or deck) for the scheduler.</summary>
    Public Class CategoryItem
        Public Property MediaInfo As MediaItemInfo
        ''' <summary>The media item, read once the candidate is chosen.</summary>
        Public Property MediaItem As MediaItem
        ''' <summary>The deck entry when the candidate comes from a scheduling deck.</summary>
        Public Property MediaDeckItem As Media.MediaDeckItem
        ''' <summary>How long ago the item last played.</summary>
        Public Property Separation As TimeSpan
        ''' <summary>Set when an unbreakable rule rejected the item, so later passes skip it.</summary>
        Public Property AlreadyHardRejected As Boolean

        Public Overrides Function ToString() As String
            Return $"Media {If(MediaInfo?.MediaId, 0)}"
        End Function
    End Class

End Namespace
