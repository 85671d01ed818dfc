' Stand-in for LinqToTwitter: a tweet. Type, Count, ScreenName, StatusID, IncludeEntities and
' IncludeRetweets are what a query's Where clause asks the API for; the rest is the answer.
Imports System.Globalization
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class Status

        Public Property Type As StatusType
        Public Property Count As Integer
        Public Property ScreenName As String = ""
        Public Property StatusID As ULong
        Public Property IncludeEntities As Boolean
        Public Property IncludeRetweets As Boolean
        Public Property SinceID As ULong
        ''' <summary>Extended asks for the whole text of long tweets (FullText).</summary>
        Public Property TweetMode As TweetMode
        ''' <summary>UTC.</summary>
        Public Property CreatedAt As DateTime
        Public Property Text As String = ""
        ''' <summary>The whole text, when the query asked for TweetMode.Extended.</summary>
        Public Property FullText As String = ""
        Public Property RetweetCount As Integer
        ''' <summary>The author.</summary>
        Public Property User As User
        Public Property Entities As New Entities

        ''' <summary>Reads one status of the API's JSON.</summary>
        Friend Shared Function FromJson(Json As JToken) As Status
            Return New Status With {.StatusID = CULng(CStr(Json("id_str"))),
                                    .CreatedAt = ParseDate(CStr(Json("created_at"))),
                                    .Text = If(CStr(Json("text")), CStr(Json("full_text"))),
                                    .ScreenName = CStr(Json("user")("screen_name")),
                                    .FullText = If(CStr(Json("full_text")), CStr(Json("text"))),
                                    .RetweetCount = If(CType(Json("retweet_count"), Integer?), 0),
                                    .User = User.FromJson(Json("user")),
                                    .Entities = Entities.FromJson(Json("entities"))}
        End Function

        ''' <summary>Twitter's date form, e.g. "Wed Aug 27 13:08:45 +0000 2008", always UTC.</summary>
        Friend Shared Function ParseDate(Text As String) As DateTime
            Return DateTime.ParseExact(Text, "ddd MMM dd HH:mm:ss +0000 yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
        End Function

    End Class

End Namespace
