' Stand-in for LinqToTwitter: a direct message. Type, Count, SinceID, SenderScreenName and
' IncludeEntities are what a query's Where clause asks the API for; the rest is the answer.
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class DirectMessage

        Public Property Type As DirectMessageType
        Public Property Count As Integer
        Public Property SinceID As ULong
        Public Property IncludeEntities As Boolean
        Public Property ID As ULong
        Public Property SenderScreenName As String = ""
        ''' <summary>UTC.</summary>
        Public Property CreatedAt As DateTime
        Public Property Text As String = ""

        Friend Shared Function FromJson(Json As JToken) As DirectMessage
            Return New DirectMessage With {.ID = CULng(CStr(Json("id_str"))),
                                           .CreatedAt = Status.ParseDate(CStr(Json("created_at"))),
                                           .Text = CStr(Json("text")),
                                           .SenderScreenName = CStr(Json("sender_screen_name"))}
        End Function

    End Class

End Namespace
