' Stand-in for LinqToTwitter: a Twitter account. Type, Query, Count, ScreenName, ScreenNameList
' and UserID are what a query's Where clause asks the API for; the ...Response members and the
' profile are the answer.
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Enum UserType
        ''' <summary>Accounts matching Query (users/search).</summary>
        Search = 0
        ''' <summary>The accounts named in ScreenNameList, comma-separated (users/lookup).</summary>
        Lookup = 1
    End Enum

    Public Class User

        Public Property Type As UserType
        Public Property Query As String = ""
        Public Property Count As Integer
        Public Property ScreenName As String = ""
        Public Property ScreenNameList As String = ""
        Public Property UserID As ULong

        Public Property UserIDResponse As String = ""
        Public Property ScreenNameResponse As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property ProfileImageUrl As String = ""
        Public Property ProfileBannerUrl As String = ""
        ''' <summary>Six hex digits, without "#".</summary>
        Public Property ProfileBackgroundColor As String = ""
        Public Property FollowersCount As Integer
        Public Property Verified As Boolean

        Friend Shared Function FromJson(Json As JToken) As User
            If Json Is Nothing OrElse Json.Type <> JTokenType.Object Then Return Nothing
            Return New User With {.UserIDResponse = If(CStr(Json("id_str")), ""),
                                  .ScreenNameResponse = If(CStr(Json("screen_name")), ""),
                                  .Name = If(CStr(Json("name")), ""),
                                  .Description = If(CStr(Json("description")), ""),
                                  .ProfileImageUrl = If(CStr(Json("profile_image_url_https")), If(CStr(Json("profile_image_url")), "")),
                                  .ProfileBannerUrl = If(CStr(Json("profile_banner_url")), ""),
                                  .ProfileBackgroundColor = If(CStr(Json("profile_background_color")), ""),
                                  .FollowersCount = If(CType(Json("followers_count"), Integer?), 0),
                                  .Verified = If(CType(Json("verified"), Boolean?), False)}
        End Function

    End Class

End Namespace
