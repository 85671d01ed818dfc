' Stand-in for LinqToTwitter: whether a query asks for the whole text of long tweets.
Namespace LinqToTwitter

    Public Enum TweetMode
        Compat = 0
        ''' <summary>Statuses carry FullText (tweet_mode=extended).</summary>
        Extended = 1
    End Enum

End Namespace
