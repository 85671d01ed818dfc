' Stand-in for LinqToTwitter: which direct messages a DirectMessage query asks for.
Namespace LinqToTwitter

    Public Enum DirectMessageType
        ''' <summary>Messages sent to the authorised user (direct_messages).</summary>
        SentTo = 1
    End Enum

End Namespace
