' Stand-in for LinqToTwitter: the OAuth keys and tokens an authorizer signs its requests with.
Namespace LinqToTwitter

    Public Class InMemoryCredentials

        Public Property ConsumerKey As String = ""
        Public Property ConsumerSecret As String = ""
        ''' <summary>The access token, as issued by oauth/access_token.</summary>
        Public Property OAuthToken As String = ""
        ''' <summary>The access token's secret.</summary>
        Public Property AccessToken As String = ""

    End Class

End Namespace
