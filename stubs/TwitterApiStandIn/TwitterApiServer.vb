' Stand-in for the Twitter API (api.twitter.com): a small HTTP server on 127.0.0.1 that answers
' the calls of the LinqToTwitter stand-in, with its state in memory. It hands out OAuth request
' tokens, a PIN per token (printed, and shown on the oauth/authorize page) and access tokens for
' one account, and application-only bearer tokens (oauth2/token). It answers user, home (a
' screen name's own tweets) and mentions timelines, tweet and user searches, user lookups,
' direct messages to the account, direct messages from it (kept and printed) and status
' updates, and serves the photos of tweets. The users are the account and everyone who has
' posted. Tweets and direct messages from anyone are added through standin/tweet and
' standin/direct_message. It checks tokens but not OAuth signatures, and keeps no retweets, so
' include_rts changes nothing.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class TwitterApiServer
    Implements IDisposable

    ''' <summary>A tweet, or a direct message to the account.</summary>
    Private Class Post
        Public ID As ULong
        Public ScreenName As String
        Public Text As String
        Public CreatedAt As DateTime
        Public PhotoUrl As String
    End Class

    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Lock As New Object
    Private ReadOnly _Tweets As New List(Of Post)
    Private ReadOnly _Messages As New List(Of Post)
    Private ReadOnly _Pins As New Dictionary(Of String, String)          ' request token -> PIN
    Private ReadOnly _AccessTokens As New Dictionary(Of String, String)  ' access token -> account
    Private ReadOnly _BearerTokens As New HashSet(Of String)
    Private ReadOnly _UserIDs As New Dictionary(Of String, ULong)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _SentMessages As New List(Of Post)                 ' from the account; ScreenName is the recipient
    Private ReadOnly _Media As New Dictionary(Of String, Byte())         ' file name -> bytes
    Private ReadOnly _Random As New Random
    Private _LastID As ULong = 1000000UL    ' IDs are large, as Twitter's are (since_id 1 asks for all)

    Public ReadOnly Property BaseAddress As String
    ''' <summary>The screen name every PIN authorises.</summary>
    Public ReadOnly Property Account As String

    ''' <summary>Starts listening on 127.0.0.1:Port (0 picks a free port).</summary>
    Public Sub New(Port As Integer, Optional Account As String = "capture")
        If Port = 0 Then
            Dim Probe As New TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
            Probe.Stop()
        End If
        Me.Account = Account
        UserID(Account)
        BaseAddress = "http://127.0.0.1:" & Port & "/"
        _Listener.Prefixes.Add(BaseAddress)
        _Listener.Start()
        Threading.Tasks.Task.Run(AddressOf Serve)
    End Sub

    ''' <summary>Adds a tweet of ScreenName, with the picture file PhotoFile when given; returns its ID.</summary>
    Public Function AddTweet(ScreenName As String, Text As String, Optional PhotoFile As String = Nothing) As ULong
        SyncLock _Lock
            Dim Tweet = NewPost(ScreenName, Text)
            If Not String.IsNullOrEmpty(PhotoFile) Then
                Dim FileName As String = Tweet.ID & Path.GetExtension(PhotoFile).ToLower
                _Media(FileName) = File.ReadAllBytes(PhotoFile)
                Tweet.PhotoUrl = BaseAddress & "media/" & FileName
            End If
            _Tweets.Add(Tweet)
            Return Tweet.ID
        End SyncLock
    End Function

    ''' <summary>Adds a direct message from ScreenName to the account; returns its ID.</summary>
    Public Function AddDirectMessage(ScreenName As String, Text As String) As ULong
        SyncLock _Lock
            Dim Message = NewPost(ScreenName, Text)
            _Messages.Add(Message)
            Return Message.ID
        End SyncLock
    End Function

    Private Function NewPost(ScreenName As String, Text As String) As Post
        _LastID += 1UL
        UserID(ScreenName.TrimStart("@"c))
        Return New Post With {.ID = _LastID, .ScreenName = ScreenName.TrimStart("@"c), .Text = Text, .CreatedAt = DateTime.UtcNow}
    End Function

    ''' <summary>The ID of a user, given when the stand-in first meets the screen name.</summary>
    Private Function UserID(ScreenName As String) As ULong
        If Not _UserIDs.ContainsKey(ScreenName) Then _UserIDs(ScreenName) = 1000UL + CULng(_UserIDs.Count)
        Return _UserIDs(ScreenName)
    End Function

    Private Function UserJson(ScreenName As String) As JObject
        Return New JObject From {{"id", UserID(ScreenName)}, {"id_str", UserID(ScreenName).ToString}, {"screen_name", ScreenName}, {"name", ScreenName}}
    End Function

    Private Sub Serve()
        Do While _Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = _Listener.GetContext
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Exit Do
            End Try
            Try
                SyncLock _Lock
                    Answer(Context)
                End SyncLock
            Catch ex As Exception
                Reply(Context, 500, "text/plain", ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Answer(Context As HttpListenerContext)
        Dim Request = Context.Request
        Dim Values = HttpUtility.ParseQueryString(Request.Url.Query)
        Dim Body As String = ""
        If Request.HasEntityBody Then
            Using Reader As New StreamReader(Request.InputStream, Encoding.UTF8)
                Body = Reader.ReadToEnd
            End Using
            If Not If(Request.ContentType, "").StartsWith("application/json") Then Values.Add(HttpUtility.ParseQueryString(Body))
        End If
        Dim OAuth As New Dictionary(Of String, String)
        For Each Item As Match In Regex.Matches(If(Request.Headers("Authorization"), ""), "(\w+)=""([^""]*)""")
            OAuth(Item.Groups(1).Value) = Uri.UnescapeDataString(Item.Groups(2).Value)
        Next
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & Request.HttpMethod & " " & Request.Url.PathAndQuery)

        Dim Path As String = Request.Url.AbsolutePath
        Dim UserAccount As String = Nothing
        Dim Bearer As String = If(Request.Headers("Authorization"), "")
        Dim AppOnly As Boolean = Bearer.StartsWith("Bearer ") AndAlso _BearerTokens.Contains(Bearer.Substring(7))
        If Path.StartsWith("/1.1/") AndAlso Not AppOnly AndAlso Not _AccessTokens.TryGetValue(If(OAuth.ContainsKey("oauth_token"), OAuth("oauth_token"), ""), UserAccount) Then
            Reply(Context, 401, "application/json", "{""errors"":[{""code"":89,""message"":""Invalid or expired token.""}]}")
            Return
        End If
        ' Calls that act for a user are refused to an application-only token, as Twitter does.
        If AppOnly AndAlso {"/1.1/statuses/mentions_timeline.json", "/1.1/statuses/update.json",
                            "/1.1/direct_messages.json", "/1.1/direct_messages/events/new.json"}.Contains(Path) Then
            Reply(Context, 403, "application/json", "{""errors"":[{""code"":220,""message"":""Your credentials do not allow access to this resource.""}]}")
            Return
        End If
        Dim IncludeEntities As Boolean = Values("include_entities") <> "false"

        Select Case Path
            Case "/oauth/request_token"
                If String.IsNullOrEmpty(If(OAuth.ContainsKey("oauth_consumer_key"), OAuth("oauth_consumer_key"), "")) Then
                    Reply(Context, 401, "text/plain", "No consumer key.")
                    Return
                End If
                Dim Token As String = NewToken()
                _Pins(Token) = _Random.Next(0, 10000000).ToString("0000000")
                Console.WriteLine("  Authorisation page " & BaseAddress & "oauth/authorize?oauth_token=" & Token & " gives PIN " & _Pins(Token))
                Reply(Context, 200, "text/plain", "oauth_token=" & Token & "&oauth_token_secret=" & NewToken() & "&oauth_callback_confirmed=true")

            Case "/oauth/authorize"
                Dim Pin As String = Nothing
                If Not _Pins.TryGetValue(If(Values("oauth_token"), ""), Pin) Then
                    Reply(Context, 404, "text/html", "<html><body><p>Unknown or used request token.</p></body></html>")
                Else
                    ' Twitter first has the user sign in and approve the application; this page
                    ' shows the PIN at once, for the fixed account.
                    Reply(Context, 200, "text/html", "<html><body><p>You authorised the application as @" & HttpUtility.HtmlEncode(Account) &
                          ".</p><p>Enter this PIN to complete the authorisation: <code id=""oauth_pin"">" & Pin & "</code></p></body></html>")
                End If

            Case "/oauth/access_token"
                Dim Token As String = If(OAuth.ContainsKey("oauth_token"), OAuth("oauth_token"), "")
                If Not _Pins.ContainsKey(Token) OrElse Not OAuth.ContainsKey("oauth_verifier") OrElse _Pins(Token) <> OAuth("oauth_verifier") Then
                    Reply(Context, 401, "text/plain", "Invalid request token or PIN.")
                    Return
                End If
                _Pins.Remove(Token)
                Dim AccessToken As String = NewToken()
                _AccessTokens(AccessToken) = Account
                ' Twitter's reply also carries the account's user_id; this one has only the token,
                ' the secret and the screen name.
                Reply(Context, 200, "text/plain", "oauth_token=" & AccessToken & "&oauth_token_secret=" & NewToken() & "&screen_name=" & Uri.EscapeDataString(Account))

            Case "/oauth2/token"
                ' Twitter verifies the key and secret in the Basic header and returns the same
                ' bearer token until it is invalidated; here any Basic header passes and each call
                ' adds a new token.
                If Not If(Request.Headers("Authorization"), "").StartsWith("Basic ") OrElse Values("grant_type") <> "client_credentials" Then
                    Reply(Context, 403, "application/json", "{""errors"":[{""code"":99,""message"":""Unable to verify your credentials.""}]}")
                    Return
                End If
                Dim Token As String = NewToken()
                _BearerTokens.Add(Token)
                Reply(Context, 200, "application/json", New JObject From {{"token_type", "bearer"}, {"access_token", Token}}.ToString)

            Case "/1.1/statuses/user_timeline.json"
                ' Twitter also accepts user_id; here only screen_name is matched, so a call
                ' without it gets an empty list.
                Dim Found = _Tweets.Where(Function(t) String.Equals(t.ScreenName, Values("screen_name"), StringComparison.OrdinalIgnoreCase))
                ReplyList(Context, Newest(Found, Values), Function(t) StatusJson(t, IncludeEntities))

            Case "/1.1/statuses/home_timeline.json"
                ' The stand-in keeps no follows: a screen_name gives that user's own tweets, none
                ' gives everyone's.
                Dim Found = _Tweets.Where(Function(t) Values("screen_name") Is Nothing OrElse String.Equals(t.ScreenName, Values("screen_name"), StringComparison.OrdinalIgnoreCase))
                ReplyList(Context, Newest(Found, Values), Function(t) StatusJson(t, IncludeEntities))

            Case "/1.1/statuses/mentions_timeline.json"
                ' Twitter takes mentions from the user_mentions entities; this substring test also
                ' counts longer names, so a tweet to @captures mentions the account capture.
                Dim Found = _Tweets.Where(Function(t) t.Text.IndexOf("@" & UserAccount, StringComparison.OrdinalIgnoreCase) >= 0)
                ReplyList(Context, Newest(Found, Values), Function(t) StatusJson(t, IncludeEntities))

            Case "/1.1/search/tweets.json"
                ' The whole q is a case-insensitive substring, without Twitter's query operators,
                ' and a missing q matches every tweet; the reply lacks Twitter's search_metadata.
                Dim Found = _Tweets.Where(Function(t) t.Text.IndexOf(If(Values("q"), ""), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                      String.Equals("@" & t.ScreenName, Values("q"), StringComparison.OrdinalIgnoreCase))
                Reply(Context, 200, "application/json", New JObject From {{"statuses", New JArray(Newest(Found, Values).Select(Function(t) StatusJson(t, IncludeEntities)))}}.ToString)

            Case "/1.1/users/search.json"
                Dim Count As Integer = If(Values("count") Is Nothing, 20, Integer.Parse(Values("count"), CultureInfo.InvariantCulture))
                Dim Found = _UserIDs.Keys.Where(Function(u) u.IndexOf(If(Values("q"), "").Trim("@"c), StringComparison.OrdinalIgnoreCase) >= 0).Take(Count)
                Reply(Context, 200, "application/json", New JArray(Found.Select(AddressOf UserJson)).ToString)

            Case "/1.1/users/lookup.json"
                Dim Found = If(Values("screen_name"), "").Split(","c).Select(Function(u) u.Trim.TrimStart("@"c)).Where(Function(u) _UserIDs.ContainsKey(u))
                If Not Found.Any Then
                    Reply(Context, 404, "application/json", "{""errors"":[{""code"":17,""message"":""No user matches for specified terms.""}]}")
                Else
                    Reply(Context, 200, "application/json", New JArray(Found.Select(AddressOf UserJson)).ToString)
                End If

            Case "/1.1/direct_messages/events/new.json"
                Dim Create = JObject.Parse(Body)("event")?("message_create")
                Dim RecipientID As String = CStr(Create?("target")?("recipient_id"))
                Dim Recipient = _UserIDs.FirstOrDefault(Function(u) u.Value.ToString = RecipientID).Key
                If Recipient Is Nothing Then
                    Reply(Context, 404, "application/json", "{""errors"":[{""code"":108,""message"":""Cannot find specified user.""}]}")
                    Return
                End If
                Dim Message = NewPost(Recipient, CStr(Create("message_data")?("text")))
                _SentMessages.Add(Message)
                Console.WriteLine("  Direct message to @" & Recipient & ": " & Message.Text)
                Reply(Context, 200, "application/json", New JObject From {{"event", New JObject From {
                      {"type", "message_create"}, {"id", Message.ID.ToString}, {"created_timestamp", CStr(New DateTimeOffset(Message.CreatedAt).ToUnixTimeMilliseconds)},
                      {"message_create", New JObject From {{"target", New JObject From {{"recipient_id", RecipientID}}},
                                                           {"sender_id", UserID(UserAccount).ToString},
                                                           {"message_data", New JObject From {{"text", Message.Text}}}}}}}}.ToString)

            Case "/1.1/statuses/update.json"
                ' Twitter refuses a status identical to the account's last one (error 187) and
                ' over-long text; here any status is added, even a missing one.
                AddTweet(UserAccount, Values("status"))
                Reply(Context, 200, "application/json", StatusJson(_Tweets.Last, IncludeEntities).ToString)

            Case "/1.1/direct_messages.json"
                Dim Found = _Messages.Where(Function(m) Values("sender_screen_name") Is Nothing OrElse String.Equals(m.ScreenName, Values("sender_screen_name"), StringComparison.OrdinalIgnoreCase))
                ReplyList(Context, Newest(Found, Values), Function(m) New JObject From {
                              {"id", m.ID}, {"id_str", m.ID.ToString}, {"created_at", TwitterDate(m.CreatedAt)}, {"text", m.Text},
                              {"sender_screen_name", m.ScreenName}, {"recipient_screen_name", UserAccount}})

            Case "/standin/tweet"
                AddTweet(Values("screen_name"), Values("text"), Values("photo"))
                Reply(Context, 200, "application/json", StatusJson(_Tweets.Last, True).ToString)

            Case "/standin/direct_message"
                Reply(Context, 200, "text/plain", AddDirectMessage(Values("screen_name"), Values("text")).ToString)

            Case Else
                Dim Photo As Byte() = Nothing
                If Path.StartsWith("/media/") AndAlso _Media.TryGetValue(Path.Substring(7), Photo) Then
                    Reply(Context, 200, MimeMapping.GetMimeMapping(Path), Photo)
                Else
                    Reply(Context, 404, "text/plain", "Not found.")
                End If
        End Select
    End Sub

    ''' <summary>Posts newer than since_id, newest first, at most count of them (20 by default).</summary>
    Private Shared Function Newest(Posts As IEnumerable(Of Post), Values As Specialized.NameValueCollection) As IEnumerable(Of Post)
        Dim SinceID As ULong = If(Values("since_id") Is Nothing, 0UL, ULong.Parse(Values("since_id"), CultureInfo.InvariantCulture))
        Dim Count As Integer = If(Values("count") Is Nothing, 20, Integer.Parse(Values("count"), CultureInfo.InvariantCulture))
        ' Twitter also honours max_id and caps count (200 for timelines); here max_id is ignored
        ' and count is taken as given.
        Return Posts.Where(Function(p) p.ID > SinceID).OrderByDescending(Function(p) p.ID).Take(Count)
    End Function

    Private Shared Function StatusJson(Tweet As Post, IncludeEntities As Boolean) As JObject
        ' Twitter's embedded user also has id, id_str and name; here it has only screen_name,
        ' unlike UserJson's reply.
        Dim Json As New JObject From {{"id", Tweet.ID}, {"id_str", Tweet.ID.ToString}, {"created_at", TwitterDate(Tweet.CreatedAt)},
                                      {"text", Tweet.Text}, {"user", New JObject From {{"screen_name", Tweet.ScreenName}}}}
        If IncludeEntities Then
            ' Twitter omits media from entities when a tweet has none and always sends hashtags,
            ' urls and user_mentions; here entities hold only media, empty when there is no photo.
            Dim Media As New JArray
            If Tweet.PhotoUrl IsNot Nothing Then Media.Add(New JObject From {{"type", "photo"}, {"media_url", Tweet.PhotoUrl}})
            Json("entities") = New JObject From {{"media", Media}}
        End If
        Return Json
    End Function

    Private Shared Function TwitterDate(Value As DateTime) As String
        Return Value.ToString("ddd MMM dd HH:mm:ss +0000 yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Twitter's access tokens begin with the user's numeric ID and a dash; these are 16 hex
    ''' characters from a new GUID.
    ''' </summary>
    Private Function NewToken() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 16)
    End Function

    Private Shared Sub ReplyList(Context As HttpListenerContext, Posts As IEnumerable(Of Post), ToJson As Func(Of Post, JObject))
        Reply(Context, 200, "application/json", New JArray(Posts.Select(ToJson)).ToString)
    End Sub

    Private Shared Sub Reply(Context As HttpListenerContext, Status As Integer, ContentType As String, Body As Object)
        Dim Bytes As Byte() = If(TypeOf Body Is Byte(), CType(Body, Byte()), Encoding.UTF8.GetBytes(CStr(Body)))
        Context.Response.StatusCode = Status
        Context.Response.ContentType = ContentType
        Context.Response.ContentLength64 = Bytes.Length
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub

End Class
