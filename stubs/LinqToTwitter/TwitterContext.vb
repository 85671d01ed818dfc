' Stand-in for LinqToTwitter: the entry point of queries and updates, made with an authorizer
' whose credentials every request carries.
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class TwitterContext

        Private Const C_API_URL As String = "https://api.twitter.com/1.1/"

        ''' <summary>API path of each query, by element type and its Type value.</summary>
        Private Shared ReadOnly QueryPaths As New Dictionary(Of String, String) From {
            {NameOf(Global.LinqToTwitter.Status) & "/" & CInt(StatusType.User), "statuses/user_timeline.json"},
            {NameOf(Global.LinqToTwitter.Status) & "/" & CInt(StatusType.Home), "statuses/home_timeline.json"},
            {NameOf(Global.LinqToTwitter.Status) & "/" & CInt(StatusType.Mentions), "statuses/mentions_timeline.json"},
            {NameOf(Global.LinqToTwitter.DirectMessage) & "/" & CInt(DirectMessageType.SentTo), "direct_messages.json"},
            {NameOf(Global.LinqToTwitter.User) & "/" & CInt(UserType.Search), "users/search.json"},
            {NameOf(Global.LinqToTwitter.User) & "/" & CInt(UserType.Lookup), "users/lookup.json"},
            {NameOf(Global.LinqToTwitter.Search) & "/" & CInt(SearchType.Search), "search/tweets.json"}}

        ''' <summary>Request parameter of each Where clause member ("&gt;" marks a greater-than test).</summary>
        Private Shared ReadOnly ParameterNames As New Dictionary(Of String, String) From {
            {"Count", "count"}, {"ScreenName", "screen_name"}, {"SenderScreenName", "sender_screen_name"},
            {"IncludeEntities", "include_entities"}, {"IncludeRetweets", "include_rts"},
            {"StatusID>", "since_id"}, {"SinceID>", "since_id"}, {"SinceID", "since_id"},
            {"TweetMode", "tweet_mode"}, {"Query", "q"}, {"ScreenNameList", "screen_name"}, {"ResultType", "result_type"}}

        Private ReadOnly _Authorizer As AuthorizerBase

        ''' <summary>The authorizer must be one of this library's (AuthorizerBase).</summary>
        Public Sub New(authorizer As IAuthorizer)
            If authorizer Is Nothing Then Throw New ArgumentNullException(NameOf(authorizer))
            _Authorizer = DirectCast(authorizer, AuthorizerBase)
        End Sub

        Public ReadOnly Property Status As TwitterQueryable(Of Status)
            Get
                Return New TwitterQueryable(Of Status)(New TwitterQueryProvider(Me))
            End Get
        End Property

        Public ReadOnly Property DirectMessage As TwitterQueryable(Of DirectMessage)
            Get
                Return New TwitterQueryable(Of DirectMessage)(New TwitterQueryProvider(Me))
            End Get
        End Property

        Public ReadOnly Property User As TwitterQueryable(Of User)
            Get
                Return New TwitterQueryable(Of User)(New TwitterQueryProvider(Me))
            End Get
        End Property

        Public ReadOnly Property Search As TwitterQueryable(Of Search)
            Get
                Return New TwitterQueryable(Of Search)(New TwitterQueryProvider(Me))
            End Get
        End Property

        ''' <summary>
        ''' Sends a direct message to the user with the given id (direct_messages/events/new) and
        ''' returns the event the API made of it.
        ''' </summary>
        Public Function NewDirectMessageEventAsync(recipientID As ULong, text As String) As Task(Of DirectMessageEvents)
            Dim Body As New JObject From {{"event", New JObject From {
                {"type", "message_create"},
                {"message_create", New JObject From {
                    {"target", New JObject From {{"recipient_id", recipientID.ToString}}},
                    {"message_data", New JObject From {{"text", text}}}}}}}}
            Return Task.Run(Function() DirectMessageEvents.FromJson(JToken.Parse(_Authorizer.SendJson(C_API_URL & "direct_messages/events/new.json", Body.ToString))))
        End Function

        ''' <summary>Posts a tweet as the authorised user and returns it as the API stored it.</summary>
        Public Function UpdateStatus(status As String, includeEntities As Boolean) As Status
            Dim Json As String = _Authorizer.Send("POST", C_API_URL & "statuses/update.json", Nothing,
                                                  New Dictionary(Of String, String) From {{"status", status}, {"include_entities", includeEntities.ToString.ToLower}})
            Return Global.LinqToTwitter.Status.FromJson(JToken.Parse(Json))
        End Function

        ''' <summary>Asks the API for the items of one query, given its Where values by member.</summary>
        Friend Function Query(ElementType As Type, Filters As Dictionary(Of String, String)) As IList
            Dim Path As String = Nothing
            If Not Filters.ContainsKey("Type") OrElse Not QueryPaths.TryGetValue(ElementType.Name & "/" & Filters("Type"), Path) Then
                Throw New NotSupportedException("This stand-in answers no " & ElementType.Name & " query of this Type.")
            End If

            Dim Parameters As New Dictionary(Of String, String)
            For Each Value In Filters.Where(Function(f) f.Key <> "Type")
                If Not ParameterNames.ContainsKey(Value.Key) Then Throw New NotSupportedException("This stand-in sends no parameter for " & Value.Key & ".")
                Parameters(ParameterNames(Value.Key)) = Value.Value
            Next

            Dim Answer = JToken.Parse(_Authorizer.Send("GET", C_API_URL & Path & "?" & AuthorizerBase.FormText(Parameters), Nothing))
            ' A search answers one object (its statuses and metadata); the other queries a list.
            If ElementType Is GetType(Search) Then Return New List(Of Search) From {Global.LinqToTwitter.Search.FromJson(Answer, Filters)}
            Dim Items = CType(Answer, JArray)
            If ElementType Is GetType(Status) Then Return Items.Select(AddressOf Global.LinqToTwitter.Status.FromJson).ToList
            If ElementType Is GetType(User) Then Return Items.Select(AddressOf Global.LinqToTwitter.User.FromJson).ToList
            Return Items.Select(AddressOf Global.LinqToTwitter.DirectMessage.FromJson).ToList
        End Function

    End Class

End Namespace
