' Stand-in for LinqToTwitter: which statuses a Status query asks for.
Namespace LinqToTwitter

    Public Enum StatusType
        ''' <summary>The timeline of the user named by ScreenName (statuses/user_timeline).</summary>
        User = 0
    End Enum

End Namespace
