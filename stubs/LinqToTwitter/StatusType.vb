' Stand-in for LinqToTwitter: which statuses a Status query asks for.
Namespace LinqToTwitter

    Public Enum StatusType
        ''' <summary>The timeline of the user named by ScreenName (statuses/user_timeline).</summary>
        User = 0
        ''' <summary>The authorised user's home timeline (statuses/home_timeline).</summary>
        Home = 1
        ''' <summary>Tweets mentioning the authorised user (statuses/mentions_timeline).</summary>
        Mentions = 2
    End Enum

End Namespace
