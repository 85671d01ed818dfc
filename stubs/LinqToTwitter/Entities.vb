' Stand-in for LinqToTwitter: the entities of a status (only its media are read here).
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class Entities

        Public Property MediaEntities As New List(Of MediaEntity)

        Friend Shared Function FromJson(Json As JToken) As Entities
            FromJson = New Entities
            If Json Is Nothing OrElse Json("media") Is Nothing Then Return FromJson
            For Each Item In Json("media")
                FromJson.MediaEntities.Add(New MediaEntity With {.Type = CStr(Item("type")), .MediaUrl = CStr(Item("media_url"))})
            Next
        End Function

    End Class

End Namespace
