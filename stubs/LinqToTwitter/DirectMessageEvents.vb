' Stand-in for LinqToTwitter: the answer to a new direct message event (direct_messages/events/new).
Imports Newtonsoft.Json.Linq

Namespace LinqToTwitter

    Public Class DirectMessageEvents

        Public Property Value As DirectMessageEventValue

        Friend Shared Function FromJson(Json As JToken) As DirectMessageEvents
            Dim EventJson = Json("event")
            Return New DirectMessageEvents With {.Value = New DirectMessageEventValue With {.DMEvent = If(EventJson Is Nothing, Nothing, DMEvent.FromJson(EventJson))}}
        End Function

    End Class

    Public Class DirectMessageEventValue
        ''' <summary>The event the API created; Nothing when it made none.</summary>
        Public Property DMEvent As DMEvent
    End Class

    ''' <summary>
    ''' The recipient and text sit on the event itself in this stub, where LinqToTwitter's DMEvent
    ''' holds them under MessageCreate (Target.RecipientID, MessageData.Text).
    ''' </summary>
    Public Class DMEvent

        Public Property ID As String = ""
        Public Property Type As String = ""
        Public Property RecipientID As String = ""
        Public Property Text As String = ""

        Friend Shared Function FromJson(Json As JToken) As DMEvent
            Dim Create = Json("message_create")
            Return New DMEvent With {.ID = If(CStr(Json("id")), ""), .Type = If(CStr(Json("type")), ""),
                                     .RecipientID = If(CStr(Create?("target")?("recipient_id")), ""),
                                     .Text = If(CStr(Create?("message_data")?("text")), "")}
        End Function

    End Class

End Namespace
