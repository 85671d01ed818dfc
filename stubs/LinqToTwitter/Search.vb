' Stand-in for LinqToTwitter: a tweet search (search/tweets). Type, Query, Count, ResultType and
' TweetMode are what a query's Where clause asks the API for; Statuses is the answer.
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Enum SearchType
        Search = 0
    End Enum

    ''' <summary>Which tweets a search prefers.</summary>
    Public Enum ResultType
        Mixed = 0
        Recent = 1
        Popular = 2
    End Enum

    Public Class Search

        Public Property Type As SearchType
        Public Property Query As String = ""
        Public Property Count As Integer
        Public Property ResultType As ResultType
        Public Property TweetMode As TweetMode
        Public Property Statuses As New List(Of Status)

        ''' <summary>Reads the API's answer, keeping the query values asked for.</summary>
        Friend Shared Function FromJson(Json As JToken, Filters As Dictionary(Of String, String)) As Search
            FromJson = New Search With {.Query = If(Filters.ContainsKey("Query"), Filters("Query"), "")}
            If Json("statuses") IsNot Nothing Then FromJson.Statuses = Json("statuses").Select(AddressOf Status.FromJson).ToList
        End Function

    End Class

End Namespace
