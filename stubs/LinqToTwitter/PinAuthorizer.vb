' Stand-in for LinqToTwitter: OAuth 1.0a PIN ("out of band") authorisation, and the HTTP calls of
' a TwitterContext made with its credentials. Requests carry the OAuth keys and tokens in the
' Authorization header but no signature: the Twitter API stand-in checks the tokens only.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace LinqToTwitter

    Public Class PinAuthorizer

        ''' <summary>Asks the server for gzip/deflate responses.</summary>
        Public Property UseCompression As Boolean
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
            Dim RequestToken = ParseForm(Send("POST", OAuthRequestTokenUrl, New Dictionary(Of String, String) From {{"oauth_callback", "oob"}}))
            GoToTwitterAuthorization.Invoke(TwitterApiSettings.Rebase(OAuthAuthorizeUrl) & "?oauth_token=" & Uri.EscapeDataString(RequestToken("oauth_token")))
            Dim Pin As String = GetPin.Invoke()
            Dim Access = ParseForm(Send("POST", OAuthAccessTokenUrl, New Dictionary(Of String, String) From {
                                       {"oauth_token", RequestToken("oauth_token")}, {"oauth_verifier", Pin}}))
            Credentials.OAuthToken = Access("oauth_token")
            Credentials.AccessToken = Access("oauth_token_secret")
        End Sub

        ''' <summary>
        ''' Sends one request to the API (address moved onto TwitterApiSettings.BaseAddress) and
        ''' returns the response text. OAuth values not given are filled from Credentials; form
        ''' values go in the body of a POST.
        ''' </summary>
        Friend Function Send(Method As String, Address As String, OAuth As Dictionary(Of String, String), Optional Form As Dictionary(Of String, String) = Nothing) As String
            Dim Header As New Dictionary(Of String, String) From {{"oauth_consumer_key", Credentials.ConsumerKey}, {"oauth_version", "1.0"}}
            If Not String.IsNullOrEmpty(Credentials.OAuthToken) Then Header("oauth_token") = Credentials.OAuthToken
            If OAuth IsNot Nothing Then
                For Each Item In OAuth
                    Header(Item.Key) = Item.Value
                Next
            End If

            Dim Request = CType(WebRequest.Create(TwitterApiSettings.Rebase(Address)), HttpWebRequest)
            Request.Method = Method
            Request.Headers(HttpRequestHeader.Authorization) = "OAuth " & String.Join(", ", Header.Select(Function(h) h.Key & "=""" & Uri.EscapeDataString(If(h.Value, "")) & """"))
            If UseCompression Then Request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

            If Method = "POST" Then
                Dim Body As Byte() = Encoding.UTF8.GetBytes(FormText(Form))
                Request.ContentType = "application/x-www-form-urlencoded"
                Request.ContentLength = Body.Length
                Using Stream = Request.GetRequestStream
                    Stream.Write(Body, 0, Body.Length)
                End Using
            End If

            Using Response = Request.GetResponse, Reader As New StreamReader(Response.GetResponseStream, Encoding.UTF8)
                Return Reader.ReadToEnd
            End Using
        End Function

        Friend Shared Function FormText(Values As Dictionary(Of String, String)) As String
            If Values Is Nothing Then Return ""
            Return String.Join("&", Values.Select(Function(v) Uri.EscapeDataString(v.Key) & "=" & Uri.EscapeDataString(v.Value)))
        End Function

        Private Shared Function ParseForm(Text As String) As Dictionary(Of String, String)
            Dim Values As New Dictionary(Of String, String)
            For Each Pair In Text.Split("&"c)
                Dim Parts = Pair.Split({"="c}, 2)
                Values(Uri.UnescapeDataString(Parts(0))) = If(Parts.Length > 1, Uri.UnescapeDataString(Parts(1)), "")
            Next
            Return Values
        End Function

    End Class

End Namespace
