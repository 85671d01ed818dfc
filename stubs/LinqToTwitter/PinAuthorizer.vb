' Stand-in for LinqToTwitter: OAuth 1.0a PIN ("out of band") authorisation, and the HTTP calls of
' a TwitterContext made with its credentials. Requests carry the OAuth keys and tokens in the
' Authorization header but no signature: the Twitter API stand-in checks the tokens only.
Namespace LinqToTwitter

    Public Class PinAuthorizer
        Inherits AuthorizerBase

        Public Property Credentials As New InMemoryCredentials
        Public Property OAuthRequestTokenUrl As String = "https://api.twitter.com/oauth/request_token"
        Public Property OAuthAuthorizeUrl As String = "https://api.twitter.com/oauth/authorize"
        Public Property OAuthAccessTokenUrl As String = "https://api.twitter.com/oauth/access_token"
        ''' <summary>Shows the user the page (address given) where Twitter hands out the PIN.</summary>
        Public Property GoToTwitterAuthorization As Action(Of String)
        ''' <summary>Returns the PIN the user was given.</summary>
        Public Property GetPin As Func(Of String)

        Public ReadOnly Property IsAuthorized As Boolean
            Get
                Return Not String.IsNullOrEmpty(Credentials.OAuthToken) AndAlso Not String.IsNullOrEmpty(Credentials.AccessToken)
            End Get
        End Property

        ''' <summary>
        ''' Gets a request token, sends the user to the authorisation page, swaps the token and the
        ''' PIN for an access token and keeps it in Credentials. A refused PIN throws WebException.
        ''' </summary>
        Public Sub Authorize()
            Dim RequestToken = GetRequestToken()
            Dim Pin As String = AskForPin(RequestToken)
            KeepAccessToken(GetAccessToken(RequestToken, Pin))
        End Sub

        ''' <summary>
        ''' As Authorize, starting from the consumer keys of CredentialStore and leaving the access
        ''' token and its secret there too (OAuthToken, OAuthTokenSecret). The requests run off the
        ''' caller's thread; the authorisation page and the PIN prompt run on it.
        ''' </summary>
        Public Overrides Async Function AuthorizeAsync() As Task
            If Not String.IsNullOrEmpty(CredentialStore.ConsumerKey) Then Credentials.ConsumerKey = CredentialStore.ConsumerKey
            If Not String.IsNullOrEmpty(CredentialStore.ConsumerSecret) Then Credentials.ConsumerSecret = CredentialStore.ConsumerSecret
            Dim RequestToken = Await Task.Run(AddressOf GetRequestToken)
            Dim Pin As String = AskForPin(RequestToken)
            Dim Access = Await Task.Run(Function() GetAccessToken(RequestToken, Pin))
            KeepAccessToken(Access)
            CredentialStore.OAuthToken = Credentials.OAuthToken
            CredentialStore.OAuthTokenSecret = Credentials.AccessToken
            If Access.ContainsKey("screen_name") Then CredentialStore.ScreenName = Access("screen_name")
        End Function

        Private Function GetRequestToken() As Dictionary(Of String, String)
            Return ParseForm(Send("POST", OAuthRequestTokenUrl, New Dictionary(Of String, String) From {{"oauth_callback", "oob"}}))
        End Function

        Private Function AskForPin(RequestToken As Dictionary(Of String, String)) As String
            GoToTwitterAuthorization.Invoke(TwitterApiSettings.Rebase(OAuthAuthorizeUrl) & "?oauth_token=" & Uri.EscapeDataString(RequestToken("oauth_token")))
            Return GetPin.Invoke()
        End Function

        Private Function GetAccessToken(RequestToken As Dictionary(Of String, String), Pin As String) As Dictionary(Of String, String)
            Return ParseForm(Send("POST", OAuthAccessTokenUrl, New Dictionary(Of String, String) From {
                                  {"oauth_token", RequestToken("oauth_token")}, {"oauth_verifier", Pin}}))
        End Function

        Private Sub KeepAccessToken(Access As Dictionary(Of String, String))
            Credentials.OAuthToken = Access("oauth_token")
            Credentials.AccessToken = Access("oauth_token_secret")
        End Sub

        ''' <summary>
        ''' The consumer key and, once there is one, the token of Credentials; OAuth values given
        ''' replace them.
        ''' </summary>
        Friend Overrides Function GetAuthorizationHeader(OAuth As Dictionary(Of String, String)) As String
            Return OAuthHeader(Credentials.ConsumerKey, Credentials.OAuthToken, OAuth)
        End Function

    End Class

End Namespace
