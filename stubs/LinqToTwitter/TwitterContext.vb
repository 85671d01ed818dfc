' Stand-in for LinqToTwitter: the entry point of queries and updates, made with an authorizer
' whose credentials every request carries.
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class TwitterContext

        Private Const C_API_URL As String = "https://api.twitter.com/1.1/"

        ''' <summary>API path of each query, by element type and its Type value.</summary>
        Private Shared ReadOnly QueryPaths As New Dictionary(Of String, String) From {
            {NameOf(Global.LinqToTwitter.Status) & "/" & CInt(StatusType.User), "statuses/user_timeline.json"},
            {NameOf(Global.LinqToTwitter.DirectMessage) & "/" & CInt(DirectMessageType.SentTo), "direct_messages.json"}}

        ''' <summary>Request parameter of each Where clause member ("&gt;" marks a greater-than test).</summary>
        Private Shared ReadOnly ParameterNames As New Dictionary(Of String, String) From {
            {"Count", "count"}, {"ScreenName", "screen_name"}, {"SenderScreenName", "sender_screen_name"},
            {"IncludeEntities", "include_entities"}, {"IncludeRetweets", "include_rts"},
            {"StatusID>", "since_id"}, {"SinceID>", "since_id"}}

        Private ReadOnly _Authorizer As PinAuthorizer

        Public Sub New(authorizer As PinAuthorizer)
            _Authorizer = authorizer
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

            Dim Items = JArray.Parse(_Authorizer.Send("GET", C_API_URL & Path & "?" & PinAuthorizer.FormText(Parameters), Nothing))
            If ElementType Is GetType(Status) Then Return Items.Select(AddressOf Global.LinqToTwitter.Status.FromJson).ToList
            Return Items.Select(AddressOf Global.LinqToTwitter.DirectMessage.FromJson).ToList
        End Function

    End Class

End Namespace
