' Stand-in for LinqToTwitter: the keys and tokens an IAuthorizer starts from and fills in.
Namespace LinqToTwitter

    Public Class InMemoryCredentialStore

        Public Property ConsumerKey As String = ""
        Public Property ConsumerSecret As String = ""
        ''' <summary>The user's access token (empty until a PIN sign-in gives one).</summary>
        Public Overridable Property OAuthToken As String = ""
        ''' <summary>The access token's secret.</summary>
        Public Overridable Property OAuthTokenSecret As String = ""
        ''' <summary>The screen name the access token belongs to, when the API said.</summary>
        Public Property ScreenName As String = ""

        ''' <summary>True when the store has both consumer keys and an access token with its secret.</summary>
        Public ReadOnly Property HasAllCredentials As Boolean
            Get
                Return Not String.IsNullOrEmpty(ConsumerKey) AndAlso Not String.IsNullOrEmpty(ConsumerSecret) AndAlso
                       Not String.IsNullOrEmpty(OAuthToken) AndAlso Not String.IsNullOrEmpty(OAuthTokenSecret)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The store of a SingleUserAuthorizer: the access token and secret that an earlier sign-in
    ''' gave, under the names the application's settings page uses. They are the OAuth token and
    ''' secret of the base store.
    ''' </summary>
    Public Class SingleUserInMemoryCredentialStore
        Inherits InMemoryCredentialStore

        Public Property AccessToken As String
            Get
                Return OAuthToken
            End Get
            Set(value As String)
                OAuthToken = value
            End Set
        End Property

        Public Property AccessTokenSecret As String
            Get
                Return OAuthTokenSecret
            End Get
            Set(value As String)
                OAuthTokenSecret = value
            End Set
        End Property

    End Class

End Namespace
